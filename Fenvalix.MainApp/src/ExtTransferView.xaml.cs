/*
 * Code-behind for a themed export dialog. The constructor passes the record class, type and ID to
 * the view model held in DataContext, picks which tabs are visible, and runs LoadDataPart1.
 * Window_ContentRendered then runs LoadDataPart2 and either applies export settings or closes the
 * window. While open, the window listens on the default messenger for string, tree-refresh and
 * busy-indicator messages, and Cleanup must be called to drop those registrations and reset the
 * view model. Tree list handlers keep checkbox state consistent with parent records, limit which
 * cells can be edited, and pick the context menu items for the events list.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService.Wrappers;
using DevExpress.Data.TreeList;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ExtTransferView.xaml
    /// </summary>
    public partial class ExtTransferView : ThemedWindow
    {
        /// <summary>
        /// View model behind the wait indicator. Its Status is overwritten from each busy message's
        /// Header, and it is passed to the SplashScreenManager when the manager is created.
        /// </summary>
        private ClzBusyIndicatorViewModel busyIndicatorVM;
        /// <summary>
        /// Created once in the constructor around busyIndicatorVM. Cleanup sets it to null only
        /// after unregistering the busy-indicator handler, which is the only code here that shows
        /// or closes it.
        /// </summary>
        public SplashScreenManager ClzBusyIndicatorMgr { get; set; }

        /// <summary>
        /// Set by whichever of the Export or Close buttons runs first, so DialogResult is assigned
        /// at most once from those buttons.
        /// </summary>
        bool _closed = false;
        /// <summary>
        /// Set true only in Window_ContentRendered, when LoadDataPart2 reports goToEditor and the
        /// window is about to close; callers read it after the dialog ends.
        /// </summary>
        public bool GoToEditor { get; set; }
        /// <summary>
        /// Becomes true when LoadDataPart1 returns false or throws. The constructor still
        /// completes, so the caller must check this before relying on the dialog.
        /// </summary>
        public bool Canceled { get; set; }

        /// <summary>
        /// Order matters here. The view model's record fields and OwnerWindow are filled before
        /// LoadDataPart1, and the tabs are set before the load. Window_ContentRendered then
        /// finishes loading.
        /// </summary>
        public ExtTransferView(EOverlayScreenType recordClass, long recordType, long recordID)
        {
            InitializeComponent();

            Canceled = false;

            // The application zoom scales both the content and the window. For example, with zoom
            // 1.25, a 400 by 600 window becomes 500 by 750, so the scaled content still fits.
            double zoom = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoom, zoom);
            this.Height *= zoom; this.Width *= zoom;
            // These three registrations stay active until Cleanup unregisters them, even after the
            // window has closed.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            Messenger.Default.Register<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
            busyIndicatorVM = new ClzBusyIndicatorViewModel();
            ClzBusyIndicatorMgr = SplashScreenManager.CreateWaitIndicator(busyIndicatorVM, false);

            ((ExtTransferViewModel)this.DataContext).RecordClass = recordClass;
            ((ExtTransferViewModel)this.DataContext).RecordType = recordType;
            ((ExtTransferViewModel)this.DataContext).RecordID = recordID;
            ((ExtTransferViewModel)this.DataContext).OwnerWindow = this;

            // Logged before the tab setup, so every attempt is recorded, including record classes
            // that fall into the default case.
            LogUtil.Log("Setting up export of " + recordClass.ToString() + " record ID " + recordID.ToString(), ELogPriority.Information, null);

            // The record class decides which export tabs are shown and which one is selected
            // first. The settings button is shown only for Subject.
            switch (recordClass)
            {
                // Subject shows all five tabs plus the settings button and opens on People.
                case EOverlayScreenType.Subject:
                    //we could export people, events, sources, repos and families
                    PeopleTab.Visibility = Visibility.Visible;
                    EventsTab.Visibility = Visibility.Visible;
                    SourceTab.Visibility = Visibility.Visible;
                    ReposTab.Visibility = Visibility.Visible;
                    FamilyTab.Visibility = Visibility.Visible;
                    SettingsButton.Visibility = Visibility.Visible;
                    etTabControl.SelectedItem = PeopleTab;
                    break;
                case EOverlayScreenType.Repository:
                    //we will export repos only.
                    PeopleTab.Visibility = Visibility.Collapsed;
                    EventsTab.Visibility = Visibility.Collapsed;
                    SourceTab.Visibility = Visibility.Collapsed;
                    ReposTab.Visibility = Visibility.Visible;
                    FamilyTab.Visibility = Visibility.Collapsed;
                    SettingsButton.Visibility = Visibility.Collapsed;
                    etTabControl.SelectedItem = ReposTab;
                    break;
                // Source shows the Source and Repository tabs and opens on Source.
                case EOverlayScreenType.Source:
                    PeopleTab.Visibility = Visibility.Collapsed;
                    EventsTab.Visibility = Visibility.Collapsed;
                    SourceTab.Visibility = Visibility.Visible;
                    ReposTab.Visibility = Visibility.Visible;
                    FamilyTab.Visibility = Visibility.Collapsed;
                    SettingsButton.Visibility = Visibility.Collapsed;
                    etTabControl.SelectedItem = SourceTab;
                    break;
                // eEventMgt shows only the People tab.
                case EOverlayScreenType.eEventMgt:
                    //Event mgt
                    PeopleTab.Visibility = Visibility.Visible;
                    EventsTab.Visibility = Visibility.Collapsed;
                    SourceTab.Visibility = Visibility.Collapsed;
                    ReposTab.Visibility = Visibility.Collapsed;
                    FamilyTab.Visibility = Visibility.Collapsed;
                    SettingsButton.Visibility = Visibility.Collapsed;
                    etTabControl.SelectedItem = PeopleTab;
                    break;
                // Any other class hides the window and logs an error. Execution still continues
                // into LoadDataPart1 below.
                default:
                    this.Hide();
                    LogUtil.Log("Attempted to export invalid record type.", ELogPriority.Error, null);
                    break;
            }

            // A true result from LoadDataPart1 sets the title from the export file type's label. A
            // false result or an exception marks the dialog Canceled. An exception is also logged
            // and shown to the user.
            try
            {
                if(((ExtTransferViewModel)this.DataContext).LoadDataPart1())
                    Title = string.Format("Export to {0}", ((ExtTransferViewModel)this.DataContext).ExportFileType.GetLabel());
                else
                    Canceled = true;
            }
            catch (Exception e1)
            {
                LogUtil.Log("Error while loading external data", ELogPriority.Error, null);
                LogUtil.LogException(e1);
                ((ExtTransferViewModel)this.DataContext).ShowExceptionMsg(e1, "Error while loading external data.");
                Canceled = true;
            }

            //always turn off busy indicator because visual redraws...
            Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage { IsBusy = false, ForMainWindow = false});
            // Clearing the application-wide cursor override restores the normal cursor after
            // loading.
            Mouse.OverrideCursor = null;
        }
        //Detect double click on main grid 
        #region Grid Double Click
        private void vtMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Reacts only when the sender's type is exactly GridControl and an item is selected. A
            // double click in the first visible column then toggles the clicked node.
            GridControl g; TreeListView tl;
            if (sender.GetType() == typeof(GridControl))
            {
                g = sender as GridControl;
                tl = g.View as TreeListView;
            }
            else return;

            if (((DataControlBase)g).SelectedItem == null) return;

            var hitInfo = tl.CalcHitInfo(e.OriginalSource as DependencyObject);

            // Double clicks in any other column, or outside a row, leave the tree unchanged.
            if (hitInfo.InRow && hitInfo.Column.ActualVisibleIndex == 0)
            {
                TreeListNode node;
                node = tl.GetNodeByRowHandle(hitInfo.RowHandle);

                if (node.Content != null)
                {
                    // An expanded node is collapsed. A collapsed node is expanded only if it has
                    // children, so a leaf does nothing.
                    if (node.IsExpanded == true)
                    {
                        tl.CollapseNode(hitInfo.RowHandle);
                        return;
                    }
                    else
                    {
                        if (node.HasChildren)
                            tl.ExpandNode(hitInfo.RowHandle);
                    }
                }
            }
        }

        #endregion

        #region node expansion and collapse
        /// <summary>
        /// Expanding a top-level node also expands each of its direct children, so two levels open
        /// at once. This handler does not expand anything deeper.
        /// </summary>
        private void NodeExpanded(object sender, TreeListNodeEventArgs e)
        {
            TreeListNode node = e.Node;
            TreeListView tl;

            if (sender.GetType() == typeof(TreeListView))
                tl = sender as TreeListView;
            else return;

            if (node.Level == 0 && node.HasChildren)
            {
                foreach (var n in node.Nodes)
                    tl.ExpandNode(n.RowHandle);
            }
        }

        /// <summary>
        /// Handles refresh requests only for the ExportDialog screen type. For events it expands
        /// the top-level node in vtEvents; for families it expands the whole family tree.
        /// </summary>
        private void RefreshNodeAction(RefreshAssertedTreesMessage obj)
        {
            if (obj.TargetClass == EAssertedTargetClass.Events && obj.ScreenTypes == EClzScreenTypes.ExportDialog)
            {
                TreeListNode _eventEventNode = null;

                if (vtEvents != null && vtEvents.View != null)
                {
                    foreach (TreeListNode n in ((TreeListView)vtEvents.View).Nodes)
                    {
                        // The loop keeps overwriting the variable, so the last level-0 node in the
                        // Nodes order is the one expanded.
                        if (n.Level == 0) { _eventEventNode = n; }
                    }
                    if (_eventEventNode != null) { ((TreeListView)vtEvents.View).ExpandNode(_eventEventNode.RowHandle); return; }
                }
            } else if (obj.TargetClass == EAssertedTargetClass.Families && obj.ScreenTypes == EClzScreenTypes.ExportDialog)
            {
                ((TreeListView)vtFamilies.View).ExpandAllNodes();
            }
        }
        #endregion

        /// <summary>
        /// Runs the export command only when it can execute. The dialog still closes with
        /// DialogResult true even if the command did not run.
        /// </summary>
        private void ExportButton_Click(object sender, RoutedEventArgs e)
        {
            if (((ExtTransferViewModel)this.DataContext).ExportCommand.CanExecute(null))
                ((ExtTransferViewModel)this.DataContext).ExportCommand.Execute(null);

            ((ExtTransferViewModel)this.DataContext).OwnerWindow = null;
            // Guards against assigning DialogResult a second time, for example after the Close
            // button has already ended the dialog.
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
        }

        /// <summary>
        /// Clears the view model's OwnerWindow before ending the dialog with DialogResult false.
        /// Like the Export button, it does this only if no button has closed the window yet.
        /// </summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            ((ExtTransferViewModel)this.DataContext).OwnerWindow = null;
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = false;
            }
        }

        /// <summary>
        /// Clears any selection in the events and people grids once the window has loaded.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            vtEvents.SelectedItem = null; vtPeople.SelectedItem = null;
        }

        /// <summary>
        /// The second load phase runs after the window has first been drawn. The busy indicator and
        /// cursor are reset whatever the outcome.
        /// </summary>
        private void Window_ContentRendered(object sender, EventArgs e)
        {
            bool goToEditor = false;
            bool loadFinished = ((ExtTransferViewModel)this.DataContext).LoadDataPart2(out goToEditor);

            Messenger.Default.Send<BusyIndicatorStatusMessage>(new BusyIndicatorStatusMessage {IsBusy = false, ForMainWindow = false});
            Mouse.OverrideCursor = null;

            // The window stays open only when loading finished and an export file type was chosen.
            // Otherwise it closes.
            if (loadFinished && ((ExtTransferViewModel)this.DataContext).ExportFileType != EFileInterfaceType.None)
            {
                ((ExtTransferViewModel)this.DataContext).ApplyExportSettings();
            }
            else
            {
                // Both branches clear OwnerWindow and close the window. They differ only in
                // setting GoToEditor, which tells the caller to open the editor next.
                if (goToEditor)
                {
                    GoToEditor = true;
                    ((ExtTransferViewModel)this.DataContext).OwnerWindow = null;
                    this.Close();
                }
                else
                {
                    ((ExtTransferViewModel)this.DataContext).OwnerWindow = null;
                    this.Close();
                }
            }
        }

        /// <summary>
        /// Every string sent on the default messenger reaches this handler. Only the exact text
        /// below closes the window.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "EXPORT TRANSFER COMPLETED")
            {
                ((ExtTransferViewModel)this.DataContext).OwnerWindow = null;
                this.Close();
            }
        }

        #region busy indicator 
        /// <summary>
        /// Messages with ForMainWindow true are ignored. The status text is updated even when the
        /// indicator's shown or closed state does not change.
        /// </summary>
        private void UpdateBusyIndicatorStatus(BusyIndicatorStatusMessage obj)
        {
            if (!obj.ForMainWindow) //this message is for me
            {
                // is it busy or not
                ((ClzBusyIndicatorViewModel)busyIndicatorVM).Status = obj.Header;
                // The indicator is shown only from the Closed state and closed only by a not-busy
                // message when it is neither closing nor closed, so repeated messages cannot show
                // it twice or close it twice.
                if (obj.IsBusy == true && ClzBusyIndicatorMgr.State == SplashScreenState.Closed)
                    ClzBusyIndicatorMgr.Show(this, WindowStartupLocation.CenterOwner, true, InputBlockMode.WindowContent, 0);
                else
                    if (!obj.IsBusy && ClzBusyIndicatorMgr.State != SplashScreenState.Closing && ClzBusyIndicatorMgr.State != SplashScreenState.Closed)
                        ClzBusyIndicatorMgr.Close();
            }
        }
        #endregion

        /// <summary>
        /// Unregisters the messenger handlers first, then closes the view model's data and cleans
        /// it up. It then clears DataContext and re-registers the view model type in SimpleIoc, so
        /// a later container lookup builds a new view model instead of returning this one.
        /// </summary>
        public void Cleanup()
        {
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            Messenger.Default.Unregister<BusyIndicatorStatusMessage>(this, UpdateBusyIndicatorStatus);
            ClzBusyIndicatorMgr = null;

            if (this.DataContext != null)
            {
                ((ExtTransferViewModel)this.DataContext).CloseData();
                ((ExtTransferViewModel)this.DataContext).Cleanup();

            }
            this.DataContext = null;
            SimpleIoc.Default.Unregister<ExtTransferViewModel>();
            SimpleIoc.Default.Register<ExtTransferViewModel>();
        }

        #region Checkbox updates by user

        /// <summary>
        /// Every checkbox change on the people tree is first applied to the view model's domain.
        /// Further handling depends on the level of the record.
        /// </summary>
        private void PersonTreeList_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            if(e.Row.GetType() != typeof(TreeGridRecordVM))
                MessageBox.Show("CHECK out DATA TYPE MISMATCH!!!!");

            // The handler continues after the message box is dismissed.
            TreeGridRecordVM rec = (e.Row as TreeGridRecordVM);

            ((ExtTransferViewModel)this.DataContext).UpdateDomain(ESyncType.Subject, rec);

            switch (rec.Level)
            {
                // At level 1, a record's ActivePerson follows its checkbox, and an
                // ExportPersonStatusMessage broadcasts the new state for that SubjectID.
                case 1:
                    rec.ActivePerson = rec.IsChecked;
                    Messenger.Default.Send<ExportPersonStatusMessage>(new ExportPersonStatusMessage { SubjectID = rec.SubjectID, IsActive = rec.IsChecked });
                    break;
                case 2:
                    // At level 2, a check is kept only on selectable records. For example,
                    // checking a row whose Selectable is false leaves IsChecked false.
                    rec.IsChecked &= rec.Selectable;
                    break;
            }

            ((ExtTransferViewModel)this.DataContext).InvalidateData();
        }

        /// <summary>
        /// A non-selectable record with a parent is reset to its parent's checked state, which
        /// undoes the user's click. Any other record updates the Event domain.
        /// </summary>
        private void vtEvents_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            TreeGridRecordVM rec = (e.Row as TreeGridRecordVM);
            if (!rec.Selectable && rec.ParentRec != null)
                rec.IsChecked = rec.ParentRec.IsChecked;
            else
                ((ExtTransferViewModel)this.DataContext).UpdateDomain(ESyncType.Event, rec);
        }

        /// <summary>
        /// Same parent-reset rule as the events tree. Changes that are kept update the domain under
        /// ESyncType.Subject.
        /// </summary>
        private void vtSource_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            TreeGridRecordVM rec = (e.Row as TreeGridRecordVM);
            if (!rec.Selectable && rec.ParentRec != null)
                rec.IsChecked = rec.ParentRec.IsChecked;
            else
                ((ExtTransferViewModel)this.DataContext).UpdateDomain(ESyncType.Subject, rec);
        }

        /// <summary>
        /// Same parent-reset rule. Changes that are kept update the Repository domain.
        /// </summary>
        private void vtRepository_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            TreeGridRecordVM rec = (e.Row as TreeGridRecordVM);
            if (!rec.Selectable && rec.ParentRec != null)
                rec.IsChecked = rec.ParentRec.IsChecked;
            else
                ((ExtTransferViewModel)this.DataContext).UpdateDomain(ESyncType.Repository, rec);
        }

        /// <summary>
        /// Non-selectable children follow their parent. Event-wrapper children also require
        /// ActivePerson, unless the parent is existing. For example, a checked parent with
        /// ActivePerson false and IsExisting false gives false; with IsExisting true it gives true.
        /// </summary>
        private void vtFamilies_NodeCheckStateChanged(object sender, TreeListNodeEventArgs e)
        {
            TreeGridRecordVM rec = (e.Row as TreeGridRecordVM);
            if (!rec.Selectable && rec.ParentRec != null)
            {
                if (rec.RecType == ETreeRecordType.EventWrapper)
                    rec.IsChecked = (rec.ParentRec.IsChecked && rec.ActivePerson) || rec.ParentRec.IsExisting;
                else
                    rec.IsChecked = rec.ParentRec.IsChecked;
            }
            else
            {
                ((ExtTransferViewModel)this.DataContext).UpdateDomain(ESyncType.Family, rec);
            }
        }

        #endregion

        #region CellEditor activation and deactivation events
        /// <summary>
        /// For click, focus and key activation, the focused row's EditableN flag for the column's
        /// visible index decides whether the editor may open. For example, visible column 2 reads
        /// Editable3.
        /// </summary>
        private void TreeList_GetIsEditorActivationAction(object sender, GetIsEditorActivationActionEventArgs e)
        {
            Console.WriteLine(string.Format("GetIsEditorActivationAction   {0}", ((ActivationActionEventArgsBase)e).ActivationAction.ToString()));
            //only if activate
            switch (((ActivationActionEventArgsBase)e).ActivationAction)
                {
                case ActivationAction.ClickEdit:
                case ActivationAction.Focus:
                case ActivationAction.KeyEdit:

                    TreeGridRecordVM rec = ((TreeListView)e.Source).FocusedRowData.Row as TreeGridRecordVM;
                    int visCol = e.Column.VisibleIndex;
                    bool edit = e.IsActivationAction;
                    Console.WriteLine(string.Format("GetIsEditorActivationAction...  Col {0}  IsEdit {1}  col1 text: {2}", visCol.ToString(), edit.ToString(), rec?.Column1Text));

                    // When there is no focused row, or the visible index is above 5, the incoming
                    // IsActivationAction value is kept.
                    if (rec != null)
                    {
                        switch (visCol)
                        {
                            case 0:
                                edit = rec.Editable1;
                                break;
                            case 1:
                                edit = rec.Editable2;
                                break;
                            case 2:
                                edit = rec.Editable3;
                                break;
                            case 3:
                                edit = rec.Editable4;
                                break;
                            case 4:
                                edit = rec.Editable5;
                                break;
                            case 5:
                                edit = rec.Editable6;
                                break;
                        }
                    }

                    // This handler can only cancel an activation, never grant one.
                    if (!edit)
                        e.IsActivationAction = false;
                    break;
                default:
                    break;

            }

        }

        //launched when expand/collapse events occur (due to object recyling, we need to automatically reload StatusTxt blocks
        private void TreeList_ProcessEditorActivationAction(object sender, ProcessEditorActivationActionEventArgs e)
        {
            // Expand and collapse actions ask the grid to raise this event again. Other actions
            // leave RaiseEventAgain as it was.
            Console.WriteLine(string.Format("ProcessEditorActivationAction   {0}", ((ActivationActionEventArgsBase)e).ActivationAction.ToString()));

            switch (((ActivationActionEventArgsBase)e).ActivationAction)
            {
                case ActivationAction.CollapseRowAction:
                    e.RaiseEventAgain = true;
                    break;
                case ActivationAction.ExpandRowAction:
                    e.RaiseEventAgain = true;
                    break;
            }

        }
        #endregion

        #region person AKA name change events

        /// <summary>
        /// UpdateAKAName receives the node's content every time the editor hides, whether or not
        /// the value changed.
        /// </summary>
        private void EventsTreeList_HiddenEditor(object sender, TreeListEditorEventArgs e)
        {
            ((ExtTransferViewModel)this.DataContext).UpdateAKAName(((TreeListNodeBase)e.Node).Content);
            Console.WriteLine(string.Format("HiddenEditor"));
        }

        /// <summary>
        /// When the active editor's type is exactly CheckEdit, arrow keys are marked as not needed
        /// by the editor, so they are left to the view instead of the checkbox.
        /// </summary>
        private void EventsTreeList_GetActiveEditorNeedsKey(object sender, GetActiveEditorNeedsKeyEventArgs e)
        {
            Console.WriteLine(string.Format("GetActiveEditorNeedsKey"));
            if (e.TemplateChild.GetType() == typeof(DevExpress.Xpf.Editors.CheckEdit))
            {
                if (e.Key == Key.Left || e.Key == Key.Up || e.Key == Key.Right || e.Key == Key.Down)
                {
                    e.NeedsKey = false;
                    e.Handled = true;
                }
            }
        }

        #endregion

        #region EventTree events
        private void vtEvents_CurrentItemChanged(object sender, CurrentItemChangedEventArgs e)
        {
            object newVal = e.NewItem;
        }

        #endregion

        #region Select and Unselect ALL Nodes in a TreeListView's Checkbox (on people list)
        /// <summary>
        /// Checks every node in the people tree at once.
        /// </summary>
        private void selectAll_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            PersonTreeList.CheckAllNodes();
        }

        /// <summary>
        /// Unchecks every node in the people tree at once.
        /// </summary>
        private void unselectAll_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            PersonTreeList.UncheckAllNodes();
        }
        #endregion

        #region Select and Unselect ALL Nodes in a TreeListView's Checkbox (on event list)
        /// <summary>
        /// Checks every node in the events tree at once.
        /// </summary>
        private void selectAllEvt_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            EventsTreeList.CheckAllNodes();
        }

        /// <summary>
        /// Unchecks every node in the events tree at once.
        /// </summary>
        private void unselectAllEvt_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            EventsTreeList.UncheckAllNodes();
        }
        #endregion

        #region Custom Menu items in events list based on row focused line type (must pick just one line)

        /// <summary>
        /// Set on right mouse button down and read when the context menu opens. If a click hits
        /// nothing, the values from an earlier click stay.
        /// </summary>
        TreeListNode _lastRightClickedNode;
        GridColumn _lastRightClickedColumn;

        private void EventsTreeList_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            var view = (TreeListView)sender;
            Point pt = e.GetPosition(view);
            TreeListViewHitInfo hit = view.CalcHitInfo(pt);
            // Returning here leaves the previously stored node and column in place.
            if (hit == null) return;

            int rh = hit.RowHandle;
            _lastRightClickedNode = view.GetNodeByRowHandle(rh);
            _lastRightClickedColumn = (GridColumn)hit.Column;
        }

        /// <summary>
        /// Fills the view model's selected line type and text from the right-clicked record. The
        /// separator and the ApplyValue item are shown only for the three event line types, and
        /// only when one row or none is selected.
        /// </summary>
        private void EventsTreeList_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            var view = (TreeListView)sender;
            var collection = view.RowCellMenuCustomizations; 
            if (e.MenuType != GridMenuType.RowCell) return;

            var node = _lastRightClickedNode;
            var column = _lastRightClickedColumn;
            if (node == null) return;

            var obj = (TreeGridRecordVM)node.Content;

            //Get all selected Rows so we only process one
            var selectedNodes = view.GetSelectedRowHandles()
                                    .Select(h => view.GetNodeByRowHandle(h))
                                    .Where(n => n != null)
                                    .ToList();

            bool isOn = false;
            // Each matched event type copies its EWhere code and Column2Text into the view model.
            // Any other type resets them to 0 and an empty string.
            if (obj.ExportTypeCode == (long)EWhere.eIndividualEvent)
            {
                ((ExtTransferViewModel)this.DataContext).SelectedLineType = (long)EWhere.eIndividualEvent;
                ((ExtTransferViewModel)this.DataContext).SelectedLineText = obj.Column2Text;
                isOn = true;
            }
            else if (obj.ExportTypeCode == (long)EWhere.eAssignmentEvent)
            {
                ((ExtTransferViewModel)this.DataContext).SelectedLineType = (long)EWhere.eAssignmentEvent;
                ((ExtTransferViewModel)this.DataContext).SelectedLineText = obj.Column2Text;
                isOn = true;
            }
            else if (obj.ExportTypeCode == (long)EWhere.eFamilyEvent)
            {
                ((ExtTransferViewModel)this.DataContext).SelectedLineType = (long)EWhere.eFamilyEvent;
                ((ExtTransferViewModel)this.DataContext).SelectedLineText = obj.Column2Text;
                isOn = true;
            }
            else
            {
                ((ExtTransferViewModel)this.DataContext).SelectedLineType = 0; ((ExtTransferViewModel)this.DataContext).SelectedLineText = string.Empty;
            }

            //multi-Row is active, disable change
            if (selectedNodes.Count > 1) isOn = false;

            // Menu items are found by name. A missing item is skipped, and visibility is set only
            // on the items that exist.
            var separ = collection.OfType<DevExpress.Xpf.Bars.BarItemSeparator>()
                      .FirstOrDefault(btn => btn.Name == "separ1");
            if (separ != null)
            {
                separ.IsVisible = isOn;
            }

            var menu = collection.OfType<DevExpress.Xpf.Bars.BarButtonItem>()
                      .FirstOrDefault(btn => btn.Name == "ApplyValue");
            if (menu != null)
            {
                menu.IsVisible = isOn;
            }
        }
        #endregion

    }
}
