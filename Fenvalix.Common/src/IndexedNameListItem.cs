/*
 * Pairs a numeric ID with a name; unset values are 0 and null.
 */
namespace Fenvalix.Common {
	public class IndexedNameListItem {
		public long ID {
			get; set;
		}
		public string Name {
			get; set;
		}
	}
}
