/*
 * Code-behind for a WPF user control that shows external file links in a DevExpress grid. It
 * rebuilds the grid's columns and sort terms from saved settings, reads them back for saving, and
 * passes toolbar, menu and double-click actions to commands on the ExternalFilesViewModel held in
 * DataContext. The constructor gives the view model a reference to this control and subscribes to
 * the grid's sort collection, and Cleanup removes that subscription. SetupGridColumns fills
 * SortComparers, which ExtFilesGrid_CustomColumnSort looks up by field name, so it must run before
 * any custom-sorted column is sorted. lastCheckedRow holds the handle of the row last marked
 * primary across Loaded, menu clicks and cell edits, so that checking a new row can clear the
 * previous one.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using Fenvalix.Common;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.XtraGrid;
using System.ComponentModel;
using System.Collections.Specialized;

namespace Fenvalix.MainApp
{
	/// <summary>
	/// Interaction logic for ExternalFilesView.xaml
	/// </summary>
	public partial class ExternalFilesView : UserControl
	{
		/// <summary>
		/// int.MinValue means no row has been recorded yet. tView_CellValueChanging tests for it,
		/// so the first check in a session does not try to clear another row.
		/// </summary>
		private int lastCheckedRow = int.MinValue;

		/// <summary>
		/// Replaced with a new, empty instance on every SetupGridColumns call, and null until the
		/// first call.
		/// </summary>
		public SortComparers SortComparers { get; set; }

		public ExternalFilesView()
		{
			// Must come first because it creates ExtFilesGrid, which the next lines use. The cast
			// that follows expects DataContext to already be an ExternalFilesViewModel at this
			// point.
			InitializeComponent();

			((ExternalFilesViewModel)DataContext).View = this;
			((ObservableCollection<GridSortInfo>)ExtFilesGrid.SortInfo).CollectionChanged += SortInfo_CollectionChanged;
		}

		/// <summary>
		/// Copies the grid's current sort terms in order, which is also their sort priority. Each
		/// direction is stored as its ListSortDirection integer, so Ascending is 0 and Descending
		/// is 1. The result is empty when SortInfo is null or has no terms, and SetupGridSorting
		/// turns it back into sort terms.
		/// </summary>
		public List<GridSortSettings> UpdateCurrentSortSettings()
		{
			var sortSettings = new List<GridSortSettings>();
			sortSettings.Clear();

			if ((object)ExtFilesGrid.SortInfo != null)
			{
				foreach (GridSortInfo sortInfo in (Collection<GridSortInfo>)ExtFilesGrid.SortInfo)
				{
					sortSettings.Add(new GridSortSettings()
					{
						MappingName = sortInfo.FieldName,
						SortDir = (int)sortInfo.SortOrder
					});
				}
			}

			return sortSettings;
		}

		// Update the settings coming from a saved file based on the current grid settings. To be
		// used when the user adds sort terms while the App is running.
		//
		public ObservableCollection<MainGridColumnSettings> UpdateColumnSettingsFromCurrent(ObservableCollection<MainGridColumnSettings> colSettings, bool primaryWasPrevSet)
		{
			var updSettings = new ObservableCollection<MainGridColumnSettings>();

			// Any missing input gives an empty collection rather than null, so callers can always
			// iterate the result.
			if ((object)ExtFilesGrid == null || (object)ExtFilesGrid.Columns == null || colSettings == null)
			{
				return updSettings;
			}
			GridColumnCollection gridCols = ExtFilesGrid.Columns;
			// The grid is expected to hold one column more than the settings: column 0, which
			// SetupGridColumns never removes. For example, 8 settings should meet 9 grid columns.
			// A mismatch is only logged, and matching continues.
			if ((((Collection<GridColumn>)gridCols)).Count != (colSettings).Count + 1)
			{
				LogUtil.Log("A Mismatch of ext file grid columns (" + (((Collection<GridColumn>)gridCols)).Count + ") and column settings (" + (colSettings).Count + ") occurred.");
			}
			// The outer loop runs over grid columns, so the result follows the grid's current
			// column order. Settings with no matching column are left out. The returned entries
			// are the same objects as in colSettings, changed in place.
			foreach (var column in (Collection<GridColumn>)gridCols)
			{
				foreach (var settings in colSettings)
				{
					if (settings.FieldName == column.FieldName)
					{
						switch (settings.FieldName)
						{
							// For these four fields IsChecked follows visibility only when
							// primaryWasPrevSet is true. For instance, a hidden RIN column keeps
							// its old IsChecked when it is false, while every other field always
							// gets IsChecked equal to Visible.
							case "RIN":
							case "USERID":
							case "AFN":
							case "FSFT":
								settings.HeaderText = column.HeaderCaption.ToString();
                                settings.Width = column.ActualWidth;
								settings.Visible = column.Visible;
								if (primaryWasPrevSet)
								{
									settings.IsChecked = settings.Visible;
								}
								updSettings.Add(settings);

								break;
							default:
								settings.HeaderText = column.HeaderCaption.ToString();
								settings.Width = column.ActualWidth;
								settings.Visible = column.Visible;
								settings.IsChecked = settings.Visible;
								updSettings.Add(settings);
								break;
						}
						// Stops at the first settings entry with this field name, so later
						// duplicates are neither updated nor returned.
						break;
					}
				}
			}
			return updSettings;
		}

		// Establish the grid columns and sorting from the saved column preferences.
		// When a user grid preferences do not exist, the default will be used.
		//
		public void SetupGridColumns(ObservableCollection<MainGridColumnSettings> colSettings)
		{
			GridColumnCollection gridCols = ExtFilesGrid.Columns;
			TableView tableView = (TableView)ExtFilesGrid.View;
			tableView.RowMinHeight = 18;
			// Comparers from any earlier setup are dropped here, and only the columns added below
			// get new ones.
			SortComparers = new SortComparers();
			// Set the first column (Team) always to visible, so it serves as a refresh tool
			//
			(((Collection<GridColumn>)gridCols)[0]).Visible = true;
			// Remove existing columns
			//
			for (int i = (((Collection<GridColumn>)gridCols)).Count - 1; i > 0; i--)
			{
                (gridCols).RemoveAt(i);
			}
			foreach (MainGridColumnSettings model in colSettings)
			{
				// A visible column narrower than 1 gets 100. Hidden columns keep their stored
				// width, and the change is written into the caller's settings object.
				if (model.Visible && model.Width < 1)
				{
					model.Width = 100;
				}

				// Specify a custom sorting delegate function, if required
				//
				ColumnSortMode sortMode = ColumnSortMode.Default;
				// sortMode becomes Custom only when a comparer is registered for this field. An
				// EventDate or DateTime column whose name matches no branch below keeps the grid's
				// default sort.
				switch ((ESortComparerType)model.SortComparerType)
				{
					case ESortComparerType.Normal:
						(SortComparers).Add(new SortComparer() { Comparer = new NumericTextAComparer(), PropertyName = model.FieldName });
						sortMode = ColumnSortMode.Custom;
						break;
                    case ESortComparerType.NumericTextUID:
                        (SortComparers).Add(new SortComparer() { Comparer = new NumericTextUComparer(), PropertyName = model.FieldName });
                        sortMode = ColumnSortMode.Custom;
                        break;
					case ESortComparerType.Year:
						(SortComparers).Add(new SortComparer() { Comparer = new DocumentYearComparer(), PropertyName = model.FieldName });
						sortMode = ColumnSortMode.Custom;
						break;
					case ESortComparerType.EventDate:
						// The EVENT1–EVENT3 prefixes are compared case-insensitively through
						// ToUpper. TargetDATE needs an exact, case-sensitive match.
						if (model.FieldName.ToUpper().StartsWith("EVENT1"))
						{
							(SortComparers).Add(new SortComparer() { Comparer = new Event1DateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						else if (model.FieldName.ToUpper().StartsWith("EVENT2"))
						{
							(SortComparers).Add(new SortComparer() { Comparer = new Event2DateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						else if (model.FieldName.ToUpper().StartsWith("EVENT3"))
						{
							(SortComparers).Add(new SortComparer() { Comparer = new Event3DateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						else if (model.FieldName == "TargetDATE")
						{
							(SortComparers).Add(new SortComparer() { Comparer = new TargetDateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						break;
					case ESortComparerType.SubjectName:
						(SortComparers).Add(new SortComparer() { Comparer = new SubjectNameComparer(), PropertyName = model.FieldName });
						sortMode = ColumnSortMode.Custom;
						break;
					case ESortComparerType.DateTime:
						// The same case-insensitive prefix rule applies here. A DateTime field
						// named "CreatedOn" gets the created-date comparer, and "Modified" gets
						// none.
						if (model.FieldName.ToUpper().StartsWith("CREATE"))
						{
							(SortComparers).Add(new SortComparer() { Comparer = new CreatedDateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						else if (model.FieldName.ToUpper().StartsWith("UPDATE"))
						{
							(SortComparers).Add(new SortComparer() { Comparer = new UpdatedDateComparer(), PropertyName = model.FieldName });
							sortMode = ColumnSortMode.Custom;
						}
						break;
                    case ESortComparerType.PackedDate:
                        (SortComparers).Add(new SortComparer() { Comparer = new PackedDateComparer(), PropertyName = model.FieldName });
                        sortMode = ColumnSortMode.Custom;                        
                        break;
					default:
						break;
				}
				// Add a tooltip to the column header from the settings if applicable.
				//
				string toolTip = model.GetHeaderToolTip();

				// Add the column
				//
				TextEditSettings textEditSettings = new TextEditSettings()
				{
					HorizontalContentAlignment = model.TextAlignment == System.Windows.TextAlignment.Center ? DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Center : DevExpress.Xpf.Editors.Settings.EditSettingsHorizontalAlignment.Left,
					TextTrimming = TextTrimming.CharacterEllipsis,
				};
				(gridCols).Add(new GridColumn
				{
					Header = model.GetHeaderText(),
					FieldName = model.FieldName,
					Width = model.Width,
					EditSettings = textEditSettings,
					Visible = model.Visible,
					SortMode = sortMode,
					HorizontalHeaderContentAlignment = HorizontalAlignment.Center,
					HeaderToolTip = string.IsNullOrEmpty(toolTip) ? null : toolTip
				});
			}
		}

		/// Sets the sorting details based on saved global settings.
		// 
		public void SetupGridSorting(List<GridSortSettings> sortSettings)
		{
			// Existing terms are cleared first, then added in list order, so the first entry
			// becomes the primary sort. sortSettings must not be null once SortInfo exists, or the
			// foreach throws.
			if ((object)ExtFilesGrid.SortInfo != null)
			{
				(((ObservableCollection<GridSortInfo>)(ExtFilesGrid.SortInfo))).Clear();
				foreach (var termSortSettings in sortSettings)
				{
					(((ObservableCollection<GridSortInfo>)(ExtFilesGrid.SortInfo))).Add(new GridSortInfo { FieldName = termSortSettings.MappingName,
						SortOrder = (ListSortDirection)termSortSettings.SortDir
					});
				}
			}
		}

		private void ExtFilesGrid_CustomColumnSort(object sender, CustomColumnSortEventArgs e)
		{
			// With no comparer for the field, Handled stays false and the grid compares the two
			// rows itself.
			var comparer = SortComparers.GetComparer(e.Column.FieldName);
			if (comparer != null)
			{
				e.Result = comparer.Compare(e.Row1, e.Row2);
				e.Handled = true;
			}
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			// Do a search when the External Files list view frame is loaded.
			// This method is available via the Messaging service.
			if ((object)ExtFilesGrid.Columns != null && (((Collection<GridColumn>)ExtFilesGrid.Columns)).Count <= 1)
			{
				Messenger.Default.Send<string>("REFRESH THE EXTERNAL FILES LIST");

				// Find the row handle of any checked items (there should only be 0 or 1)
				//
				lastCheckedRow = (((DataControlBase)ExtFilesGrid).FindRowByValue(((Collection<GridColumn>)ExtFilesGrid.Columns)[0], true));
			}
        }

		private void SortInfo_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
		}

		private void TableView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
		{
			// InRow keeps double-clicks on headers or empty grid space from opening the transfer
			// manager.
			if (e.HitInfo.InRow && ((ExternalFilesViewModel)DataContext).OpenTransferMgrCommand.CanExecute(null))
			{
                ((ExternalFilesViewModel)DataContext).OpenTransferMgrCommand.Execute(null);
            }
		}

		/// <summary>
		/// Undoes the constructor's subscription. It assumes SortInfo is still the same
		/// ObservableCollection that was subscribed to.
		/// </summary>
		public void Cleanup()
		{

			if (ExtFilesGrid != null)
			{
				((ObservableCollection<GridSortInfo>)(ExtFilesGrid.SortInfo)).CollectionChanged -= SortInfo_CollectionChanged;
			}
		}

		private void setPrimary_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
		{
			if ((object)ExtFilesGrid.SelectedItem != null)
			{
				// Records the first selected row before the command runs so that row can be
				// reselected afterwards. With nothing selected, the earlier lastCheckedRow is
				// reselected instead.
				lastCheckedRow = ((DataControlBase)(ExtFilesGrid)).GetSelectedRowHandles()[0];
			}
			if (((ExternalFilesViewModel)DataContext).SetPrimaryLinkCommand.CanExecute(null))
			{
                ((ExternalFilesViewModel)DataContext).SetPrimaryLinkCommand.Execute(null);
            }
			(((DataControlBase)(ExtFilesGrid))).SelectedItems.Clear();
			(((DataControlBase)(ExtFilesGrid))).SelectItem(lastCheckedRow);
		}

		/// <summary>
		/// Like the other menu handlers, this passes null to CanExecute, and when it returns false
		/// the click does nothing.
		/// </summary>
		private void resetFile_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
		{
			if (((ExternalFilesViewModel)DataContext).ResetLinkPathCommand.CanExecute(null))
			{
                ((ExternalFilesViewModel)DataContext).ResetLinkPathCommand.Execute(null);
            }
		}

		/// <summary>
		/// The same SYNCFILEPATH value goes to both CanExecute and Execute, and the cast requires
		/// the selected row to be an ExtFileListItemModel.
		/// </summary>
		private void xferSync_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
		{
			// Does nothing when no row is selected; otherwise SelectedItem is cast directly.
			if ((object)ExtFilesGrid.SelectedItem != null && ((ExternalFilesViewModel)DataContext).TransferSyncCommand.CanExecute(((ExtFileListItemModel)((DataControlBase)(ExtFilesGrid)).SelectedItem).SYNCFILEPATH))
			{
                ((ExternalFilesViewModel)DataContext).TransferSyncCommand.Execute(((ExtFileListItemModel)((DataControlBase)(ExtFilesGrid)).SelectedItem).SYNCFILEPATH);
            }
		}

		private void delLink_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
		{
			if (((ExternalFilesViewModel)DataContext).RemoveLinksCommand.CanExecute(null))
			{
                ((ExternalFilesViewModel)DataContext).RemoveLinksCommand.Execute(null);
            }
		}

		private void colChooser_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
		{
			if (((ExternalFilesViewModel)DataContext).ChooseColumnsCommand.CanExecute(null))
			{
                ((ExternalFilesViewModel)DataContext).ChooseColumnsCommand.Execute(null);
            }
		}

		/// <summary>
		/// Example: with lastCheckedRow at 4, checking row 7 sets row 4's IsPrimary to false and
		/// records 7. It then commits the edit, runs SetPrimaryLinkCommand and leaves only row 7
		/// selected. Rechecking row 7 skips the clearing step.
		/// </summary>
		private void tView_CellValueChanging(object sender, CellValueChangedEventArgs e)
		{
			// First trap for checkbox selection to be sure only 1 row has the setting.
			//
			if (e.Column.FieldName == "IsPrimary")
			{
				//
				// Force the IsPrimary setting for the previously checked row to false
				// (two-way binding did not work previously).
				//
				if (lastCheckedRow != int.MinValue && lastCheckedRow != e.RowHandle)
				{
					(ExtFilesGrid).SetCellValue(lastCheckedRow, "IsPrimary", false);
				}

				// Cache the row handle of the newly checked item.
				//
				lastCheckedRow = e.RowHandle;

				// Either the UI grid check, status bar, keyboard shortcut or toolbar can fire SetPrimaryCommand
				//
				(tView).CommitEditing();
				// CommitEditing runs before this so the edited check state is already in the row's
				// data when the command runs.
				if (((ExternalFilesViewModel)DataContext).SetPrimaryLinkCommand.CanExecute(null))
				{
                    ((ExternalFilesViewModel)DataContext).SetPrimaryLinkCommand.Execute(null);
                }
				(((DataControlBase)(ExtFilesGrid))).SelectedItems.Clear();
				(((DataControlBase)(ExtFilesGrid))).SelectItem(lastCheckedRow);
			}
		}

		private void tView_ShowGridMenu(object sender, GridMenuEventArgs e)
		{
			// Only column-header menus are changed. Five built-in items are removed, and "Select
			// Columns" is added, bound to the same ChooseColumnsCommand that colChooser_ItemClick
			// runs.
			if (sender != null && e.MenuType == GridMenuType.Column)
			{ 
				// TableView menu
				//
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Clear();
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemGroupBox" });
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemGroupColumn" });
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFit" });
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "BestFitColumns" });
				(((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(new DevExpress.Xpf.Bars.RemoveAction() { ElementName = "ItemColumnChooser" });

				// Customization to show Select Columns
				//
				var item1 = new DevExpress.Xpf.Bars.BarButtonItem()
                {
                    Content = "Select Columns",
                    Command = ((ExternalFilesViewModel)DataContext).ChooseColumnsCommand
                };
                (((Collection<DevExpress.Xpf.Bars.IBarManagerControllerAction>)e.Customizations)).Add(item1);
			}
        }

    }
}
