/*
 * Wraps a NavTreeModel for display in a WPF tree. The constructor builds a matching tree of view
 * models, and each child gets this node as its Parent. Most properties read and write straight
 * through to the wrapped model and then raise this object's own PropertyChanged. The child list is
 * a snapshot taken at construction, so later changes to the model's SubGroups do not show up here.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace Fenvalix.Common {
	public class NavTreeViewModel : DependencyObject, INotifyPropertyChanged {
		private readonly ObservableCollection<NavTreeViewModel> _subgroups;
		private readonly NavTreeModel _navTreeItem;

		public NavTreeViewModel(NavTreeModel navTreeItem)
			: this(navTreeItem, null) {
		}

		/// <summary>
		/// This recurses through the whole model subtree. For example, a root with two groups of
		/// three templates each yields 1 + 2 + 6 = 9 view models.
		/// </summary>
		public NavTreeViewModel(NavTreeModel navTreeItem, NavTreeViewModel? parent) {
			_navTreeItem = navTreeItem;
			Parent = parent;
			_subgroups = new ObservableCollection<NavTreeViewModel>(_navTreeItem.SubGroups
				.Select(item => new NavTreeViewModel(item, this))
				.ToList());
		}

		public ObservableCollection<NavTreeViewModel> SubGroups {
			get { return _subgroups; }
		}

		/// <summary>
		/// IsChanged and Parent are plain properties that raise no notification.
		/// </summary>
		public bool IsChanged {
			get; set;
		}

		public string? Caption {
			get { return _navTreeItem.Caption; }
			// The model's own setter also raises Caption, so listeners on both the model and this
			// view model are notified.
			set {
				_navTreeItem.Caption = value;
				OnPropertyChanged("Caption");
			}
		}

		public NavTreeModel NavTreeItem {
			get { return _navTreeItem; }
		}

		public bool IsGroupItem {
			get { return _navTreeItem.IsGroupItem; }
			set {
				_navTreeItem.IsGroupItem = value;
				OnPropertyChanged("IsGroupItem");
			}
		}

		/// <summary>
		/// This maps to the model's ImageFilename but notifies under the name ImageFilePath.
		/// </summary>
		public string? ImageFilePath {
			get { return _navTreeItem.ImageFilename; }
			set {
				_navTreeItem.ImageFilename = value;
				OnPropertyChanged("ImageFilePath");
			}
		}

		public NavTreeViewModel? Parent {
			get; set;
		}

		public int Level {
			get { return _navTreeItem.Level; }
			set {
				_navTreeItem.Level = value;
				OnPropertyChanged("Level");
			}
		}

		public int SortOrder {
			get { return _navTreeItem.SortOrder; }
			set {
				_navTreeItem.SortOrder = value;
				OnPropertyChanged("SortOrder");
			}
		}

		public bool IsExpanded {
			get { return _navTreeItem.IsExpanded; }
			set {
				_navTreeItem.IsExpanded = value;
				OnPropertyChanged("IsExpanded");
			}
		}

		public event PropertyChangedEventHandler? PropertyChanged;

		public virtual void OnPropertyChanged(string? propertyName) {
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>
		/// A group shows as "Caption (Group)"; any other item returns Caption unchanged, which can
		/// be null.
		/// </summary>
		public override string ToString() {
			return IsGroupItem
				? $"{Caption} (Group)"
				: Caption;
		}
	}
}
