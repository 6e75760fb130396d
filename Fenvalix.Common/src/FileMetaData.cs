/*
 * Holds descriptive metadata for a file as strings only, with no parsing or defaults, so any value
 * not set is null.
 */
namespace Fenvalix.Common {
	public class FileMetaData {
		public string ApplicationName {
			get; set;
		}
		public string Author {
			get; set;
		}
		public string CameraManufacturer {
			get; set;
		}
		public string CameraModel {
			get; set;
		}
		public string Comment {
			get; set;
		}
		public string Copyright {
			get; set;
		}
		public string DateTaken {
			get; set;
		}
		public string Keywords {
			get; set;
		}
		public string Format {
			get; set;
		}
		public string Subject {
			get; set;
		}
		public string Title {
			get; set;
		}
		/// <summary>
		/// Sizes and resolution are strings, so callers must parse them before doing arithmetic.
		/// </summary>
		public string PixelWidth {
			get; set;
		}
		public string PixelHeight {
			get; set;
		}
		public string Dpi {
			get; set;
		}
	}
}
