/*
 * Represents one node of a navigation tree. Each node owns its children in a collection that is
 * never replaced, so views bound to SubGroups follow adds and removes. It derives from DevExpress
 * BindableBase, but only Caption, SortOrder and HintText raise change notifications. Tag is
 * computed on each read from the ID and the flags. CloneFavorite produces a detached copy
 * configured as a user-defined favorite entry.
 */
using System;
using System.Collections.ObjectModel;
using DevExpress.Mvvm;

namespace Fenvalix.Common {
	public class NavTreeModel : BindableBase {
		/// <summary>
		/// Readonly and exposed without a setter, so children are always edited in place on this
		/// one instance.
		/// </summary>
		private readonly ObservableCollection<NavTreeModel> _subgroups = [];
		public ObservableCollection<NavTreeModel> SubGroups {
			get { return _subgroups; }
		}

		public long? dbRecID {
			get; set;
		}

		public bool IsGroupItem {
			get; set;
		}

		private string? caption;

		public string? Caption {
			get { return caption; }
			set {
				caption = value;
				RaisePropertyChanged("Caption");
			}
		}
		public int Level {
			get; set;
		}
		private int sortOrder;
		public int SortOrder {
			get { return sortOrder; }
			set {
				sortOrder = value;
				RaisePropertyChanged("SortOrder");
			}
		}
		/// <summary>
		/// This setter, like most others here, raises no notification, so a bound view will not
		/// refresh when it changes.
		/// </summary>
		public string? ImageFilename {
			get; set;
		}
		public long ItemID {
			get; set;
		}
		public long ParentItemID {
			get; set;
		}
		public bool IsSelected {
			get; set;
		}
		public bool IsExpanded {
			get; set;
		}
		public ENavigation_Class NavClass {
			get; set;
		}
		public ETemplateGroupClass GroupClass {
			get; set;
		}
		public long ControlWidth {
			get; set;
		}
		private string? hintText;
		public string? HintText {
			get { return hintText; }
			set {
				hintText = value;
				RaisePropertyChanged("HintText");
			}
		}
		public long ControlType {
			get; set;
		}
		public string? OrigGridColumns {
			get; set;
		}
		public string? DefaultGridColumns {
			get; set;
		}
		public string? CustomGridColumns {
			get; set;
		}
		public string? OrigCompositeColumns {
			get; set;
		}
		public string? DefaultCompositeColumns {
			get; set;
		}
		public string? CustomCompositeColumns {
			get; set;
		}
		public bool Show {
			get; set;
		}
		public bool IsFavorite {
			get; set;
		}
		public bool UserDefined {
			get; set;
		}
		public DateTime? TemplateUpdatedDate {
			get; set;
		}

		// Calculated property for template,favorite, or group
		public string? Tag {
			// The checks run in order: the favorites group ID wins first, then IsFavorite, then
			// any non-group item gives "Template", and a plain group gives an empty string. Tag
			// raises no change of its own when ItemID or IsFavorite changes.
			get {
				if (ItemID == Constants.FAVORITE_RECS_GROUP) {
					return "Favorites";
				}
				if (IsFavorite) {
					return "Favorite";
				}
				if (!IsGroupItem) {
					return "Template";
				}
				return string.Empty;
			}
		}

		public bool UpdatedGridColumns {
			get; set;
		}
		public bool UpdatedCompColumns {
			get; set;
		}

		/// <summary>
		/// The copy keeps ItemID, ParentItemID, the captions and the column settings. It clears
		/// dbRecID, resets Level to 1, empties ImageFilename and sets UserDefined and Show to true.
		/// IsFavorite, IsExpanded, TemplateUpdatedDate, the Updated flags and the children are not
		/// carried over, so the copy starts with an empty SubGroups.
		/// </summary>
		public NavTreeModel CloneFavorite() {
			NavTreeModel item = new() {
				dbRecID = null,
				Caption = Caption,
				IsGroupItem = IsGroupItem,
				Level = 1,
				ControlType = ControlType,
				ControlWidth = ControlWidth,
				CustomCompositeColumns = CustomCompositeColumns,
				CustomGridColumns = CustomGridColumns,
				DefaultCompositeColumns = DefaultCompositeColumns,
				DefaultGridColumns = DefaultGridColumns,
				HintText = HintText,
				ImageFilename = string.Empty,
				IsSelected = false,
				SortOrder = SortOrder,
				ItemID = ItemID,
				ParentItemID = ParentItemID,
				NavClass = NavClass,
				GroupClass = GroupClass,
				OrigCompositeColumns = OrigCompositeColumns,
				OrigGridColumns = OrigGridColumns,
				UserDefined = true,
				Show = true
			};
			return item;
		}
	}
}
