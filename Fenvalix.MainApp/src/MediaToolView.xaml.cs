/*
 * Shows media records as a tree and drives it from outlining messages sent through the default
 * messenger, expanding, collapsing or scrolling on request. Double clicks either toggle a folder
 * or run a view-model command. SetOutlining dispatches on the message's action, and ExpandRoots
 * and ExpandParents walk the tree recursively down and up. The view model in DataContext is shared
 * by all of these paths: it receives the saved top row and supplies the commands.
 */
namespace Fenvalix.MainApp
{
    using System;
    using System.Windows;
    using System.Windows.Input;
    using Fenvalix.DataService;
    using Fenvalix.Common;
    using DevExpress.Xpf.Grid;
    using DevExpress.Xpf.Grid.TreeList;
    using DevExpress.Mvvm;



    /// <summary>
    /// Interaction logic for MediaToolView.xaml
    /// </summary>
    public partial class MediaToolView
    {
        public MediaToolView()
        {
            // Named controls such as fileListView and gridControl exist only after
            // InitializeComponent, and the cast of DataContext to MediaToolViewModel below relies
            // on it being set by then.
            this.InitializeComponent();
            // The display modes in their order, so the selected position is DisplayMode.
            this.displayModeListbox.ItemsSource = Enum.GetValues(typeof(MediaToolViewModel.EDisplaySelection));

            // No token is given, so any MediaToolOutliningMessage sent through the default
            // messenger reaches SetOutlining.
            Messenger.Default.Register<MediaToolOutliningMessage>(this, SetOutlining);

            ((MediaToolViewModel)this.DataContext).BuildTree();
        }
        private void SetOutlining(MediaToolOutliningMessage obj)
        {
            // Messages that arrive before the tree view exists are ignored.
            if (this.fileListView == null) return;

            switch (obj.Action)
            {
                case EOutlineAction.Expand:
                    {
                        if (obj.RowData != null)
                        {
                            // FindRow maps the data object to the grid's row handle, which
                            // ExpandNode and CollapseNode take.
                            int rowHandle = gridControl.FindRow(obj.RowData);
                            this.fileListView.ExpandNode(rowHandle);
                        }
                        break;
                    }
                case EOutlineAction.ExpandAll:
                    {
                        this.fileListView.ExpandAllNodes();
                        break;
                    }
                case EOutlineAction.Collapse:
                    {
                        if (obj.RowData != null)
                        {
                            int rowHandle = gridControl.FindRow(obj.RowData);
                            this.fileListView.CollapseNode(rowHandle);
                        }
                        break;
                    }
                case EOutlineAction.CollapseAll:
                    {
                        this.fileListView.CollapseAllNodes();
                        break;
                    }
                case EOutlineAction.ExpandRoots:
                    {
                        foreach (TreeListNode node in this.fileListView.Nodes)
                        {
                            this.ExpandRoots(node);
                        }
                        break;
                    }
                case EOutlineAction.ExpandParents:
                    {
                        if (obj.RowData != null)
                        {
                            // The record's node is looked up by content, and each collapsed
                            // ancestor above it is opened.
                            this.ExpandParents(this.fileListView.GetNodeByContent(obj.RowData));
                        }
                        break;
                    }
                case EOutlineAction.SaveScrollLocation:
                    {
                        // TopRowIndex is a visible index, so the top node is fetched by visible
                        // index; its content, not the index, is stored so Restore can look it up
                        // by content.
                        TreeListNode topNode = this.fileListView.GetNodeByVisibleIndex(this.fileListView.TopRowIndex);
                        if (topNode != null)
                        {
                            ((MediaToolViewModel)this.DataContext).LastVisibleItem = topNode.Content;
                        }
                        break;
                    }
                case EOutlineAction.RestoreScrollLocation:
                    {
                        if (obj.RowData != null)
                        {
                            // The record's node is turned into its visible index, and the view
                            // scrolls so that row is on top.
                            this.fileListView.TopRowIndex = this.fileListView.GetNodeVisibleIndex(this.fileListView.GetNodeByContent(obj.RowData));
                        }
                        break;
                    }
            }
        }
        /// <summary>
        /// Expands node and goes deeper only while every child and grandchild has children of its
        /// own. Example: root, A, B, file; at root, A and B both have children, so it recurses into
        /// A, expands A, finds that B's child has none and stops, leaving B collapsed.
        /// </summary>
        private bool ExpandRoots(TreeListNode node)
        {
            // don't do any of this if this view isn't actually visible
            if (node == null || this.fileListView == null) return true;

            bool exp = node.Nodes.Count == 0;
            this.fileListView.ExpandNode(node.RowHandle);

            foreach (TreeListNode child in node.Nodes)
            {
                exp |= !child.HasChildren;
                foreach (TreeListNode grandChild in child.Nodes)
                {
                    exp |= !grandChild.HasChildren;
                }
            }
            // Only when no leaf was seen within two levels does the walk go one level deeper, into
            // every child.
            if (!exp)
            {
                foreach (TreeListNode child in node.Nodes)
                {
                    exp = this.ExpandRoots(child);
                }
            }
            return exp;
        }
        /// <summary>
        /// Walks from node up to the top level, expanding each collapsed parent on the way, and
        /// returns true once the top is reached.
        /// </summary>
        private bool ExpandParents(TreeListNode node)
        {
            // don't do any of this if this view isn't actually visible
            if (node == null || this.fileListView == null) return true;

            // True only for a top-level node, which has no parent and ends the recursion.
            bool exp = node.ParentNode == null;

            // Only a collapsed parent is expanded. An already open parent does not end the walk,
            // because ancestors above it may still be collapsed.
            if (node != null && node.ParentNode != null && !node.ParentNode.IsExpanded)
            {
                this.fileListView.ExpandNode(node.ParentNode.RowHandle);
            }

            if (!exp)
            {
                // The walk then moves up one level and continues.
                exp |= this.ExpandParents(node.ParentNode);
            }
            return exp;
        }

