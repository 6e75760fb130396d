/*
 * Code-behind for a panel that shows families in a DevExpress tree grid and links it to the
 * side-panel view model through the default Messenger. The constructor subscribes to refresh and
 * memo messages, and it reports the panel as not editable until the tree gets keyboard focus.
 * Refresh messages reload the tree through the view model and then expand one root node. Expanding
 * a root node also expands its children. Editor activation in the first two visible columns
 * follows each row's Editable1 and Editable2 flags. The context menu shows one of two item sets,
 * depending on the selected family's Level.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.TreeList;

namespace Fenvalix.MainApp
{
    public partial class FamilyPanel
    {
        #region Constructors

        public FamilyPanel()
        {
            InitializeComponent();

            // Handlers are registered before the status message is sent, so the panel is already
            // subscribed when other listeners react to that status.
            Messenger.Default.Register<RefreshAssertedTreesMessage>(this, RefreshNodeAction);
            Messenger.Default.Register<EditMemoActionMessage>(this, msg => MemoEditorView.OpenOver(this, FamilyTreeList, msg));
            // Starts in a non-editable state. Only PreviewGotKeyboardFocus below switches the
            // status to editable.
            Messenger.Default.Send<SidePanelEditStatusMessage>(new SidePanelEditStatusMessage()
            { AssertedTargetClass=EAssertedTargetClass.Families, ScreenType=EClzScreenTypes.Information_Records, InEditableState=false });

        }
        #endregion Constructors

        #region Methods
        private void FamilyGrid_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            TreeListView treeList;
            GridControl treeGridControl;
            // The exact type is compared, so a subclass of GridControl as sender is ignored.
            if (sender.GetType() == typeof(GridControl))
            {
                treeGridControl = sender as GridControl;
                treeList = treeGridControl.View as TreeListView;
            }
            else return;

            if (treeGridControl.SelectedItem == null) return;

            var hitInfo = treeList.CalcHitInfo(e.OriginalSource as System.Windows.DependencyObject);

            // Only a double click on a row cell in the first visible column toggles the node.
            // Double clicks in other columns are left for editing.
            if (hitInfo != null && hitInfo.InRow &&
                hitInfo.Column != null && hitInfo.Column.ActualVisibleIndex == 0)
            {
                var node = treeList.GetNodeByRowHandle(hitInfo.RowHandle);

                if (node != null && node.Content != null)
                {
                    // Toggle rule: an expanded node collapses, and a collapsed node expands only
                    // if it has children. A collapsed leaf stays as it is.
                    if (node.IsExpanded)
                    {
                        treeList.CollapseNode(hitInfo.RowHandle);
                    }
                    else if (node.HasChildren)
                    {
                        treeList.ExpandNode(hitInfo.RowHandle);
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the family tree of the edit screen and expands its top-level family node.
        /// </summary>
        private void RefreshNodeAction(RefreshAssertedTreesMessage obj)
        {
            // Only refresh messages for families on the information-records screen are handled.
            // Messages for other tree classes or screens are ignored.
            if (obj.TargetClass == EAssertedTargetClass.Families && obj.ScreenTypes == EClzScreenTypes.Information_Records)
            {
                ((SidePanelViewModel)DataContext).RefreshAssertedItemsTree(obj.TargetClass);

                TreeListNode familyNode = null;
                if (FamilyGrid != null && FamilyGrid.View != null)
                {
                    // The loop does not stop at the first match. familyNode ends up as the last
                    // root-level node in Nodes, and only that one is expanded.
                    foreach (var node in ((TreeListView)FamilyGrid.View).Nodes)
                    {
                        if (node.Level == 0) familyNode = node;
                    }
                    if (familyNode != null) ((TreeListView)FamilyGrid.View).ExpandNode(familyNode.RowHandle);
                }
            }
        }

        private void FamilyTreeList_NodeExpanded(object sender, TreeListNodeEventArgs e)
        {
            TreeListNode node = e.Node;
            TreeListView treeList;

            if (sender.GetType() == typeof(TreeListView)) treeList = sender as TreeListView;
            else return;

            // Only root nodes cascade. When a root is expanded, its children are expanded too, and
            // each child raises this event again at Level 1, so the cascade stops there.
            if (node.Level == 0)
            {
                if (node.HasChildren)
                {
                    foreach (TreeListNode childNode in node.Nodes)
                        treeList.ExpandNode(childNode.RowHandle);
                }
            }
        }

        private void TreeList_GetIsEditorActivationAction(object sender, GetIsEditorActivationActionEventArgs e)
        {
            ActivationAction action = e.ActivationAction;

            switch (action)
            {
                case ActivationAction.SingleClick:
                case ActivationAction.ShowEditor:
                case ActivationAction.DoubleClick:
                case ActivationAction.FocusTabbing:
                case ActivationAction.TabbingWithoutFocus:

                    var data = ((TreeListView)e.Source).FocusedRowData.Row as TreeGridRecordVM;
                    var visibleIndex = ((BaseColumn)e.Column).VisibleIndex;
                    // Starts from the grid's own decision. The row flags below can only turn
                    // activation off. Columns whose visible index is not 0 or 1 keep the default.
                    bool isEditable = e.IsActivationAction;

                    if (data != null)
                    {
                        switch (visibleIndex)
                        {
                            case 0:
                                isEditable = data.Editable1;
                                break;
                            case 1:
                                isEditable = data.Editable2;
                                break;
                        }
                    }
                    // Example: a row with Editable1 false, clicked in the first visible column,
                    // sets IsActivationAction to false and no editor opens. If the row is not a
                    // TreeGridRecordVM, nothing changes.
                    if (!isEditable) e.IsActivationAction = isEditable;
                    break;
            }
        }
        private void TreeList_ProcessEditorActivationAction(object sender, ProcessEditorActivationActionEventArgs e)
        {
            var action = e.ActivationAction;

            switch (action)
            {
                // Click and tabbing actions set RaiseEventAgain so the event is raised again. Any
                // other action, including ShowEditor, falls to default and is left unchanged.
                case ActivationAction.SingleClick:
                case ActivationAction.DoubleClick:
                    e.RaiseEventAgain = true;
                    break;
                case ActivationAction.FocusTabbing:
                case ActivationAction.TabbingWithoutFocus:
                    e.RaiseEventAgain = true;
                    break;
                default:
                    return;
            }
        }
        private void FamilyTreeList_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            // Column-header menus are always suppressed, and so are all menus when no family is
            // selected.
            if (e.MenuType == GridMenuType.Column || ((SidePanelViewModel)DataContext).SelectedFamily == null)
            {
                e.Handled = true;
                return;
            }

            // The menu items depend on Level. At Level 2, FamUp and FamDown show and the three
            // other items hide. At Level 3 or above, FamPerUp, FamPerDown and RemovePer show and
            // the first two hide.
            if (((SidePanelViewModel)DataContext).SelectedFamily.Level < 3)
            {
                FamUpMenuItem.IsVisible = true;
                FamDownMenuItem.IsVisible = true;
                FamPerUpMenuItem.IsVisible = false;
                FamPerDownMenuItem.IsVisible = false;
                RemovePerMenuItem.IsVisible = false;
            }
            else
            {
                FamUpMenuItem.IsVisible = false;
                FamDownMenuItem.IsVisible = false;
                FamPerUpMenuItem.IsVisible = true;
                FamPerDownMenuItem.IsVisible = true;
                RemovePerMenuItem.IsVisible = true;
            }
        }
        #endregion Methods

        private void FamilyTreeList_PreviewGotKeyboardFocus(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            // Focus entering the tree switches the families screen to editable. This is the
            // counterpart of the non-editable status sent by the constructor.
            Messenger.Default.Send<SidePanelEditStatusMessage>(new SidePanelEditStatusMessage()
            { AssertedTargetClass = EAssertedTargetClass.Families, ScreenType = EClzScreenTypes.Information_Records, InEditableState = true });
        }
    }
}
