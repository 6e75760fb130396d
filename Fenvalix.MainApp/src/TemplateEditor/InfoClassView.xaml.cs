namespace Fenvalix.MainApp.TemplateEditor
{
	using Fenvalix.Common;
	using Fenvalix.Models;

	using System;
	using System.Collections.Generic;
	using System.Reflection;
	using System.Windows;
	using System.Windows.Controls;

	using DevExpress.Mvvm;
	using DevExpress.Xpf.Grid;
	using DevExpress.Xpf.Core;
	using System.Linq;

	public partial class InfoClassView : UserControl
	{
		/// <summary>
		/// Per-drag state: the parent groups a drop touched, collected so their sort orders can be
		/// rebuilt after the drop.
		/// </summary>
		private int LastDropIndex = -1;
		List<ViewVM> supportedViews;
		List<NavTreeViewModel> OldParentGroups;
		List<NavTreeViewModel> NewParentGroups;
		NavTreeViewModel DragItem;

		public InfoClassView()
		{
			this.InitializeComponent();

			// build support views
			supportedViews = new List<ViewVM>
				{
					new ViewVM {ViewDisplay = "Blank", ViewType = typeof(BlankEditView2), ViewModelType = typeof(BlankEditViewModel2)},
					new ViewVM {ViewDisplay = "InfoClassEditor", ViewType = typeof(InfoClassEditorView), ViewModelType = typeof(InfoClassViewModel)},
					new ViewVM {ViewDisplay = "InfoDescEditor", ViewType = typeof(InfoTypeEditorView), ViewModelType = typeof(InfoClassViewModel)}
				};

			// register for messages from viewmodel issued on navview clicks
			Messenger.Default.Register<NavigateMessage>(this, (NavigateMessage action) =>
			{
				ShowUserControl(action);
			});

		}

		private void ShowUserControl(NavigateMessage nm)
		{
			// find the user control in the supported view list and switch the cached frame to show it
			for (int i = 0; i < supportedViews.Count; i++ )
			{
				// Messages for an unlisted view type are ignored and the frame keeps its current
				// content.
				if (nm.ViewType == supportedViews[i].ViewType)
				{
					LogUtil.Log("InfoClassView: Loading EditFrame.Content with: ", nm.View.ToString(), ELogPriority.Information, null);
					EditFrame.Content = nm.View;
					break;
				}
			}
		}

		private void navInfoClassView_StartRecordDrag(object sender, StartRecordDragEventArgs e)
		{
			// Reset at every drag start so sorting afterwards touches only parents from this drag.
			OldParentGroups = new List<NavTreeViewModel>();
			NewParentGroups = new List<NavTreeViewModel>();

			if (e.Records.Count() == 0)
			{
				e.AllowDrag = false;
				e.Handled = true;
				return;
			}

			//multiple records selected
			if (e.Records.Count() > 1)
			{
				bool HasGroup = false;
				bool HasItem = false;
				bool HasLevelOne = false;

				foreach (NavTreeViewModel Record in e.Records)
				{
					if (Record.IsGroupItem == true)
					{
						HasGroup = true;
					}
					else
					{
						HasItem = true;
					}

					if (Record.Level == 1)
					{
						HasLevelOne = true;
					}
				}
				// A multi-record drag is refused if it mixes groups with items or includes any
				// level 1 record.
				if ((HasItem & HasGroup) | HasLevelOne)
				{
					e.AllowDrag = false;
					e.Handled = true;
					return;
				}
			}

			// Only the first record decides the rules checked while dragging over targets.
			DragItem = (NavTreeViewModel)e.Records[0];
			e.AllowedEffects = DragDropEffects.Move;
		}

		private void navInfoClassView_DropRecord(object sender, DropRecordEventArgs e)
		{
			if (e.Data.GetDataPresent(typeof(RecordDragDropData)))
			{
				NavTreeViewModel targetRecord = e.TargetRecord as NavTreeViewModel;
				if (targetRecord == null)
				{
					e.Handled = true;
					return;
				}

				RecordDragDropData data = (RecordDragDropData)e.Data.GetData(typeof(RecordDragDropData));

				// if the target record is a group item
				if (targetRecord.IsGroupItem == true)
				{
					// if one of the outside drop locations is selected
					if ((e.DropPosition == DropPosition.Before) || (e.DropPosition == DropPosition.After) || (e.DropPosition == DropPosition.Append))
					{
						// go through dropped items
						foreach (NavTreeViewModel Record in data.Records.Cast<NavTreeViewModel>())
						{
							// Marked changed before the position checks, so a record whose move is
							// refused is still flagged.
							Record.IsChanged = true;

							// if this is a group item
							if (Record.IsGroupItem == true)
							{
								// string old and new parents for sort refresh 
								if (!OldParentGroups.Contains(Record.Parent))
								{
									OldParentGroups.Add(Record.Parent);
								}

								// set entity item values to parent target item values
								Record.Parent = targetRecord.Parent;
								Record.NavTreeItem.ParentItemID = targetRecord.NavTreeItem.ParentItemID;
								Record.Level = targetRecord.Level;
								// Placed at -1 so that RedoSortOrder assigns it a real position
								// among its new siblings.
								Record.SortOrder = -1; // new drop... sort order is reset later

								// string old and new parents for sort refresh 
								if (!NewParentGroups.Contains(Record.Parent))
								{
									NewParentGroups.Add(Record.Parent);
								}
							}
							// record is entity
							else
							{
								//only allow drop if below level 2
								if (targetRecord.Level > 2)
								{
									// string old and new parents for sort refresh 
									if (!OldParentGroups.Contains(Record.Parent))
									{
										OldParentGroups.Add(Record.Parent);
									}

									// set entity item values to parent target item values
									Record.Parent = targetRecord.Parent;
									Record.NavTreeItem.ParentItemID = targetRecord.NavTreeItem.ParentItemID;

									// string old and new parents for sort refresh 
									if (!NewParentGroups.Contains(Record.Parent))
									{
										NewParentGroups.Add(Record.Parent);
									}
								}
								else
								{
									e.Handled = true;
								}

							}
						}
					}
					else if (e.DropPosition == DropPosition.Inside)
					{
						// go through dropped items
						foreach (NavTreeViewModel Record in data.Records.Cast<NavTreeViewModel>())
						{
							Record.IsChanged = true;

							if (Record.IsGroupItem == true)
							{
								// force that group to be one level deeper than parent; drop as child to group
								if (!OldParentGroups.Contains(Record.Parent))
								{
									OldParentGroups.Add(Record.Parent);
								}
								Record.Parent = targetRecord.Parent;
								// The group takes the target's parent, one level deeper, but its
								// parent id becomes the target's own id.
								Record.Level = targetRecord.Level + 1;

								Record.NavTreeItem.ParentItemID = targetRecord.NavTreeItem.ItemID;

								// string old and new parents for sort refresh 
								if (!NewParentGroups.Contains(Record.Parent))
								{
									NewParentGroups.Add(Record.Parent);
								}
							}
							// if this record is not a group item then do not move it to level 1
							else if (targetRecord.Level > 1)
							{
								// string old and new parents for sort refresh 
								if (!OldParentGroups.Contains(Record.Parent))
								{
									OldParentGroups.Add(Record.Parent);
								}

								// set entity item values to parent target item values
								Record.Parent = targetRecord;
								Record.NavTreeItem.ParentItemID = targetRecord.NavTreeItem.ItemID;

								// string old and new parents for sort refresh 
								if (!NewParentGroups.Contains(Record.Parent))
								{
									NewParentGroups.Add(Record.Parent);
								}
							}
							else
							{
								e.Handled = true;
							}
						}

					}
				}
				// target record is not group item
				else
				{
					//if one of the outside drop locations is selected
					if ((e.DropPosition == DropPosition.Before) || (e.DropPosition == DropPosition.After) || (e.DropPosition == DropPosition.Append))
					{
						// go through dropped items
						foreach (NavTreeViewModel Record in data.Records.Cast<NavTreeViewModel>())
						{
							Record.IsChanged = true;

							// if this is not a group item
							if (Record.IsGroupItem == false)
							{
								// string old and new parents for sort refresh 
								if (!OldParentGroups.Contains(Record.Parent))
								{
									OldParentGroups.Add(Record.Parent);
								}

								// set entity item values to parent target item values
								Record.Parent = targetRecord.Parent;
								Record.NavTreeItem.ParentItemID = targetRecord.NavTreeItem.ParentItemID;

								// string old and new parents for sort refresh 
								if (!NewParentGroups.Contains(Record.Parent))
								{
									NewParentGroups.Add(Record.Parent);
								}
							}
							// if this is a group item
							else
							{
								// if dropping on or after/below a group that is not level 1
								if (targetRecord.Parent.Level > 1)
								{
									// string old and new parents for sort refresh 
									if (!OldParentGroups.Contains(Record.Parent))
									{
										OldParentGroups.Add(Record.Parent);
									}

									// set entity item values to parent target item values
									Record.Parent = targetRecord.Parent;
									Record.NavTreeItem.ParentItemID = targetRecord.Parent.NavTreeItem.ItemID;
									Record.Level = targetRecord.Level;

									// string old and new parents for sort refresh 
									if (!NewParentGroups.Contains(Record.Parent))
									{
										NewParentGroups.Add(Record.Parent);
									}
								}
								else
								{
									e.Handled = true;
								}
							}
						}
					}
					else if (e.DropPosition == DropPosition.Inside)
					{
						// items can't be dropped inside an entity
						e.Handled = true;
					}
				}
			}
		}

		private void navInfoClassView_CompleteRecordDragDrop(object sender, CompleteRecordDragDropEventArgs e)
		{
			// deferred so the treelist is repainted and rebound after drag and drop
			((sender as TreeListView).Dispatcher).BeginInvoke(
				new Action(() => { DelayedInfoTableUpdate(); }),
				System.Windows.Threading.DispatcherPriority.Input);
		}

		private void navInfoClassView_DragRecordOver(object sender, DragRecordOverEventArgs e)
		{
			if (!e.IsFromOutside && typeof(NavTreeViewModel).IsAssignableFrom(e.GetRecordType()))
			{
				// Allowed: an item into a group below level 1, an item beside an item, or a group
				// beside a group; anything else shows no drop effect.
				if (!(e.TargetRecord is NavTreeViewModel))
				{
					e.Effects = DragDropEffects.None;
					e.Handled = true;
				}
				else if ((e.DropPosition == DropPosition.Inside) && (((NavTreeViewModel)e.TargetRecord).IsGroupItem) && (((NavTreeViewModel)e.TargetRecord).Level > 1) && (!DragItem.IsGroupItem))
				{
					e.Effects = DragDropEffects.Move;
					e.Handled = true;
				}
				else if ((e.DropPosition != DropPosition.Inside) && (!DragItem.IsGroupItem) && (!((NavTreeViewModel)e.TargetRecord).IsGroupItem))
				{
					e.Effects = DragDropEffects.Move;
					e.Handled = true;
				}
				else if ((e.DropPosition != DropPosition.Inside) && (DragItem.IsGroupItem) && (((NavTreeViewModel)e.TargetRecord).IsGroupItem))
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

		public void DelayedInfoTableUpdate()
		{
			// New parents are rebuilt first, then the old ones; a parent in both lists is rebuilt
			// twice.
			foreach (NavTreeViewModel Record in NewParentGroups)
			{
				((InfoClassViewModel)this.DataContext).RedoSortOrder(Record);
			}

			foreach (NavTreeViewModel Record in OldParentGroups)
			{
				((InfoClassViewModel)this.DataContext).RedoSortOrder(Record);
			}
		}

		public void Cleanup()
		{
			// clear references to view
			for (int i = 0; i < supportedViews.Count - 1; i++ )
				supportedViews[i] = null;

			supportedViews.Clear();

			this.DataContext = null;

		}

	}
}