        private void expandBtn_Click(object sender, RoutedEventArgs e)
        {
            if (this.fileListView == null) return;
            this.fileListView.ExpandAllNodes();
        }

        private void collapseBtn_Click(object sender, RoutedEventArgs e)
        {
            if (this.fileListView == null) return;
            this.fileListView.CollapseAllNodes();
        }

        /// <summary>
        /// On a folder row, a double click toggles the folder. On any other row it runs
        /// MediaInfoCommand when the file exists and LocateFileCommand otherwise, each only if
        /// CanExecute allows.
        /// </summary>
        private void fileListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (this.fileListView == null || this.gridControl == null || this.gridControl.View == null) return;
            var treeGridView = (TreeListView)gridControl.View;
            // Hit testing maps the clicked element to a row; clicks that don't land in a row do
            // nothing.
            TreeListViewHitInfo hitInfo = treeGridView.CalcHitInfo(e.OriginalSource as DependencyObject);
            if (hitInfo != null)
            {
                if (hitInfo.InRow)
                {
                    TreeListNode node = this.fileListView.GetNodeByRowHandle(hitInfo.RowHandle);
                    if (node != null && node.Content != null)
                    {
                        MediaTreeRecord record = (MediaTreeRecord)node.Content;
                        if (record.LocType == EMediaTreeRecType.Folder)
                        {
                            // An expanded folder collapses, while a collapsed one expands only if
                            // it has children, so an empty folder stays as is.
                            if (node.IsExpanded)
                            {
                                this.fileListView.CollapseNode(hitInfo.RowHandle);
                            }
                            else if (node.HasChildren)
                            {
                                this.fileListView.ExpandNode(hitInfo.RowHandle);
                            }
                        }
                        else
                        {
                            if (record.Exists)
                            {
                                // No record is passed, so what the command acts on comes from the
                                // view model's own state.
                                if (((MediaToolViewModel)this.DataContext).MediaInfoCommand.CanExecute(null))
                                    ((MediaToolViewModel)this.DataContext).MediaInfoCommand.Execute(null);
                            }
                            else
                            {
                                if (((MediaToolViewModel)this.DataContext).LocateFileCommand.CanExecute(null))
                                    ((MediaToolViewModel)this.DataContext).LocateFileCommand.Execute(null);
                            }
                        }
                    }
                }
            }
        }
    }
}
