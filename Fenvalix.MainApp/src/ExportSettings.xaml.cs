/*
 * A dialog window scaled by the application's zoom factor, where Apply closes it with DialogResult
 * true and Cancel with false.
 */
using DevExpress.Xpf.Core;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.MainApp {
	/// <summary>
	/// Interaction logic for ExportSettings.xaml
	/// </summary>
	public partial class ExportSettings : ThemedWindow {
		#region private properties
		/// <summary>
		/// Set by the first button click so that any later click leaves DialogResult unchanged.
		/// </summary>
		private bool _closed = false;
		#endregion

		public ExportSettings() {
			InitializeComponent();

			// The content is enlarged by a layout transform, so the window size is multiplied by
			// the same factor; for example, 400 wide at 1.5 becomes 600.
			double zoomScale = ((App)App.Current).ZoomScale;
			(this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
			this.Height = this.Height * zoomScale;
			this.Width = this.Width * zoomScale;
		}

		#region event handler
		private void ApplyButton_Click(object sender, RoutedEventArgs e) {
			if(this._closed == false) {
				this._closed = true;
				this.DialogResult = true;
			}				
		}
		private void CancelButton_Click(object sender, RoutedEventArgs e) {
			if (this._closed == false) {
				this._closed = true;
				this.DialogResult = false;
			}
		}
		#endregion
	}
}
