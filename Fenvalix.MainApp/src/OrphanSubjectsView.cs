/*
 * A themed window that scales its content and size by the application's zoom factor. Pressing
 * Return or the OK button stores the check list's selected items and closes the window with a true
 * dialog result. The key handler is detached while the window closes.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Xpf.Core;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for OrphanSubjectsView.xaml
    /// </summary>
    public partial class OrphanSubjectsView : ThemedWindow
    {
        /// <summary>
        /// Stops DialogResult from being set a second time if Return and the button both fire.
        /// </summary>
        private Boolean _closed = false;
        public IList CheckedItems { get; set; }

        public OrphanSubjectsView(long? documentID, ESubjectType subjectType)
        {
            InitializeComponent();
            this.PreviewKeyDown += new KeyEventHandler(CloseOnEscape);
            // At a scale of 1.5, a 400 by 300 window becomes 600 by 450, and its content is scaled
            // to match.
            double scale = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(scale, scale);
            this.Height *= scale;
            this.Width *= scale;
            // Clears any application-wide cursor override so the normal cursor shows over the
            // window.
            Mouse.OverrideCursor = null;
        }        
         void CloseOnEscape(object sender, KeyEventArgs e)
        {
            // Responds only to Return, which acts like OK, and marks the key handled so it goes no
            // further.
            if (e.Key == System.Windows.Input.Key.Return)
            {
                okBtn_Click(sender, e);
                e.Handled = true;
            }
        }
        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            CheckedItems = checkListBox.SelectedItems;
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
        }
        private void ThemedWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Removing a newly created delegate works because delegates for the same method and
            // target compare equal.
            this.PreviewKeyDown -= new KeyEventHandler(CloseOnEscape);
        }

    }
}
