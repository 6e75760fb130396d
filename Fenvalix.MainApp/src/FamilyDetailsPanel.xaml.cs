/*
 * Drives the families tree grid of a details panel in the same way as the events panel:
 * first-column double-clicks toggle rows, expanding a root expands its children, and a Loaded
 * event or a Home families refresh message expands the root. Editing is filtered in two handlers,
 * and the context menu swaps item sets by the selected family's level. Subscriptions made in the
 * constructor are removed in Cleanup before the grid reference is dropped.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;
using System.ComponentModel.Composition;
using System.IO.Pipes;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Xpf.Bars;

namespace Fenvalix.MainApp
{
    public partial class FamilyDetailsPanel : UserControl, IDetailsPanel
    {
        public FamilyDetailsPanel()
        {
            InitializeComponent();
            Messenger.Default.Register<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            // Memo-edit requests open the memo editor over this panel and FamilyTreeList; Cleanup
            // removes this lambda by message type.
            Messenger.Default.Register<EditMemoActionMessage>(this, msg => MemoEditorView.OpenOver(this, FamilyTreeList, msg));
        }

        /// <summary>
        /// Toggles a row when a double-click hits a cell of the first visible column: expanded rows
        /// collapse, collapsed rows with children expand, and leaf rows stay as they are.
        /// </summary>
        private void FamilyDGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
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

            // Hit info is taken from the element actually clicked, so clicks outside a row or
            // outside a first-column cell do nothing.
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
        /// Acts only on messages targeting Families on the Home screen; the null checks cover a
        /// missing view and a grid cleared by Cleanup. Among the root nodes it keeps the last one
        /// with Level 0 and expands it.
        /// </summary>
        private void RefreshNodeAction(RefreshAssertedTreesMessage obj)
        {
            if (obj.TargetClass == EAssertedTargetClass.Families &&  obj.ScreenTypes == EClzScreenTypes.Home)
            {
                TreeListNode parentnode = null;
                if (FamilyDGrid != null && FamilyDGrid.View != null)
                { 
                    foreach (TreeListNode n in ((TreeListView)FamilyDGrid.View).Nodes)
                {
                    if (n.Level == 0)
                    {
                        parentnode = n;
                    }
                }
                if (parentnode != null)
                {
                    ((TreeListView)FamilyDGrid.View).ExpandNode(parentnode.RowHandle);
                }
                }
            }
        }

        private void FamilyGrid_Loaded(object sender, RoutedEventArgs e)
        {
            // Just making sure the outliner node in the grid is expanded => so first action after Window loaded...
            RefreshNodeAction(new RefreshAssertedTreesMessage() { TargetClass = EAssertedTargetClass.Families, ScreenTypes = EClzScreenTypes.Home});
        }
        /// <summary>
        /// Clears keyboard focus as well as mouse capture, so no element keeps keyboard focus after
        /// release.
        /// </summary>
        public void ReleaseSelections()
        {
            Keyboard.ClearFocus();
            FamilyDGrid.ReleaseMouseCapture();
        }

        public void  Cleanup()
        {
            Messenger.Default.Unregister<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            Messenger.Default.Unregister<EditMemoActionMessage>(this);
            FamilyDGrid = null;
        }

        /// <summary>
        /// Vetoes in-place editing of visible columns 0 and 1 when the focused row is a
        /// TreeGridRecordVM. The flag is only written back when false, so an accepted activation
        /// can become rejected but never the reverse; column 2 with IsActivationAction true leaves
        /// the argument untouched.
        /// </summary>
        private void TreeList_GetIsEditorActivationAction(object sender, GetIsEditorActivationActionEventArgs e)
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

        /// <summary>
        /// Asks the grid to raise the activation event again for actions with underlying values 0,
        /// 1, 3 and 4; any other value returns without changes.
        /// </summary>
        private void TreeList_ProcessEditorActivationAction(object sender, ProcessEditorActivationActionEventArgs e)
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
        /// When a root node (Level 0) with children expands, each direct child is expanded too; the
        /// children are level 1, so the cascade stops there.
        /// </summary>
        private void FamilyTreeList_NodeExpanded(object sender, TreeListNodeEventArgs e) // When parent is expanded so that children show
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
        /// Levels below 3 show the Up and Down items and hide the Per variants; a deeper selection,
        /// no selection, or a DataContext that is not exactly SidePanelViewModel shows the Per
        /// items instead.
        /// </summary>
        private void FamilyTreeList_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            if (this.DataContext.GetType() == typeof(SidePanelViewModel) && ((SidePanelViewModel)this.DataContext).SelectedFamily != null && ((SidePanelViewModel)this.DataContext).SelectedFamily.Level < 3)
            {
                FamUpMenuItem.IsVisible = true;
                FamDownMenuItem.IsVisible = true;
                FamPerUpMenuItem.IsVisible = false;
                FamPerDownMenuItem.IsVisible = false;
            }
            else
            {
                FamUpMenuItem.IsVisible = false;
                FamDownMenuItem.IsVisible = false;
                FamPerUpMenuItem.IsVisible = true;
                FamPerDownMenuItem.IsVisible = true;
            }
            // Handling a column-header menu keeps it from showing; row menus still appear.
            if (e.MenuType == GridMenuType.Column)
            {
                e.Handled = true;
            }
        }
    }
}
