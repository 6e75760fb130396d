/*
 * Drives the events tree grid of a details panel: double-clicks on the first column toggle rows,
 * expanding a root also expands its children, and a Loaded event or a Home events refresh message
 * expands the root. Two handlers filter in-place editing, and the context menu swaps item sets by
 * the selected event's level. The constructor subscribes to messages that Cleanup later
 * unsubscribes before dropping the grid reference.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System.ComponentModel.Composition;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Docking;

namespace Fenvalix.MainApp
{
    public partial class EventDetailsPanel : UserControl, IDetailsPanel
    {
        public EventDetailsPanel()
        {
            InitializeComponent();
            Messenger.Default.Register<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            // Memo-edit requests open the memo editor over this panel and the EventsTreeList
            // control.
            Messenger.Default.Register<EditMemoActionMessage>(this, msg => MemoEditorView.OpenOver(this, EventsTreeList, msg));
        }

        /// <summary>
        /// Implemented explicitly, so it can only be called through an IDetailsPanel reference.
        /// </summary>
        void IDetailsPanel.ReleaseSelections()
        {
            vtEvents.ReleaseMouseCapture();
        }

        public void Cleanup()
        {
            Messenger.Default.Unregister<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            // The memo lambda has no stored reference to match, so it is removed by message type
            // for this recipient.
            Messenger.Default.Unregister<EditMemoActionMessage>(this);
            vtEvents = null;
        }

        /// <summary>
        /// Toggles a row when a double-click hits a cell of the first visible column: expanded rows
        /// collapse, collapsed rows with children expand, and leaf rows stay as they are.
        /// </summary>
        private void vtEvents_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TreeListView tv;
            GridControl gc;

            if (sender.GetType() == typeof(GridControl))
            {
                gc = sender as GridControl;
                tv = gc.View as TreeListView;
            }
            else return;

            if (gc.SelectedItem == null) return;

            TreeListViewHitInfo hi = tv.CalcHitInfo(e.OriginalSource as DependencyObject);
            if (hi != null && hi.InRow && hi.Column != null && hi.Column.ActualVisibleIndex == 0)
            {
                TreeListNode node = tv.GetNodeByRowHandle(hi.RowHandle);
                if (node != null && node.Content != null)
                {
                    if (node.IsExpanded)
                    {
                        tv.CollapseNode(hi.RowHandle);
                    }
                    else if (node.HasChildren)
                    {
                        tv.ExpandNode(hi.RowHandle);
                    }
                    else
                    {
                        return;
                    }
                }
            }
        }
        /// <summary>
        /// When a root node (Level 0) with children expands, each direct child is expanded too; the
        /// children are level 1, so the cascade stops there.
        /// </summary>
        private void NodeExpanded(object sender, TreeListNodeEventArgs e) // When parent is expanded so that children show
        {
            TreeListNode node = e.Node;
            TreeListView parent;

            if (sender.GetType() == typeof(TreeListView))
            {
                parent = sender as TreeListView;
            }
            else return;
            if (node.Level == 0 && node.HasChildren)
            {
                foreach (TreeListNode n in node.Nodes)
                {
                    parent.ExpandNode(n.RowHandle);
                }
            }
        }

        /// <summary>
        /// Vetoes in-place editing of visible columns 0 and 1 when the focused row is a
        /// TreeGridRecordVM. The flag is only written back when false, so an accepted activation
        /// can become rejected but never the reverse; column 2 with IsActivationAction true leaves
        /// the argument untouched.
        /// </summary>
        private void EventsTreeList_GetIsEditorActivationAction(object sender, GetIsEditorActivationActionEventArgs e)
        {

            if ((uint)e.ActivationAction <= 4u)
            {
                var fo = ((TreeListView)e.EditorEventArgsBase.Source).FocusedRowData.Row as TreeGridRecordVM;
                int column = e.Column.VisibleIndex;
                bool flag = e.IsActivationAction;
                if (fo != null)
                {
                    switch (column)
                    {
                        case 0:
                            flag = false;
                            break;
                        case 1:
                            flag = false;
                            break;

                    }
                }
                if (!flag)
                {
                    e.IsActivationAction = flag;
                }
            }
                        



        }

        private void EventsTreeList_HiddenEditor(object sender, TreeListEditorEventArgs e)
        {

        }

        /// <summary>
        /// Asks the grid to raise the activation event again for actions with underlying values 0,
        /// 1, 3 and 4; any other value returns without changes.
        /// </summary>
        private void EventsTreeList_ProcessEditorActivationAction(object sender, ProcessEditorActivationActionEventArgs e)
        {
            switch ((int)e.ActivationAction)
            {
                case 0:
                case 1:
                    e.RaiseEventAgain = true;
                    return;
                case 3:
                case 4:
                    e.RaiseEventAgain = true;
                    return;
                default:
                    return;
            }
        }
        /// <summary>
        /// Acts only on messages targeting Events on the Home screen; the null checks let it run
        /// before the view exists or after Cleanup has cleared vtEvents.
        /// </summary>
        private void RefreshNodeAction(RefreshAssertedTreesMessage obj)
        {
            if (obj.TargetClass == EAssertedTargetClass.Events && obj.ScreenTypes == EClzScreenTypes.Home)
            {
                TreeListNode parentnode = null;
                if (vtEvents != null && vtEvents.View != null)
                {
                    // Keeps the last root node whose Level is 0, so with several roots only the
                    // final one is expanded.
                    foreach (TreeListNode n in ((TreeListView)vtEvents.View).Nodes)
                    {
                        if (n.Level == 0)
                        {
                            parentnode = n;
                        }
                    }
                    if (parentnode != null)
                    {
                        ((TreeListView)vtEvents.View).ExpandNode(parentnode.RowHandle);
                    }
                }
            }
        }

        /// <summary>
        /// Reuses the refresh path so the first load gets the same expansion as a later refresh
        /// message.
        /// </summary>
        private void EventGrid_Loaded(object sender, RoutedEventArgs e)
        {
            // Just making sure the outliner node in the grid is expanded => so first action after Window loaded...
            RefreshNodeAction(new RefreshAssertedTreesMessage() { TargetClass = EAssertedTargetClass.Events, ScreenTypes = EClzScreenTypes.Home });
        }

        /// <summary>
        /// Levels below 3 show the Up and Down items and hide the Per variants; a deeper selection,
        /// no selection, or a DataContext that is not exactly SidePanelViewModel shows the Per
        /// items instead.
        /// </summary>
        private void EventsTreeList_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (this.DataContext.GetType() == typeof(SidePanelViewModel) && ((SidePanelViewModel)this.DataContext).SelectedEvent != null && ((SidePanelViewModel)this.DataContext).SelectedEvent.Level < 3)
            {
                EvtUpMenuItem.IsVisible = true;
                EvtDownMenuItem.IsVisible = true;
                EvtPerUpMenuItem.IsVisible = false;
                EvtPerDownMenuItem.IsVisible = false;
            }
            else
            {
                EvtUpMenuItem.IsVisible = false;
                EvtDownMenuItem.IsVisible = false;
                EvtPerUpMenuItem.IsVisible = true;
                EvtPerDownMenuItem.IsVisible = true;
            }
            // Handling a column-header menu keeps it from showing, while row menus still appear
            // with the visibility set above.
            if (e.MenuType == GridMenuType.Column)
            {
                e.Handled = true;
            }
        }
    }
}
