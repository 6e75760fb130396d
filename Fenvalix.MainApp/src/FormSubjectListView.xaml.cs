/*
 * Hosts a DevExpress grid listing the subjects linked to a document, with its data and commands
 * supplied by a FormInfoViewModel DataContext. The view talks to the rest of the program mostly
 * through the default Messenger: it receives refresh, copy-mode and plain string lifecycle
 * messages, and it publishes a row-handle-to-SubjectID mapping whenever the visible row order may
 * have changed. LoadSubjectListGrid fills the grid and reapplies the column and sort layout saved
 * in the document's custom page settings; SerializeGrid writes that layout back when a save is
 * announced. Mouse, key and bar-item handlers forward edit, unlink and row-copy actions to the
 * view model's commands. Cleanup unregisters everything and then, through FinalCleanup, detaches
 * the grid from its bindings.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for FormSubjectListView.xaml
    /// </summary>
    public partial class FormSubjectListView : UserControl
    {
        /// <summary>
        /// Set true once LoadSubjectListGrid has filled the grid and reset on "DOCUMENT CLOSING",
        /// so the grid's columns are cleared only once per load.
        /// </summary>
        private bool _IsActive;

        /// <summary>
        /// The Messenger registrations made here stay in place until Cleanup removes them, so the
        /// control keeps receiving messages until the document is destroyed.
        /// </summary>
        public FormSubjectListView()
        {
            InitializeComponent();
            _IsActive = false;

            Messenger.Default.Register<RefreshSubjDocLinkMessage>(this, this.RefreshContent);
            Messenger.Default.Register<string>(this, this.MsgMonitor);
            Messenger.Default.Register<CopyModeChangeMessage>(this, this.CopyModeChange);
            SubjectListGrid.MouseDoubleClick += SubjectListGrid_MouseDoubleClick;
        }

        /// <summary>
        /// The string registration receives every string sent on the default Messenger, so any text
        /// that matches none of these cases is ignored.
        /// </summary>
        private void MsgMonitor(String msg)
        {
            switch(msg)
            {
                case "DOCUMENT CLOSING":
                    if (_IsActive)
                    {
                        _IsActive = false;

                        SubjectListGrid.Columns.Clear();
                    }
                    break;
                case "SAVING CURRENT DOCUMENT":
                case "SERIALIZE DOCUMENT GRIDS":
                    SerializeGrid();
                    break;
                case "DOCUMENT BEING DESTROYED":
                    Cleanup();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Acts only for the licon template type. A resort is done before the selection so that the
        /// selection is made against the refreshed order.
        /// </summary>
        void RefreshContent(RefreshSubjDocLinkMessage msg)
        {
            if(msg.TemplateType == ETemplateFormatType.licon)
            {
                if(msg.ResortLinks)
                   ReSortGrid();

                // A null or non-positive SelectSubjectID leaves the current selection as it is.
                if((msg.SelectSubjectID != null) && (msg.SelectSubjectID > 0))
                {
                    // Matches by comparing string forms of the IDs, so a SUBJECTID of 42 matches a
                    // SelectSubjectID of 42 whatever their numeric types are. The loop does not
                    // stop at a match, so if several rows match, the last one is selected.
                    foreach (dynamic subjObj in ((FormInfoViewModel)DataContext).SubjectCollection)
                    {
                        if(subjObj["SUBJECTID"]?.ToString() == msg.SelectSubjectID.ToString())
                        {
                            ((FormInfoViewModel)DataContext).SelectedSubject = subjObj;
                        }
                    }
                }

            }
        }

        /// <summary>
        /// The order matters: data and columns must exist before DeserializeGrid looks up columns
        /// by field name, and the row mapping is published only after the saved sort has been
        /// applied.
        /// </summary>
        internal void LoadSubjectListGrid()
        {
            ((FormInfoViewModel)DataContext).LoadContentData();
            ((FormInfoViewModel)DataContext).SetupGridColumns();

            DeserializeGrid();

            _IsActive = true;

            // Selects the last visible row in the grid's current sort order, not the last item in
            // the collection; an empty grid leaves the selection unchanged.
            if(SubjectListGrid.VisibleRowCount > 0)
            {
                int rowHandle = SubjectListGrid.GetRowHandleByVisibleIndex(SubjectListGrid.VisibleRowCount - 1);

                ((FormInfoViewModel)DataContext).SelectedSubject = SubjectListGrid.GetRow(rowHandle);
            }

            UpdateRowMapping();
        }

        /// <summary>
        /// Writes one column entry per grid column in the grid's current column order, plus one
        /// entry per active sort, replacing whatever arrays the settings held before. Widths are
        /// stored as a numeric value plus a unit type cast to int, so DeserializeGrid can rebuild
        /// the GridColumnWidth from the two.
        /// </summary>
        void SerializeGrid()
        {
            //store the relevant grid settings in the custom page settings of the current document
            var customSetting = ((FormInfoViewModel)DataContext).GetCustomPageSettings();

            customSetting.Columns = new GridColumnSettings[this.SubjectListGrid.Columns.Count];
            for (int i = 0; i < this.SubjectListGrid.Columns.Count; i++)
            {
                GridColumnSettings column = new GridColumnSettings()
                {
                    MappingName = this.SubjectListGrid.Columns[i].FieldName,
                    Width = this.SubjectListGrid.Columns[i].Width.Value,
                    UnitType = (int)this.SubjectListGrid.Columns[i].Width.UnitType,
                    Visible = this.SubjectListGrid.Columns[i].Visible,
                };

                customSetting.Columns[i] = column;
            }

            customSetting.SortDescriptions = new GridSortSettings[this.SubjectListGrid.SortInfo.Count];
            for (int i = 0; i < this.SubjectListGrid.SortInfo.Count(); i++)
            {
                GridSortSettings sortDesc = new GridSortSettings()
                {
                    MappingName = this.SubjectListGrid.SortInfo[i].FieldName,
                    SortDir = (int)this.SubjectListGrid.SortInfo[i].SortOrder
                };

                customSetting.SortDescriptions[i] = sortDesc;
            }

        }

        /// <summary>
        /// Reapplies widths, visibility and sorting saved by SerializeGrid. Any exception raised
        /// inside the try block is logged instead of being passed on, so a bad layout leaves the
        /// grid as SetupGridColumns built it.
        /// </summary>
        void DeserializeGrid()
        {
            var customSetting = ((FormInfoViewModel)DataContext).GetCustomPageSettings();
            if (customSetting == null)
            {
                // With no saved settings, the grid keeps the columns it was set up with.
                return;
            }

            try
            {
                //restre grid columns to last layout save, if any
                if (SubjectListGrid.Columns.Count() == customSetting.Columns.Count())
                {
                    for (int i = 0; i < SubjectListGrid.Columns.Count; i++)
                    {
                        SubjectListGrid.Columns[customSetting.Columns[i].MappingName].Width = new GridColumnWidth(customSetting.Columns[i].Width, (GridColumnUnitType)customSetting.Columns[i].UnitType);
                        SubjectListGrid.Columns[customSetting.Columns[i].MappingName].Visible = customSetting.Columns[i].Visible;
                    }

                    // The existing sort is replaced only when at least one saved sort is present;
                    // an empty or null list keeps the current sort.
                    if (customSetting.SortDescriptions != null && customSetting.SortDescriptions.Count() > 0)
                    {
                        SubjectListGrid.SortInfo.Clear();
                        foreach (var sortDesc in customSetting.SortDescriptions)
                        {
                            SubjectListGrid.SortInfo.Add(new GridSortInfo() { FieldName = sortDesc.MappingName, SortOrder = (System.ComponentModel.ListSortDirection)sortDesc.SortDir });
                        }
                    }
                }
                else
                {
                    //mismatch on columns, probably because we added new columns after the last layout is saved. client shoul
                    //update the custom pages in the next save
                    customSetting.Columns = null;
                }

                LogUtil.Log(string.Format("Deserializing Grid: SubjectListGrid Col 4 Sort: {0}", this.SubjectListGrid.Columns[4].AllowSorting.ToString()), ELogPriority.Information, null);
            }
            catch (Exception e)
            {
                LogUtil.Log("Deserialize failed.", ELogPriority.Error, null);
                LogUtil.LogException(e);
            }
        }

        // UI EVENTS =================================================================
        private void SubjectListGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            //launch the subject form for the selected subject
            if (SubjectListGrid.SelectedItem != null)
            {
                ((FormInfoViewModel)DataContext).OpenFormDetailsCommand.Execute(null);
            }
        }

        /// <summary>
        /// Unlike the double-click handler, this runs the command without first checking for a
        /// selected item.
        /// </summary>
        private void SubjectListGrid_EnterKeySelection(object sender, EventArgs e)
        {
            //launch the subject form for the selected subject
            ((FormInfoViewModel)DataContext).OpenFormDetailsCommand.Execute(null);
        }

        private void ResortGrid_Click(object sender, RoutedEventArgs e)
        {
            ReSortGrid();
        }

        /// <summary>
        /// Copies the sort descriptors, clears them and adds them back in the same order. This
        /// makes the grid sort again by the same keys, so rows whose values changed are put back in
        /// order. The row mapping is republished even when SortInfo is null.
        /// </summary>
        private void ReSortGrid() 
        { 
            if(SubjectListGrid.SortInfo !=  null)
            {
                GridSortInfoCollection tempSortList = new GridSortInfoCollection();
                foreach(var sortObj in SubjectListGrid.SortInfo)
                {
                    tempSortList.Add(sortObj);
                }

                SubjectListGrid.SortInfo.Clear();

                foreach (var sortObj in tempSortList)
                {
                    SubjectListGrid.SortInfo.Add(sortObj);
                }
 
            }

            UpdateRowMapping();
        }

        /// <summary>
        /// Shows or hides both copy bar items together, following the CopyFields flag in the
        /// message.
        /// </summary>
        void CopyModeChange(CopyModeChangeMessage obj)
        {
            SetCopySrc.IsVisible = obj.CopyFields;
            ApplyCopy.IsVisible = obj.CopyFields;
        }

        // CLEANUP ==================================================================
        public void Cleanup()
        {
            // Each unregister matches a registration made in the constructor, and the handler
            // removed here is the one attached there.
            Messenger.Default.Unregister<RefreshSubjDocLinkMessage>(this, this.RefreshContent);
            Messenger.Default.Unregister<string>(this, this.MsgMonitor);
            Messenger.Default.Unregister<CopyModeChangeMessage>(this, this.CopyModeChange);
            SubjectListGrid.MouseDoubleClick -= SubjectListGrid_MouseDoubleClick;

            //set the row mapping for subject links to null so it is no longer used.
            Messenger.Default.Send<SubjectGridRowMapping>(new SubjectGridRowMapping() { RowMapping = null }); 

            // Perform final clenaup on the initial thread
            Dispatcher.Invoke(() => FinalCleanup(), System.Windows.Threading.DispatcherPriority.Input);
        }

         // Perfrom final cleanup with Data Grid control.
        void FinalCleanup()
        {
            // Perform cleanup for the document editor
            if (this.DataContext != null)
            {
                // The ItemsSource and SelectedItem bindings are cleared before the grid field is
                // set to null, while the grid can still be reached.
                BindingOperations.ClearBinding(this.SubjectListGrid, DataControlBase.ItemsSourceProperty);
                BindingOperations.ClearBinding(this.SubjectListGrid, DataControlBase.SelectedItemProperty);
                this.SubjectListGrid = null;
                this.DataContext = null;
                GC.Collect();
            }
        }

        // Event handler for records in custom fields
        void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            var sortComparer = ((FormInfoViewModel)DataContext).SortComparers.GetComparer(e.Column.FieldName);

            if(sortComparer != null)
            {
                e.Result = sortComparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }

        }

        /// <summary>
        /// For column header menus only, the default items are cleared and the grouping, best-fit
        /// and column chooser items are removed.
        /// </summary>
        private void tRView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (e.Customizations != null)
                if (e.MenuType == GridMenuType.Column)
                {
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupBox"});
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupColumn" });

                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFitColumns" });

                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                }
        }
        /// <summary>
        /// Ctrl+Shift+click marks the selected row as the copy source. Ctrl+click alone applies the
        /// copy and then sends a message to show the form details of the selected row, found by its
        /// index in SubjectCollection.
        /// </summary>
        private void tRView_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if((Keyboard.Modifiers & ModifierKeys.Control) > 0)
            {
                if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0)
                {
                    ((FormInfoViewModel)DataContext).SetCopySourceFlag(SubjectListGrid.SelectedItem);
                }
                else
                {
                    ((FormInfoViewModel)DataContext).ApplyRowDataCopy();

                    LoadFormDetailsDataMessage jumpMessage = new LoadFormDetailsDataMessage()
                    {
                        DetailRecordIdx = ((FormInfoViewModel)DataContext).SubjectCollection.IndexOf(SubjectListGrid.SelectedItem),
                        Level = ETemplateLevelType.Document,
                        EditorContext = EEditorContext.Document,
                        IsNew = false,
                    };

                    Messenger.Default.Send(jumpMessage);
                }
            }
        }

        private void Edit_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (((FormInfoViewModel)DataContext).OpenFormDetailsCommand.CanExecute(null))
            {
                ((FormInfoViewModel)DataContext).OpenFormDetailsCommand.Execute(null);
            }
        }

        private void Delete_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (((FormInfoViewModel)DataContext).UnlinkSubjectCommand.CanExecute(null))
            {
                ((FormInfoViewModel)DataContext).UnlinkSubjectCommand.Execute(null);
            }
        }

        private void SetCopySrc_ItemClick(object sender, ItemClickEventArgs e)
        {
            // Takes the selected row as the copy source. It is null when the grid is empty.
            object theRowItem = null;
            // Takes the selected row as the copy source. It is null
            // when the grid is empty.
            if (SubjectListGrid.VisibleRowCount > 0)
            {
                theRowItem = SubjectListGrid.SelectedItem;
            }

            if (((FormInfoViewModel)DataContext).SelectCopySourceCommand.CanExecute(theRowItem))
            {
                ((FormInfoViewModel)DataContext).SelectCopySourceCommand.Execute(theRowItem);
            }
        }

        private void ApplyCopy_ItemClick(object sender, ItemClickEventArgs e)
        {
            if (((FormInfoViewModel)DataContext).CopyActionCommand.CanExecute(null))
            {
                ((FormInfoViewModel)DataContext).CopyActionCommand.Execute(null);
            }
        }

        private void SubjectListGrid_EndSorting(object sender, RoutedEventArgs e)
        {
            UpdateRowMapping();
        }

        /// <summary>
        /// Maps each visible row's handle to its SubjectID, for example three rows sorted so that
        /// visible index 0 has handle 2 and SubjectID 17, giving the entry 2 → 17. Only visible
        /// rows are included, and the map is sent on the default Messenger for other views to use.
        /// </summary>
        private void UpdateRowMapping()
        {
            Dictionary<int, long> rowMapping = new Dictionary<int, long>();

            for (int visibleIndex = 0; visibleIndex < SubjectListGrid.VisibleRowCount; ++visibleIndex)
            {
                int rowHandle = SubjectListGrid.GetRowHandleByVisibleIndex(visibleIndex);
                dynamic rowObj = SubjectListGrid.GetRow(rowHandle);
                // The row is read as dynamic, so a missing SubjectID member shows up as an error
                // at run time rather than at compile time.
                rowMapping.Add(rowHandle, (long)rowObj.SubjectID);
            }

            Messenger.Default.Send<SubjectGridRowMapping>(new SubjectGridRowMapping() { RowMapping = rowMapping });

        }

        /// <summary>
        /// Ctrl+Space is marked handled so the grid does not act on the Space key itself. Adding
        /// Shift chooses the copy source; Ctrl+Space alone applies the copy. The click handlers
        /// receive null event arguments, which they do not read.
        /// </summary>
        private void tRView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Space && ((Keyboard.Modifiers & ModifierKeys.Control) != 0))
            {
                e.Handled = true;

                if ((Keyboard.Modifiers & ModifierKeys.Shift) != 0)
                {
                    this.SetCopySrc_ItemClick(sender, null);
                }
                else
                {
                    this.ApplyCopy_ItemClick(sender, null);
                }
            }
        }
    }
}
