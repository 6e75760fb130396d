/*
 * Code-behind for the template editor: it shows views sent by navigation messages in the edit
 * frame, and it runs drag-and-drop moves in the navigation tree. The constructor subscribes to two
 * messenger messages, and Cleanup removes them. A drag passes through four handlers in order.
 * StartRecordDrag checks the selection and resets the shared state. DragRecordOver chooses the
 * allowed effect using DragItem. DropRecord reparents the records and notes each parent they left
 * and joined. CompleteRecordDragDrop queues DelayedInfoTableUpdate, which rebuilds the sort order
 * of every noted parent through the view model.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for TemplateView.xaml
    /// </summary>
    public partial class TemplateView : UserControl
    {
        /// <summary>
        /// Parents that dragged records were moved out of. DropRecord fills it without duplicates,
        /// and StartRecordDrag recreates it for every new drag.
        /// </summary>
        List<NavTreeViewModel> OldParentGroups;
        /// <summary>
        /// Parents that dragged records were moved into, filled and reset the same way as
        /// OldParentGroups.
        /// </summary>
        List<NavTreeViewModel> NewParentGroups;
        /// <summary>
        /// First record of the current drag. StartRecordDrag refuses selections that mix groups and
        /// items, so its IsGroupItem holds for every dragged record.
        /// </summary>
        NavTreeViewModel DragItem;
        int LastDropIndex = -1;
        public TemplateView()
        {
            this.InitializeComponent();

            // Navigation messages are routed to ShowUserControl, which decides whether the view
            // belongs in this editor.
            Messenger.Default.Register<NavigateMessage>(this, action => ShowUserControl(action));
            Messenger.Default.Register<TemplateNavLoadedMessage>(this, OnNavLoaded);
        }

        private void OnNavLoaded(TemplateNavLoadedMessage message)
        {
        }

        /// <summary>
        /// Puts nm.View into EditFrame only when its ViewType matches one of the view model's
        /// TemplateViews, and stops at the first match. An unknown type, or a null DataContext
        /// after Cleanup, leaves the frame unchanged.
        /// </summary>
        private void ShowUserControl(NavigateMessage nm)
        {
            if (this.DataContext != null)
            {
                for (int i = 0; i < ((TemplateViewModel)this.DataContext).TemplateViews.Count; i++)
                {
                    if(nm.ViewType == ((TemplateViewModel)this.DataContext).TemplateViews[i].ViewType)
                    {
                        nm.View.InvalidateVisual();
                            EditFrame.Content = nm.View;
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Decides whether a drag may start, records DragItem and allows only a move.
        /// </summary>
        private void navTreeView_StartRecordDrag(object sender, StartRecordDragEventArgs e)
        {


            // Fresh lists for each drag, so parents from an earlier drop are not re-sorted again.
            OldParentGroups = new List<NavTreeViewModel>();
            NewParentGroups = new List<NavTreeViewModel>();
            // An empty selection gives no drag.
            if (e.Records.Count() == 0)
            {
                e.AllowDrag = false;
                e.Handled = true;
                return;
            }

            // A selection of several records is refused if it mixes groups with items or holds any
            // Level 1 record. Two level 3 items pass, and so do two level 2 groups, but a group
            // plus an item does not. A single record skips this check, and DragRecordOver limits
            // it later.
            if (e.Records.Count() > 1)
            {
                bool Group = false;
                bool Item = false;
                bool Group2 = false;
                foreach (NavTreeViewModel ntvmobj in e.Records)
                {
                    if (ntvmobj.IsGroupItem)
                    {
                        Group = true;
                    }
                    else
                    {
                        Item = true;
                    }
                    if (ntvmobj.Level == 1)
                    {
                        Group2 = true;
                    }
                }

                // The operands are plain bools, so & and | give the same result as && and ||.
                if ((Item & Group) | Group2)
                {
                    e.AllowDrag = false;
                    e.Handled = true;
                    return;
                }

            }

            DragItem = (NavTreeViewModel)e.Records[0];
            e.AllowedEffects = DragDropEffects.Move;
        }

        /// <summary>
        /// Reparents each dragged record relative to the target, sets IsChanged and notes the old
        /// and new parents. The rules depend on whether the target is a group and on the drop
        /// position.
        /// </summary>
        private void navTreeView_DropRecord(object sender, DropRecordEventArgs e)
        {

            // Only record drag data from the grid is handled; any other drop falls through
            // untouched.
            if (e.Data.GetDataPresent(typeof(RecordDragDropData)))
            {
                //  Get the target record.
                NavTreeViewModel tmvm = e.TargetRecord as NavTreeViewModel;

                RecordDragDropData data = (RecordDragDropData)e.Data.GetData(typeof(RecordDragDropData));
                if (tmvm.IsGroupItem)
                {
                    switch (e.DropPosition)
                    {
                        // A drop beside a group makes dragged groups its siblings, with the same
                        // parent, ParentItemID and Level. Items only move here when the target
                        // group is deeper than Level 2.
                        case DropPosition.After:
                        case DropPosition.Before:
                        case DropPosition.Append:
                            foreach (NavTreeViewModel ntvmobj in data.Records.Cast<NavTreeViewModel>())
                            {
                                ntvmobj.IsChanged = true;

                                if (ntvmobj.IsGroupItem)
                                {
                                    if (!OldParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        OldParentGroups.Add(ntvmobj.Parent);
                                    }
                                    ntvmobj.Parent = tmvm.Parent;
                                    ntvmobj.NavTreeItem.ParentItemID = tmvm.NavTreeItem.ParentItemID;
                                    ntvmobj.Level = tmvm.Level;
                                    // Set to -1 before DelayedInfoTableUpdate rebuilds the order
                                    // of the new parent.
                                    ntvmobj.SortOrder = -1;
                                    if (!NewParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        NewParentGroups.Add(ntvmobj.Parent);
                                    }
                                }
                                else
                                {
                                    // For example, an item dropped after a Level 3 group joins
                                    // that group's parent; beside a Level 2 group it stays where
                                    // it was.
                                    if (tmvm.Level > 2)
                                    {
                                        if (!OldParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            OldParentGroups.Add(ntvmobj.Parent);
                                        }
                                        ntvmobj.Parent = tmvm.Parent;
                                        ntvmobj.NavTreeItem.ParentItemID = tmvm.NavTreeItem.ParentItemID;
                                        if (!NewParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            NewParentGroups.Add(ntvmobj.Parent);
                                        }
                                    }
                                    else
                                    { // dropping an item on a top level group
                                        e.Handled = true;
                                    }
                                }
                            }
                            break;

                        // Inside a group, dragged groups go one level deeper, so a Level 2 target
                        // gives Level 3, and their ParentItemID becomes the target's ItemID.
                        case DropPosition.Inside:
                            foreach (NavTreeViewModel ntvmobj in data.Records.Cast<NavTreeViewModel>())
                            {
                                ntvmobj.IsChanged = true;

                                if (ntvmobj.IsGroupItem)
                                {
                                    if (!OldParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        OldParentGroups.Add(ntvmobj.Parent);
                                    }
                                    ntvmobj.Parent = tmvm.Parent;
                                    ntvmobj.Level = tmvm.Level + 1;
                                    ntvmobj.NavTreeItem.ParentItemID = tmvm.NavTreeItem.ItemID;
                                    if (!NewParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        NewParentGroups.Add(ntvmobj.Parent);
                                    }
                                }
                                else
                                {
                                    // An item goes inside any group above Level 1, and the target
                                    // itself becomes its parent, so the target is re-sorted
                                    // afterwards.
                                    if (tmvm.Level > 1)
                                    {
                                        if (!OldParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            OldParentGroups.Add(ntvmobj.Parent);
                                        }
                                        ntvmobj.Parent = tmvm;
                                        ntvmobj.NavTreeItem.ParentItemID = tmvm.NavTreeItem.ItemID;
                                        if (!NewParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            NewParentGroups.Add(ntvmobj.Parent);
                                        }
                                    }
                                    else
                                    { // dropping an item on a top level group
                                        e.Handled = true;
                                    }
                                }
                            }
                            break;

                        default:
                            break;
                    }
                }
                else
                {
                    // The target is an item.
                    switch (e.DropPosition)
                    {
                        case DropPosition.After:
                        case DropPosition.Before:
                        case DropPosition.Append:
                            // Items dropped beside an item take its parent and ParentItemID; their
                            // Level is not changed.
                            foreach (NavTreeViewModel ntvmobj in data.Records.Cast<NavTreeViewModel>())
                            {
                                ntvmobj.IsChanged = true;
                                if (!ntvmobj.IsGroupItem)
                                {
                                    if (!OldParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        OldParentGroups.Add(ntvmobj.Parent);
                                    }
                                    ntvmobj.Parent = tmvm.Parent;
                                    ntvmobj.NavTreeItem.ParentItemID = tmvm.NavTreeItem.ParentItemID;
                                    if (!NewParentGroups.Contains(ntvmobj.Parent))
                                    {
                                        NewParentGroups.Add(ntvmobj.Parent);
                                    }
                                }
                                else
                                {
                                    // A group dropped beside an item moves only when the item's
                                    // parent is deeper than Level 1. It then takes that parent's
                                    // ItemID and the item's Level. This relies on the target item
                                    // having a non-null Parent.
                                    if (tmvm.Parent.Level > 1)
                                    {
                                        if (!OldParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            OldParentGroups.Add(ntvmobj.Parent);
                                        }
                                        ntvmobj.Parent = tmvm.Parent;
                                        ntvmobj.NavTreeItem.ParentItemID = tmvm.Parent.NavTreeItem.ItemID;
                                        ntvmobj.Level = tmvm.Level;
                                        if (!NewParentGroups.Contains(ntvmobj.Parent))
                                        {
                                            NewParentGroups.Add(ntvmobj.Parent);
                                        }
                                    }
                                    else
                                    { // dropping an item on a top level group
                                        e.Handled = true;
                                    }
                                }
                            }
                            break;

                        // Nothing can be dropped inside an item, so no record is changed.
                        case DropPosition.Inside:
                            e.Handled = true;
                            break;

                        default:
                            break;
                    }
                }
            }

        }
        /// <summary>
        /// Runs the re-sort later through the dispatcher at Input priority, after this handler has
        /// returned. The sender is taken to be a TreeListView.
        /// </summary>
        private void navTreeView_CompleteRecordDragDrop(object sender, CompleteRecordDragDropEventArgs e)
        {
            TreeListView tlv = sender as TreeListView;
               tlv.Dispatcher.BeginInvoke(
                              new Action(() => this.DelayedInfoTableUpdate()),
                              System.Windows.Threading.DispatcherPriority.Input);

        }

        /// <summary>
        /// Sets the effect for drags from inside this tree whose records are NavTreeViewModel;
        /// drags from outside are left alone. Three cases allow Move. An item can go inside a group
        /// above Level 1. An item can go beside an item. A group can go beside a group. For
        /// example, an item inside a Level 1 group, or a group dropped on an item, gets None.
        /// </summary>
        private void navTreeView_DragRecordOver(object sender, DragRecordOverEventArgs e)
        {

            if (!e.IsFromOutside)
            {
                Type type = e.GetRecordType();

                if (typeof(NavTreeViewModel).IsAssignableFrom(type))
                {

                    if (e.DropPosition == DropPosition.Inside && ((NavTreeViewModel)e.TargetRecord).IsGroupItem && ((NavTreeViewModel)e.TargetRecord).Level > 1 && !DragItem.IsGroupItem)
                    {
                        e.Effects = DragDropEffects.Move;
                        e.Handled = true;
                    }
                    else if(e.DropPosition != DropPosition.Inside && !DragItem.IsGroupItem && !((NavTreeViewModel)e.TargetRecord).IsGroupItem)
                    {
                        e.Effects = DragDropEffects.Move;
                        e.Handled = true;
                    }
                    else if (e.DropPosition != DropPosition.Inside && DragItem.IsGroupItem && ((NavTreeViewModel)e.TargetRecord).IsGroupItem)
                    {
                        e.Effects = DragDropEffects.Move;
                        e.Handled = true;
                    }
                    else
                    {
                        e.Effects = DragDropEffects.None;
                        e.Handled = true;
                    }

                }
            }
        }
        /// <summary>
        /// Calls RedoSortOrder on every new parent first, then on every old one. A parent found in
        /// both lists, as in a reorder within one group, is re-sorted twice.
        /// </summary>
        public void DelayedInfoTableUpdate()
        {
            foreach ( NavTreeViewModel ntvm in NewParentGroups)
            {
                ((TemplateViewModel)this.DataContext).RedoSortOrder(ntvm);
            }
            foreach (NavTreeViewModel ntvm in OldParentGroups)
            {
                ((TemplateViewModel)this.DataContext).RedoSortOrder(ntvm);
            }
        }
        /// <summary>
        /// Hands the view model its own Cleanup and detaches it, so repeated calls skip that step.
        /// It then drops both messenger subscriptions.
        /// </summary>
        public void Cleanup()
        {
            if (this.DataContext != null)
            {
                ((TemplateViewModel)this.DataContext).Cleanup();
                this.DataContext = null;
            }
            // Removes every NavigateMessage handler registered for this view; the next line
            // removes only OnNavLoaded.
            Messenger.Default.Unregister<NavigateMessage>(this);
            Messenger.Default.Unregister<TemplateNavLoadedMessage>(this, OnNavLoaded);
        }
    }
}
