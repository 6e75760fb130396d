/*
 * Code-behind for a WPF panel that shows event records in a DevExpress tree list and routes user
 * actions to a shared side-panel view model. The constructor picks the view model from the IoC
 * container by screen type, subscribes to messenger messages for tree refresh, newly added events
 * and memo editing, and then announces the panel's edit status. The grid handlers toggle node
 * expansion on double-click, allow cell editing only where a record's flags permit it, and shape
 * the row context menu. That menu relies on the node and column stored by the preceding
 * right-button press. When keyboard focus enters the tree, the panel reports itself as editable.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid.TreeList;
using System;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Fenvalix.Common.Ioc;
using WindowsInput.Native;
using WindowsInput;
using System.Windows.Threading;
using Point = System.Windows.Point;

namespace Fenvalix.MainApp
    {
    /// <summary>
    /// Panel for Events
    /// </summary>
    public partial class EventsPanel : System.Windows.Controls.UserControl
        {


        /// <summary>
        /// Kept so the focus handler can send a status message with the same screen type the
        /// constructor used.
        /// </summary>
        private EClzScreenTypes _screenType;
        private bool _actionInProgress = false;
        /// <summary>
        /// Set by PreviewMouseRightButtonDown and read later by ShowGridMenu, so the context menu
        /// works on the row under the pointer, which may differ from the focused row. Both stay
        /// null until a right press has been recorded.
        /// </summary>
        private TreeListNode? _lastRightClickedNode = null;
        private GridColumn? _lastRightClickedColumn = null;

        /// <summary>
        /// Creator
        /// </summary>
        /// <param name="scrType">Screen Type</param>
        public EventsPanel(EClzScreenTypes scrType)
            {
            InitializeComponent();

            _screenType = scrType;
            // The export editor and the information record editor share the side panel's view
            // model; the subject editor uses its own. Any other screen type gets no data context.
            if (scrType == EClzScreenTypes.ExportDialog || scrType == EClzScreenTypes.Information_Records)
                DataContext = SimpleIoc.Default.GetInstance<SidePanelViewModel>();
            else 
                if (scrType == EClzScreenTypes.Subjects)
                DataContext = SimpleIoc.Default.GetInstance<SubjectEditorViewModel>();
            else 
                DataContext = null;
            // Each subscription uses this panel as the recipient, so all three handlers are tied
            // to this instance.
            Messenger.Default.Register<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            Messenger.Default.Register<NewEventAddedMessage>(this, NewEventAdded);
            Messenger.Default.Register<EditMemoActionMessage>(this, msg => MemoEditorView.OpenOver(this, EventsTreeList, msg));

            // At construction only the Subjects screen starts in an editable state; the other
            // screens become editable once the tree gets keyboard focus.
            SidePanelEditStatusMessage sidePanelStatusMessage = new()
                {
                AssertedTargetClass = EAssertedTargetClass.Events,
                ScreenType = scrType,
                InEditableState = scrType == EClzScreenTypes.Subjects
                };
            Messenger.Default.Send(sidePanelStatusMessage);
            }

        private void NewEventAdded(NewEventAddedMessage message)
            {
            // The flag is used up by one message: it is reset here, so later NewEventAdded
            // messages do nothing until the view model sets it again.
            if (!((SidePanelViewModel)DataContext).ForceFocusToEventEditor)
                return;
            ((SidePanelViewModel)DataContext).ForceFocusToEventEditor = false;


            // Queued on the dispatcher so the node search runs after the current handler returns,
            // instead of inside the message delivery.
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                TreeListNode targetNode = null;

                // The target is the last item of EventItemsSet. Each top-level subtree is searched
                // in turn, the first match ends the loop, and targetNode stays null when nothing
                // matches.
                foreach (TreeListNode testNode in EventsTreeList.Nodes)
                    {
                    targetNode = FindNode(testNode, ((SidePanelViewModel)DataContext).EventItemsSet.Last());
                    if (targetNode != null)
                        break;
                    }

                EventsTreeList.ScrollIntoView(targetNode);
                EventsTreeList.FocusedNode = targetNode;
                // Editing starts in the column at index 1. A synthesized Shift+Tab is then sent as
                // real keyboard input, so it acts on whichever element has keyboard focus when it
                // is processed.
                vtEvents.CurrentColumn = vtEvents.Columns[1];
                vtEvents.Focus();
                var inputSimulator = new InputSimulator();
                inputSimulator.Keyboard.ModifiedKeyStroke(VirtualKeyCode.SHIFT, VirtualKeyCode.TAB);

            }));
            }
        /// <summary>
        /// Depth-first search by reference equality: a node matches when its Content is the row
        /// itself or a TreeListRowData wrapping it. For example, with a root A whose child B holds
        /// the row, A fails both checks, the recursion into B returns B, and that result is passed
        /// back up. Returns null when the subtree has no match.
        /// </summary>
        private TreeListNode FindNode(TreeListNode root, object row)
            {
            // Check the node's row or content
            if (root.Content == row)
                return root;
            if (root.Content is TreeListRowData rowData && rowData.Row == row)
                return root;

            // Check children nodes
            foreach (TreeListNode child in root.Nodes)
                {
                TreeListNode result = FindNode(child, row);
                if (result != null)
                    return result;
                }

            return null;
            }
        /// <summary>
        /// Acts only when the sender's exact type is GridControl (a subclass fails the GetType
        /// test) and a row is selected. Any other double-click falls through unchanged.
        /// </summary>
        private void vtEvents_MouseDoubleClick(object sender, MouseButtonEventArgs e)
            {
            TreeListView view;
            GridControl grid;

            // Check if the event source is a GridControl and that the control is DataLoaded
            if (sender.GetType() == typeof(GridControl))
                {
                grid = sender as GridControl;

                view = grid.View as TreeListView;
                }
            else
                return;
            if (grid.SelectedItem == null)
                return;

            // Calculate the hit info for the double-clicked element
            TreeListViewHitInfo hitInfo = view.CalcHitInfo(e.OriginalSource as DependencyObject);

            // If the cell under mouse cursor is not in the first column, no custom changes should be made
            if (
               hitInfo != null &&
               hitInfo.InRow &&
               (hitInfo.Column != null) &&
               (hitInfo.Column.ActualVisibleIndex == 0))
                {
                // Toggles the node: an expanded node collapses, a collapsed node with children
                // expands, and a leaf is left alone.
                var node = view.GetNodeByRowHandle(hitInfo.RowHandle);
                if ((node != null) && (node.Content != null))
                    {
                    // Expand or collapse the node, based on its current state
                    if (node.IsExpanded) view.CollapseNode(hitInfo.RowHandle);
                    else if (node.HasChildren) view.ExpandNode(hitInfo.RowHandle);
                    }
                }
            }

        /// <summary>
        /// Reacts only to Events refreshes for the export dialog. After the view model rebuilds the
        /// tree, the loop overwrites rootNode on each level-0 node, so with several top-level nodes
        /// the last one is the one expanded.
        /// </summary>
        private void RefreshNodeAction(RefreshAssertedTreesMessage? obj)
            {
            if (obj!.TargetClass == EAssertedTargetClass.Events &&
                                 obj.ScreenTypes == EClzScreenTypes.ExportDialog)
                {
                ((SidePanelViewModel)DataContext).RefreshAssertedItemsTree(obj.TargetClass);
                TreeListNode? rootNode = null;
                if (vtEvents != null && vtEvents.View != null)
                    {
                    foreach (TreeListNode rowData in ((TreeListView)(vtEvents.View)).Nodes)
                        {
                        if (rowData.Level == 0)
                            {
                            rootNode = rowData;
                            }

                        }
                    if (rootNode != null)
                        {
                        ((TreeListView)(vtEvents.View)).ExpandNode(rootNode.RowHandle);
                        }
                    }
                }
            }
        /// <summary>
        /// Only keyboard and value-change activations are filtered; any other action returns and
        /// keeps the grid's default.
        /// </summary>
        private void EventsTreeList_GetIsEditorActivationAction(object sender, GetIsEditorActivationActionEventArgs e)
            {
            DevExpress.Xpf.Editors.ActivationAction action = e.ActivationAction;
            switch (action)
                {
                case DevExpress.Xpf.Editors.ActivationAction.KeyDown:
                case DevExpress.Xpf.Editors.ActivationAction.KeyPress:
                case DevExpress.Xpf.Editors.ActivationAction.KeyUp:
                case DevExpress.Xpf.Editors.ActivationAction.DisplayTextChanged:
                case DevExpress.Xpf.Editors.ActivationAction.EditingValueChanged:
                    break;
                default:
                    return;
                }

            TreeGridRecordVM? nodeData = 
                (((TreeListView)e.Source).FocusedRowData.Row) as TreeGridRecordVM;

            // Columns are matched by visible index, so reordering the columns changes which flag
            // applies.
            int colIndex = (e.Column as DevExpress.Xpf.Grid.GridColumn)!.VisibleIndex;
            // Visible column 0 uses Editable1 and column 1 uses Editable2; other columns, or rows
            // that are not TreeGridRecordVM, keep the incoming value. For example, Editable2 =
            // false on column 1 turns activation off.
            bool retVal = e.IsActivationAction;
            if (nodeData != null)
                {
                switch (colIndex)
                    {
                    case 0:
                        retVal = nodeData.Editable1;
                        break;
                    case 1:
                        retVal = nodeData.Editable2;
                        break;
                    default:
                        break;
                    }
                }

            // Activation can only be switched off here; a true result leaves e.IsActivationAction
            // as the grid set it.
            if (retVal != true)
                e.IsActivationAction = retVal;

            }

        private void EventsTreeList_HiddenEditor(object sender, TreeListEditorEventArgs e)
            {
            }

        /// <summary>
        /// For key presses and value changes the grid is asked to raise this event again for the
        /// same action; every other action is left alone.
        /// </summary>
        private void EventsTreeList_ProcessEditorActivationAction(object sender, ProcessEditorActivationActionEventArgs e)
            {
            DevExpress.Xpf.Editors.ActivationAction action = e.ActivationAction;
            switch (action)
                {
                case DevExpress.Xpf.Editors.ActivationAction.KeyDown:
                case DevExpress.Xpf.Editors.ActivationAction.KeyPress:
                    break;

                case DevExpress.Xpf.Editors.ActivationAction.DisplayTextChanged:
                case DevExpress.Xpf.Editors.ActivationAction.EditingValueChanged:
                    break;

                default:
                    return;
                }

            e.RaiseEventAgain = true;

            }

        /// <summary>
        /// Expanding a top-level node also expands its first child that has children of its own.
        /// Only that one child is expanded, and the handler does nothing unless the sender's exact
        /// type is TreeListView.
        /// </summary>
        private void NodeExpanded(object sender, TreeListNodeEventArgs e)
        {
            // Gets an expanded node instance
            TreeListNode n = e.Node;
            TreeListView view;

            if (sender.GetType() == typeof(TreeListView))
                view = sender as TreeListView;
            else
                return;

            // Checks the "expanded" level
            if (n.Level == 0)
            {
                // Checks whether there are child nodes

                if (n.HasChildren)
                {
                    // Expands the first found child node
                    foreach (TreeListNode child in n.Nodes)
                    {
                        if (child.HasChildren)
                        {
                            view.ExpandNode(child.RowHandle);
                            break;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Uses the pointer position, not the focused row, so the menu handler sees the row and
        /// column actually clicked.
        /// </summary>
        private void EventsTreeList_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeListView view = (TreeListView)sender;

            // Get mouse position relative to the TreeListView
            Point position = e.GetPosition(view);
            TreeListViewHitInfo hit = view.CalcHitInfo(position);

            if (hit == null) return;

            int handle = hit.RowHandle;
            _lastRightClickedNode = view.GetNodeByRowHandle(handle);
            _lastRightClickedColumn = hit.Column as GridColumn;
        }
        /// <summary>
        /// With no menu type or no selected event the menu is suppressed. Otherwise the selected
        /// event's level picks the item set: below 3 shows plain up/down, and 3 or more shows the
        /// "Per" variants plus remove.
        /// </summary>
        private void EventsTreeList_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (
                e.MenuType == GridMenuType.None ||
                ((SidePanelViewModel)DataContext).SelectedEvent == null)
            {
                e.Handled = true;
            }
            else if (((SidePanelViewModel)DataContext!).SelectedEvent!.Level < 3)
                {
                EvtUpMenuItem.IsVisible = true;
                EvtDownMenuItem.IsVisible = true;
                EvtPerUpMenuItem.IsVisible = false;
                EvtPerDownMenuItem.IsVisible = false;
                RemovePerMenuItem.IsVisible = false;
            }
            else
            {
                EvtUpMenuItem.IsVisible = false;
                EvtDownMenuItem.IsVisible = false;
                EvtPerUpMenuItem.IsVisible = true;
                EvtPerDownMenuItem.IsVisible = true;
                RemovePerMenuItem.IsVisible = true;
            }

            var view = (TreeListView)sender;
            var menuItems = view.RowCellMenuCustomizations;

            // The remaining steps apply only to row-cell menus and need a node recorded by the
            // preceding right press.
            if (e.MenuType != GridMenuType.RowCell)
                return;

            var node = _lastRightClickedNode;
            var column = _lastRightClickedColumn;

            if (node == null)
                return;

            // The recorded node's content must be a TreeGridRecordVM; its export type code decides
            // what is copied to the view model and whether splitting is offered.
            var data = (TreeGridRecordVM)node.Content;
            var selectedHandles = vtEvents.GetSelectedRowHandles();

            // Convert row handles to node objects
            var allSelectedNodes = selectedHandles
                .Select(h => view.GetNodeByRowHandle(h))
                .Where(n => n != null)
                .ToList();

            // Individual, assignment and family events copy their code and Column2Text into the
            // view model; any other type clears both to 0 and empty.
            bool canSplit = false;
            if (data.ExportTypeCode == (int)EWhere.eIndividualEvent)
            {
                ((SidePanelViewModel)DataContext).SelectedLineType = (int)EWhere.eIndividualEvent;
                ((SidePanelViewModel)DataContext).SelectedLineText = data.Column2Text;
                canSplit = true;
            }
            else if (data.ExportTypeCode == (int)EWhere.eAssignmentEvent)
            {
                ((SidePanelViewModel)DataContext).SelectedLineType = (int)EWhere.eAssignmentEvent;
                ((SidePanelViewModel)DataContext).SelectedLineText = data.Column2Text;
                canSplit = true;
            }
            else if (data.ExportTypeCode == (int)EWhere.eFamilyEvent)
            {
                ((SidePanelViewModel)DataContext).SelectedLineType = (int)EWhere.eFamilyEvent;
                ((SidePanelViewModel)DataContext).SelectedLineText = data.Column2Text;
                canSplit = true;
            }
            else
            {
                ((SidePanelViewModel)DataContext).SelectedLineType = 0;
                ((SidePanelViewModel)DataContext).SelectedLineText = string.Empty;
            }

            // Splitting is offered for one row only. For example, two selected family-event rows
            // give canSplit = false, so both split items are hidden.
            if (allSelectedNodes.Count > 1)
                canSplit = false;

            // The separator and the button are looked up by name among the row-cell menu
            // customizations; if either is missing, it is simply left unchanged.
            var SplitMenuSeparator = ((DataViewBase)view).RowCellMenuCustomizations.OfType<DevExpress.Xpf.Bars.BarItemSeparator>().
                FirstOrDefault(btn => btn.Name == "separ1");
            if (SplitMenuSeparator != null)
                SplitMenuSeparator.IsVisible = canSplit;

            var SplitMenuButton = ((DataViewBase)view).RowCellMenuCustomizations.OfType<DevExpress.Xpf.Bars.BarButtonItem>().
                FirstOrDefault(btn => btn.Name == "ApplyValue");
            if (SplitMenuButton != null)
                SplitMenuButton.IsVisible = canSplit;

            }

        /// <summary>
        /// Each time focus enters the tree, the panel reports an editable state for its screen
        /// type, whatever the constructor reported.
        /// </summary>
        private void EventsTreeList_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            SidePanelEditStatusMessage sidePanelStatusMessage = new()
                {
                AssertedTargetClass = EAssertedTargetClass.Events,
                ScreenType = _screenType,
                InEditableState = true
                };
            Messenger.Default.Send(sidePanelStatusMessage);
            }
        }
    }
