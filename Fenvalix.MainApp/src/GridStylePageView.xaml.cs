using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using DevExpress.Xpf.Grid;
using System.IO;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for GridStylePageView.xaml
    /// </summary>
    public partial class GridStylePageView : UserControl
    {
        readonly string vmKey;
        private Guid _GridStylePageViewGuid;
        public int PageNumber { get; set; }
        double gridWidth;
        double fixedWidth;
        double nonFixedWidth;
        bool bNewGridSize;
        private bool _inCleanup;

        // This is used to track combobox in edit mode with the first cell editor: when focused on from the
        // grid control tabNavigation , TableView_GetActiveEditorNeedsKey is invoked but this event is not raised nonetheless
        // Thus , in order to catch this focus in so as to initialize the selectallUnlike the description editor 
        // (which makes use of the PreviewMouseUp event for performing the SelectAll() , this editor's behavior does not
        // surface any PreviewMouseUp when focus occurs as described. This semantic depends on the WPF libraries
        List<BaseEdit> EditorsToFocus = new List<BaseEdit>();

        public GridStylePageView(int pageNo)
        {
            _GridStylePageViewGuid = Guid.NewGuid();
            InitializeComponent();
            vmKey = "Key" + pageNo.ToString();
            this.PageNumber = pageNo;
            this.DataContext = Common.Ioc.SimpleIoc.Default.GetInstance<GridStylePageViewModel>(vmKey);
            ((GridStylePageViewModel)this.DataContext).CurrentPage = pageNo;

            // grab font typeface, which we use to measure the width of text strings during rendering
            Typeface typeFaceToUse;
            typeFaceToUse = new Typeface(DetailGrid.FontFamily, DetailGrid.FontStyle, DetailGrid.FontWeight, DetailGrid.FontStretch);
            ((GridStylePageViewModel)this.DataContext).Typeface = typeFaceToUse;
            ((GridStylePageViewModel)this.DataContext).TypeFontSize = DetailGrid.FontSize;
            ((GridStylePageViewModel)this.DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;

            DetailGrid.Loaded += DetailGrid_Loaded;

            Messenger.Default.Register<String>(this, MsgMonitor);
            Messenger.Default.Register<RefreshSubjDocLinkMessage>(this, RefreshSubjDocLink);
            Messenger.Default.Register<CopyModeChangeMessage>(this, CopyModeChange);
        }

        private void RefreshSubjDocLink(RefreshSubjDocLinkMessage msg)
        {
            if (msg.TemplateType == ETemplateFormatType.Form)
            {
                // Resorting rebuilds the row mapping and can move the grid's selection, so it must
                // run before the selection is set from the message below.
                if (msg.ResortLinks)  // this needs to be done prior to setting SelectSuboject ID , otherwise selectsubject gets changed
                {
                    ReSortGrid();     // this will recompute the rowmapping in messager.
                }
                // Zero here means "select the row just added", so it is replaced with the
                // SubjectID of the last item in ContentDataSet. This throws when the set is empty.
                if (msg.SelectSubjectID == 0)   // for edit cases, don't set this to zero
                {
                    msg.SelectSubjectID = ((dynamic)(this.DataContext as GridStylePageViewModel).ContentDataSet[ 
                        (this.DataContext as GridStylePageViewModel).ContentDataSet.Count-1 ]).SubjectID;   // select last row data added
                }
                // A null ID activates the editor on the current row without changing the
                // selection.
                if (msg.SelectSubjectID == null)
                {
                    // the (SubjectId==null) indicates a new subject was added, so we want to activate 
                    // the editor on the first column of the new row
                    ActivateEditor();
                }
                if (msg.SelectSubjectID != null)
                {
                    foreach (object subj in (this.DataContext as GridStylePageViewModel).ContentDataSet)
                    {
                        // IDs are compared as strings, so a numeric ID and a boxed or differently
                        // typed value holding the same number still match. The selection only
                        // moves when CurrentPage is 0.
                        if (((ExpandoVM)subj).SubjectID.ToString() == msg.SelectSubjectID.ToString() &&
                            (this.DataContext as GridStylePageViewModel).CurrentPage == 0)
                        {
                            (this.DataContext as GridStylePageViewModel).SelectedSubject = subj;
                            ActivateEditor();
                        }
                    }
                }
            }
        }

        private void ActivateEditor()
        {
            // The editor is opened only when the first column is editable. The target cell is
            // always column 0 of the focused row.
            if (DetailGrid.Columns.Count > 0 && DetailGrid.Columns[0].AllowEditing == DevExpress.Utils.DefaultBoolean.True)
            {
                // Pending dispatcher work has to be drained first so that the focused row handle
                // reflects the selection just made before the cell is selected and its editor is
                // shown.
                DBUtils.DoEvents();  // give other pending events a chance to finish
                DetailTableView.Focus();
                DetailTableView.SelectCell(DetailTableView.FocusedRowHandle, DetailGrid.Columns[0]);
                DetailGrid.CurrentColumn = DetailGrid.Columns[0];
                DetailTableView.ShowEditor();
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "SAVING CURRENT DOCUMENT" || msg == "SERIALIZE DOCUMENT GRIDS")
            {
                LogUtil.Log(String.Format("GridStylePageView {0} serializing grid (save doc msg).", _GridStylePageViewGuid.ToString()), ELogPriority.Information);
                SerializeGrid();
            }
            if (msg == "CHECK FOR SIZE CHANGE OF GRID")
            {
                AdjustFixedColumns();
            }
        }

        private void CopyModeChange(CopyModeChangeMessage obj)
        {
            SetCopySrc.IsVisible = obj.CopyFields;
            ApplyCopy.IsVisible = obj.CopyFields;
            copySeparator.IsVisible = obj.CopyFields;
        }

        public void Cleanup()
        {
            _inCleanup = true;
            // Every messenger registration made in the constructor is undone here. Otherwise the
            // messenger would keep calling this view after the page is closed.
            Messenger.Default.Unregister<String>(this, MsgMonitor);
            Messenger.Default.Unregister<RefreshSubjDocLinkMessage>(this, RefreshSubjDocLink);
            Messenger.Default.Unregister<CopyModeChangeMessage>(this, CopyModeChange);
            DetailGrid.Loaded -= DetailGrid_Loaded;
            // A null mapping tells receivers to drop the row-to-subject list they hold, so the
            // next page can build a new one.
            Messenger.Default.Send(new SubjectGridRowMapping() { RowMapping = null }); // gross but clears List<SubjectID> so a new list can be created.
            // The bindings are cleared before DetailGrid and DataContext are set to null. After
            // that, any handler that reaches DetailGrid or the view model will throw, which is why
            // _inCleanup is set first.
            BindingOperations.ClearBinding(DetailGrid, GridControl.ItemsSourceProperty);
            BindingOperations.ClearBinding(DetailGrid, GridControl.SelectedItemProperty);
            this.DetailGrid = null;   // needed to decouple unmanaged objects?
            this.DataContext = null;  // needed to decouple unmanaged objects?
            // do garbage collect to reclaim memort associated with grid (RichEditControl?)
            GC.Collect();
        }

        private void BuildHeaderGrid()
        {
            DetailGrid.Columns.Clear();
            (this.DataContext as GridStylePageViewModel).LoadHeaderBands(PageNumber);

            // apply custom column sorting for columns with comparers
            foreach (ClzDXColumn clzcol in DetailGrid.Columns)
            {
                // Only columns that have a registered comparer are switched to custom sorting, and
                // OnCustomColumnSort uses the same lookup, so the two must agree on FieldName.
                if ((this.DataContext as GridStylePageViewModel).SortComparers.GetComparer(clzcol.FieldName) != null)
                {
                    (this.DataContext as GridStylePageViewModel).SortComparers.GetComparer(clzcol.FieldName);
                    clzcol.SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom;
                }

                if (clzcol.NumCaps > 0)
                {
                    // Setup custom binding on column for num caps enforcement (each time date is editted)
                    // The BindingBase object persists all the information necessary to associate a 
                    // source object and an expression to evaluate, along with other
                    // configuration options that describe details of the binding.
                    var currCol = clzcol;
                    // The new binding reuses the path of the binding the column already had, so
                    // the column must already carry a Binding. Any other BindingBase type makes
                    // this cast throw.
                    string origColBndngName = ((Binding)currCol.Binding).Path.Path;
                    // A NumCaps of 1 passes 1 to the converter. Any larger value passes 99.
                    if (clzcol.NumCaps == 1) // eg. Person's Name, force first letter caps
                    {
                        currCol.Binding = new Binding(origColBndngName)
                        {
                            Mode = System.Windows.Data.BindingMode.TwoWay,
                            RelativeSource = RelativeSource.Self,
                            Converter = new NumCapsConverter(),
                            ConverterParameter = 1 // NumCaps 1
                        };
                    }
                    else
                    {
                        currCol.Binding = new Binding(origColBndngName)
                        {
                            Mode = System.Windows.Data.BindingMode.TwoWay,
                            RelativeSource = RelativeSource.Self,
                            Converter = new NumCapsConverter(),
                            ConverterParameter = 99 // NumCaps MAX
                        };
                    }
                }
            }
            // Saved settings are applied only after the columns have been rebuilt, and the row
            // mapping is sent last so that it reflects the restored sort order.
            DeserializeGrid(); // adjust settings (if customized)
            UpdateRowMapping();
        }

        private void SerializeGrid()
        {
            DocGridPage pageSettings = (this.DataContext as GridStylePageViewModel).GetCustomPageSettings();
            // Settings are written straight into the page object the view model returns, so a save
            // elsewhere picks them up. Column widths are stored as ActualWidth, which is the width
            // actually rendered.
            pageSettings.Columns = new GridColumnSettings[DetailGrid.Columns.Count()];
            for (int i = 0; i < DetailGrid.Columns.Count(); i++)
            {
                GridColumnSettings settings = new GridColumnSettings()
                {
                    MappingName = DetailGrid.Columns[i].FieldName,
                    Width = DetailGrid.Columns[i].ActualWidth,
                    Visible = DetailGrid.Columns[i].Visible                    
                };
                pageSettings.Columns[i] = settings;
            }

            // now grab any column sorting that may have been applied
            pageSettings.SortDescriptions = new GridSortSettings[DetailGrid.SortInfo.Count];
            for (int i = 0; i < DetailGrid.SortInfo.Count(); i++)
            {
                GridSortSettings settings = new GridSortSettings()
                {
                    MappingName = DetailGrid.SortInfo[i].FieldName,
                    SortDir = (int)DetailGrid.SortInfo[i].SortOrder
                };
                pageSettings.SortDescriptions[i] = settings;
            }
        }

        private void DeserializeGrid()
        {
            DocGridPage pageSettings = (this.DataContext as GridStylePageViewModel).GetCustomPageSettings();            
            
            // the following lines will accomodate any changes to the grid schema (by MS upgrade)
            // by simply dumping out the saved settings if the number of columns do not match
            try
            {
                // Saved settings are applied only when the column count matches. Columns are
                // looked up by MappingName, not by position, so a renamed column throws and ends
                // up in the catch block below.
                if (pageSettings.Columns != null && DetailGrid.Columns.Count() == pageSettings.Columns.Count())
                {
                    for (int i = 0; i < DetailGrid.Columns.Count(); i++)
                    {
                        DetailGrid.Columns[pageSettings.Columns[i].MappingName].Width = pageSettings.Columns[i].Width;
                        DetailGrid.Columns[pageSettings.Columns[i].MappingName].Visible = pageSettings.Columns[i].Visible;
                    }

                    // Now apply any col sorting that was applied during prior session
                    if (pageSettings.SortDescriptions != null && pageSettings.SortDescriptions.Count() > 0)
                    {
                        DetailGrid.SortInfo.Clear();
                        int cnt = 0;
                        foreach (GridSortSettings gss in pageSettings.SortDescriptions)
                        {
                            DetailGrid.SortInfo.Add(new GridSortInfo()
                            {
                                FieldName = gss.MappingName,
                                SortOrder = (System.ComponentModel.ListSortDirection)gss.SortDir,
                                SortIndex = cnt
                            });
                            cnt++;
                        }
                    }
                }
                else
                {
                    // When the count does not match, the stored columns are discarded and the
                    // page's default sort is used instead.
                    pageSettings.Columns = null;
                    Dictionary<int, GridSortSettings> defaultSortSettings = (this.DataContext as GridStylePageViewModel).GetDefaultSortSettings(
                        PageNumber);
                    if (DetailGrid.SortInfo != null)
                    {
                        DetailGrid.SortInfo.Clear();
                    }
                    if (defaultSortSettings != null)
                    {
                        for (int i = 0; i < defaultSortSettings.Count; i++)
                        {
                            // Default sort keys must run 0, 1, 2 and so on with no gaps. Any gap
                            // clears all sorting rather than applying a partial order.
                            if (defaultSortSettings.ContainsKey(i))
                            {
                                DetailGrid.SortInfo.Add(new GridSortInfo()
                                {
                                    FieldName = "RowData.Row." + defaultSortSettings[i].MappingName,
                                    SortOrder = (System.ComponentModel.ListSortDirection)defaultSortSettings[i].SortDir,
                                    SortIndex = i
                                });
                            }
                            else
                            {
                                DetailGrid.SortInfo.Clear();  // this indicates an error condition so remove this sort
                                break;
                            }
                        }
                    }
                }                
            }
            catch (Exception e)
            {
                LogUtil.Log("Deserialize failed.", ELogPriority.Error);
                LogUtil.LogException(e);
            }
        }

        private void DetailGrid_Loaded(object sender, RoutedEventArgs e)
        {
            // The data and columns are built only on the first load. A later load keeps the
            // existing grid and only reselects the last row.
            if ((this.DataContext as GridStylePageViewModel).ContentDataSet == null)
            {
                (this.DataContext as GridStylePageViewModel).LoadContentData();
                BuildHeaderGrid();
            }

            // we select the last row (this way when editing , valid grid focused context is established)
            
            object lastRow = null;
            if (DetailGrid.VisibleRowCount > 0)
            {
                // The last visible row is used, so under sorting this is the last row in sorted
                // order, not the last item in ContentDataSet.
                var lastRowHandle = DetailGrid.GetRowHandleByVisibleIndex(DetailGrid.VisibleRowCount-1);
                lastRow = DetailGrid.GetRow(lastRowHandle);
                (this.DataContext as GridStylePageViewModel).SelectedSubject = lastRow;
                (this.DataContext as GridStylePageViewModel).SetCopySourceFlag((this.DataContext as GridStylePageViewModel).SelectedSubject);
            }
        }

        /// <summary>
        /// used to override standard expando typed column sorting algorithm for those cols with
        /// special valid type built in
        /// </summary>
        private void OnCustomColumnSort(object sender, CustomColumnSortEventArgs e)
        {
            IComparer<object> comparer = (this.DataContext as GridStylePageViewModel).SortComparers.GetComparer(e.Column.FieldName);
            if (comparer != null)
            {
                e.Result = comparer.Compare(e.Row1, e.Row2);
                e.Handled = true;
            }
        }

        /// <summary>
        /// prior to reorder grid, ensure date cols are up-to-date
        /// </summary>
        private void ResortGrid_Click(object sender, ItemClickEventArgs e)
        {
            (this.DataContext as GridStylePageViewModel).UpdateDateSortValues();
            ReSortGrid();
        }

        private void ReSortGrid()
        {
            if (DetailGrid.SortInfo != null)
            {
                // Copying the sort entries out, clearing them and adding them back makes the grid
                // sort again with its current sort settings, including custom comparers whose
                // values may have changed.
                GridSortInfoCollection oldSortColumns = new GridSortInfoCollection();
                foreach (GridSortInfo sc in DetailGrid.SortInfo)
                {
                    oldSortColumns.Add(sc);
                }
                DetailGrid.SortInfo.Clear();

                foreach (GridSortInfo sc in oldSortColumns)
                {
                    DetailGrid.SortInfo.Add(sc);
                }
            }
            UpdateRowMapping();
        }

        /// <summary>
        /// CustomDisplayText implementation on editors provides the appropriate formatting of the user facing
        /// understanding depending on the type of data
        /// </summary>
        private void PART_EditorX_CustomDisplayText(object sender, CustomDisplayTextEventArgs e)
        {
            if (sender != null && e.EditValue != null)
            {
                string origDisplayText = e.EditValue.ToString();
                if (sender is BaseEdit)
                {
                    e.DisplayText = GetDisplayText((BaseEdit)sender, origDisplayText);
                    e.Handled = true;
                }
                else
                {
                    e.DisplayText = origDisplayText;
                }
            }
        }

        /// <summary>
        /// Performs a depth-first search for a child object with the specified name.
        /// </summary>
        public static DependencyObject FindChild(DependencyObject parent, string name)
        {
            // confim parent notnull and name is proper
            if (parent == null || String.IsNullOrEmpty(name))
                return null;

            // Templates are applied before walking the children so that template parts such as
            // PART_Content exist in the visual tree. The search ends at the first match.
            if (parent is FrameworkElement && (parent as FrameworkElement).Name == name) { return parent; }
            DependencyObject result = null;
            if (parent is FrameworkElement)
            {
                (parent as FrameworkElement).ApplyTemplate();
            }
            int count = VisualTreeHelper.GetChildrenCount(parent);
            for (int i = 0; i < count; i++)
            {
                result = FindChild(VisualTreeHelper.GetChild(parent, i), name);
                if (result != null) { break; }
            }

            return result;
        }

        private string GetDisplayText(BaseEdit sender, string editValue)
        {
            Double editorWidth = sender.ActualWidth;
            string displayText = editValue;

            // An exact type check is used, so subclasses of ComboBoxEdit keep the outer
            // ActualWidth. For a plain combo, the inner content part is narrower than the whole
            // editor because of the drop-down button, so its width gives a tighter cut.
            if (sender.GetType() == typeof(ComboBoxEdit))
            {
                var child = FindChild((ComboBoxEdit)sender, "PART_Content");
                if (child != null)
                {
                    editorWidth = ((EditorControl)child).ActualWidth;
                }
            }

            double TxtwidthInPixels = ((GridStylePageViewModel)(this.DataContext)).MeasureString(editValue).Width;
            double DotswidthInPixels = ((GridStylePageViewModel)(this.DataContext)).MeasureString("...").Width;
            // A zero width means the editor has not been laid out yet; nothing is cut then, so the
            // full text shows until a later size change calls for new display text.
            if (editorWidth > 0 && editorWidth < TxtwidthInPixels) // editorWidth!=0 indicates editor is illuminated
            {
                // Example: a 100-character value measuring 500 px in a 400 px editor, where "..."
                // measures 15 px, gives (500 - 400 + 15) / 500 * 100 = 23, plus 3 for the dots, so
                // 26 characters are dropped and 74 are kept before the "...". The ratio assumes
                // characters are of roughly even width, so the result can still be slightly too
                // wide or too narrow.
                Int32 cutoffPos = (Int32)((TxtwidthInPixels - editorWidth + DotswidthInPixels) / TxtwidthInPixels * editValue.Length) + "...".Length;
                // If the text is so short that the cutoff would reach past its start, the whole
                // value is dropped and only "..." is shown, which keeps Substring from getting a
                // negative length.
                if (cutoffPos > editValue.Length)
                {
                    cutoffPos = editValue.Count();
                }
                displayText = editValue.Substring(0, editValue.Length - cutoffPos) + "...";
            }
            return displayText;
        }

        private void PART_EditorX_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (sender != null &&
                sender is BaseEdit &&
                sender.GetType() == typeof(ClzFlexTextEdit))
            {
                if (e.WidthChanged)
                {
                    ((ClzFlexTextEdit)sender).RegenDisplayText();   // DisplayText auto-updating upon sizechange.
                }
            }
        }

        /// <summary>
        /// Raised each time focus moves to a new cell while tabbing across the grid; resets the state of
        /// the auto-complete and text editors so that no stale popup, selection or caret position remains.
        /// </summary>
        private void TableView_GetActiveEditorNeedsKey(object sender, GetActiveEditorNeedsKeyEventArgs e)
        {
            // An exact type match is used here, so classes derived from
            // ClzAutoCompleteEditBase skip this block.
            if (e.TemplateChild.GetType() == typeof(ClzAutoCompleteEditBase))
            {
                ClzAutoCompleteEditBase combo = (ClzAutoCompleteEditBase)e.TemplateChild;
                if (e.Key == Key.Tab)  // Tab key indicates exit from this editor move to the next one
                {
                    if (combo.IsPopupOpen && combo.PopupElement != null && combo.PopupElement is GridControl)
                    {
                        GridControl grid = combo.PopupElement as GridControl;
                        // The popup's current item is committed and the key is kept from the
                        // editor only when the typed text already equals that item's name. In
                        // every case, Tab with an open popup returns here without clearing the
                        // selection.
                        if (grid.SelectedItem != null && string.Compare(combo.EditText, ((IndexedNameListItem)grid.SelectedItem).Name) == 0)  // if combo both open and key==Tab, assume editor moved off with no selection change, so keep same selection unless different
                        {
                            combo.EditValue = ((IndexedNameListItem)grid.SelectedItem).Name;
                            combo.SelectAll();
                            combo.ClosePopup();  // in some cases, when tabbing , the popup is open but no selection done so close popup editor
                            e.NeedsKey = false;
                            e.Handled = true;
                        }
                        return;
                    }

                    // this is to avoid a condition where on exit from the editor the text
                    // is highlighted (and thus probably stale data visually). We remove the 
                    // highlighting upon exit.
                    if (combo.SelectionLength > 0)
                    {
                        combo.SelectionLength = 0;
                    }
                }
            }

            // when the End or Home key is used we want to ensure textboxes don't encounter stale data
            // in terms of caret location in the text, and that no highlighting is left on the text.
            if (e.TemplateChild is TextEdit)
            {
                TextEdit txt = (TextEdit)e.TemplateChild;
                switch (e.Key)
                {
                    case Key.End:  // caret goes to the last character, never with highlighting
                        // NeedsKey keeps Home and End inside the text editor, so the caret moves
                        // within the text instead of the grid moving to another cell.
                        txt.SelectionStart = 0;
                        txt.SelectionLength = 0;
                        txt.CaretIndex = txt.Text.Length;
                        e.NeedsKey = true;
                        e.Handled = true;
                        break;
                    case Key.Home:
                        txt.SelectionStart = 0;
                        txt.SelectionLength = 0;
                        txt.CaretIndex = 0;
                        e.NeedsKey = true;
                        e.Handled = true;
                        break;
                    default:
                        break;
                }
            }
        }


         private void PART_Editor_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        { 
            ClzAutoCompleteEditBase combo = sender as ClzAutoCompleteEditBase;
            // The editor is remembered here so that the mouse-up which follows the focus change
            // runs SelectAll only once. Only auto-complete editors are added, and each only once.
            if (combo != null && !EditorsToFocus.Contains(combo))
            {
                EditorsToFocus.Add(combo);
            }
        }

        private void PART_Editor_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            ClzAutoCompleteEditBase combo = sender as ClzAutoCompleteEditBase;
            if (EditorsToFocus.Contains(combo))
            {
                EditorsToFocus.Remove(combo);
                // SelectAll is posted to run later so it happens after the mouse-up has finished
                // placing the caret; if it ran at once, the click would undo the selection.
                this.Dispatcher.BeginInvoke((Action)(() =>
                {
                    combo.SelectAll();
                }));
            }
        }

        /// <summary>
        /// The DetailGrid has built in popup menu for user interaction
        /// , many of which are not relevant and would impact user behavior, hence we remove it
        /// </summary>
        private void TableView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (e.Customizations != null)
            {
                if (e.MenuType == GridMenuType.Column)
                {
                    e.Customizations.Clear();
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupBox" }); // group boc column
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemGroupColumn" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFit" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "BestFitColumns" });
                    e.Customizations.Add(new RemoveAction() { ElementName = "ItemColumnChooser" });
                }
                else if (e.MenuType == GridMenuType.Band)
                {
                    e.Customizations.Clear();
                    // Band header menus are suppressed entirely. Column menus keep every item
                    // except grouping, best fit and the column chooser.
                    e.Handled = true;
                }
            }

        }

        private void AdjustFixedColumns()
        {
            // Upon resizes and other factors, the fixed columns begin to slide
            // into the variable labels portion of the grid
            // The following two methods adjust the fixed columns in the grid
            if (bNewGridSize && Mouse.LeftButton != MouseButtonState.Pressed && Mouse.RightButton != MouseButtonState.Pressed)
            {
                // this section adjustes the fixed column sizes by retrieving the differeence
                // in the various containers widths and applying it to the DetailList column
                DetailGrid.BeginInit();
                (this.DataContext as GridStylePageViewModel).UpdateFixedColumns(DetailTableView.ActualWidth,
                    DetailTableView.FixedLeftContentWidth);
                DetailGrid.EndInit();
                // this causes the column width issue to be applied to the grid
                DetailGrid.RefreshData();
                bNewGridSize = false;
            }
        }

        private void UpdateRowMapping()
        {
            Dictionary<int, Int64> updatedMap = new Dictionary<int,long>();
            for (int i=0; i<DetailGrid.VisibleRowCount; i++)
            {
                int rowHandle = DetailGrid.GetRowHandleByVisibleIndex(i);
                var row = DetailGrid.GetRow(rowHandle);
                // Rows without a SubjectID are left out of the map, which links row handles to
                // subject IDs.
                if ((row as dynamic) != null && (row as dynamic).SubjectID != null)
                {
                    updatedMap.Add(rowHandle, (long)(((row as dynamic).SubjectID)));
                }
            }
            Messenger.Default.Send(new SubjectGridRowMapping() {RowMapping = updatedMap});
        }

        private void RecordSizeChangeValues()
        {
            if (DetailGrid != null && DetailTableView != null)
            {
                // Sizes are recorded only after the view has laid out some content. Zero widths
                // would mean layout has not happened yet.
                if (DetailTableView.FixedLeftContentWidth > 0 || DetailTableView.FixedNoneContentWidth > 0)
                {
                    gridWidth = DetailGrid.ActualWidth;
                    fixedWidth = DetailTableView.FixedLeftContentWidth;
                    nonFixedWidth = DetailTableView.FixedNoneContentWidth;
                    bNewGridSize = true;
                }
            }
        }

        private void DetailGrid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            RecordSizeChangeValues();
        }

        /// <summary>
        /// This method handles the call to have the gridpage fully initialized.
        /// </summary>
        private void GridPageView_Loaded(object sender, RoutedEventArgs e)
        {
            // The work is posted at Input priority so that it runs after layout, once
            // FixedLeftContentWidth holds real values.
            this.Dispatcher.InvokeAsync(() => { GridPageFullyLoaded(); }, DispatcherPriority.Input);
        }

        internal void GridPageFullyLoaded()
        {
            RecordSizeChangeValues();
            AdjustFixedColumns();
        }

        private void DetailTableView_CellValueChanged(object sender, CellValueChangedEventArgs e)
        {
            (this.DataContext as GridStylePageViewModel).SetCopySourceFlag(DetailGrid.SelectedItem);
        }

        private void DetailTableView_MouseUp(object sender, MouseButtonEventArgs e)
        {
            // Ctrl+Shift+click marks the selected row as the copy source. Ctrl+click alone copies
            // the source row's data into the selected row and then reselects that row through the
            // refresh message.
            if ((Keyboard.Modifiers & ModifierKeys.Control) > 0) // ctrl key
            {
                if (DetailGrid != null && DetailGrid.SelectedItem != null)
                {
                    if ((Keyboard.Modifiers & ModifierKeys.Shift) > 0) // shift key
                    {
                        (this.DataContext as GridStylePageViewModel).SetCopySourceFlag(DetailGrid.SelectedItem);
                        return;
                    }

                    (this.DataContext as GridStylePageViewModel).ApplyRowDataCopy();
                    var msg = new RefreshSubjDocLinkMessage()
                    {
                        ResortLinks = false,
                        SelectSubjectID = ((ExpandoVM)DetailGrid.SelectedItem).SubjectID,
                        TemplateType = ETemplateFormatType.Form
                    };
                    Messenger.Default.Send(msg);
                }
                else
                {
                    LogUtil.Log("DetailGridItem null and action skipped.", ELogPriority.Information);
                }
            }
        }

        private void DelSubjDoc_ItemClick(object sender, ItemClickEventArgs e)
        {
            if ((this.DataContext as GridStylePageViewModel).DeleteSubjectDocCommand.CanExecute(null))
            {
                (this.DataContext as GridStylePageViewModel).DeleteSubjectDocCommand.Execute(null);
                (this.DataContext as GridStylePageViewModel).SelectedSubject = null;
                // After a delete, the copy source is reset to the last visible row. When the grid
                // is empty, null is passed to the command.
                SetCopySrc_ItemClick(sender, e); // make sure copy source item always set to bottom of grid.
            }
        }

        private void SetCopySrc_ItemClick(object sender, ItemClickEventArgs e)
        {
            object rw = null;
            if (DetailGrid.VisibleRowCount > 0)
            {
                int rwHndl = DetailGrid.GetRowHandleByVisibleIndex(DetailGrid.VisibleRowCount-1);
                rw = DetailGrid.GetRow(rwHndl);
            }
            if ((this.DataContext as GridStylePageViewModel).SelectCopySourceCommand.CanExecute(rw))
            {
                (this.DataContext as GridStylePageViewModel).SelectCopySourceCommand.Execute(rw);
            }
        }

        private void ApplyCopy_ItemClick(object sender, ItemClickEventArgs e)
        {
            if ((this.DataContext as GridStylePageViewModel).CopyActionCommand.CanExecute(null))
            {
                (this.DataContext as GridStylePageViewModel).CopyActionCommand.Execute(null);
            }
        }

        private void DetailTableView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The caret cannot leave the first or last visible column with Left or Right, so these
            // keys never wrap to another row.
            if (e.Key == Key.Left && DetailGrid.CurrentColumn.ActualVisibleIndex == 0)
            {
                e.Handled = true;
            }
            else if (e.Key == Key.Right && DetailGrid.CurrentColumn.ActualVisibleIndex == DetailTableView.VisibleColumns.Count - 1)
            {
                e.Handled = true;
            }
        }

        private void DetailGrid_EndSorting(object sender, RoutedEventArgs e)
        {
            UpdateRowMapping();
        }
    }
}
