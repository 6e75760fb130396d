/*
 * Text-entry dialog that scales with the application zoom and refuses to close on save while the
 * text is blank. Save sets a saving flag before assigning the dialog result. The closing handler
 * checks that flag, cancels the close on blank input and shows a hint instead.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;
using System.ComponentModel;

namespace Fenvalix.MainApp
{
    public partial class ListEditorEditView
    {
        /// <summary>
        /// True only between a save click and the closing check it triggers.
        /// </summary>
        bool isSaving = false;
        bool _closed;

        public ListEditorEditView()
        {
            InitializeComponent();
            double scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new ScaleTransform(scale, scale);
            this.Height *= scale;
            this.Width *= scale;
            // The hint text is hidden until a blank save shows it.
            textBox.ShowNullText = false;
        }

        private void saveBtn_Click(object sender, RoutedEventArgs e)
        {
            this.isSaving = true;
            if (!_closed)
            {
                _closed = true;
                DialogResult = true;
            }
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            // note: this.Closing event can get called before DialogResult is set
            // we need to set isSaving = false before DialogResult is assigned to
            // keep the window from closing.
            this.isSaving = false;
            if (!_closed)
            {
                _closed = true;
                DialogResult = false;
            }
        }

		/// <summary>
		/// Input of only whitespace counts as blank, because the text is trimmed first; e.g. "   "
		/// cancels the close and shows the hint. The flag is reset afterwards, so a later cancel or
		/// window close is not blocked.
		/// </summary>
		private void Window_Closing(object sender, CancelEventArgs e)
		{
			if (isSaving)
			{
				if (string.IsNullOrEmpty(textBox.Text.Trim()))
				{
					textBox.NullText = "Enter non-blank text here";
					textBox.ShowNullText = true;
					e.Cancel = true;
					if (!_closed)
					{
                        _closed = true;
                        DialogResult = null;
					}
				}
				isSaving = false;
			}
		}
	}
}
