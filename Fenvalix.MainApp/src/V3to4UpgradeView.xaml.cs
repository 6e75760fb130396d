/*
 * Shows the database upgrade dialog, scaled by the application's zoom factor, with a message list
 * that scrolls to its newest entry. It passes the optional database path to the view model when
 * the window loads, first resetting the view model and then resolving the path. It also registers
 * for UpgradeStatusMessage itself, using METHODBEGIN and METHODEND to switch the wait cursor and
 * swap Start for Close once a run ends.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using System;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Fenvalix.MainApp {

    public partial class V3to4UpgradeView : ThemedWindow { 

        public V3to4UpgradeView(string dbPath = "") {
            InitializeComponent();
            
            //  Adjust window frame scaling.
            double Scale = ((App)Application.Current).ZoomScale;
            // Because the scale is applied as a LayoutTransform, layout is measured at the scaled
            // size, so the window's Height and Width are multiplied to fit it; for example Scale
            // 1.5 turns a width of 400 into 600.
            var t = new System.Windows.Media.ScaleTransform(Scale, Scale);
            (this.Content as FrameworkElement).LayoutTransform = t;
            Height *= Scale; Width *= Scale;

            // Kept until Window_Loaded hands it to the view model; the empty default makes the
            // view model ask for a file.
            DbPath = dbPath;

            Messenger.Default.Register<UpgradeStatusMessage>(this, UpdateStatusView);
            
            //  auto scroll to bottom on list item added
            ((INotifyCollectionChanged)MessageListBox.Items).CollectionChanged += MessageListChanged;
        }

        /// <summary>
        /// Selecting the last item and then scrolling to it keeps the newest message visible; a
        /// Clear leaves Count at 0, so nothing is selected.
        /// </summary>
        private void MessageListChanged(object sender, NotifyCollectionChangedEventArgs e) {

            if (MessageListBox.Items != null && MessageListBox.Items.Count > 0) {
                MessageListBox.SelectedIndex = MessageListBox.Items.Count - 1;
                MessageListBox.ScrollIntoView(MessageListBox.SelectedItem);
            }
        }

        public string DbPath { get; set; }


        private void UpdateStatusView(UpgradeStatusMessage msg) {
            switch (msg.Action) {
                case EConvMsgType.METHODBEGIN:
                    // The wait cursor stays in place until METHODEND or BtnClose clears it.
                    Mouse.OverrideCursor = Cursors.Wait;
                    break;
                case EConvMsgType.METHODEND:
                    Mouse.OverrideCursor = null;
                    InfoLine1.Text = "";
                    ProgressBar1.Visibility = Visibility.Collapsed;
                    lblTotalProgress.Text = "";
                    // Once progress is cleared, the larger label and the Close button are all that
                    // stay in view, so the run ends in a fixed closed state.
                    lblProgressTo.FontSize = 16; lblProgressTo.Height = 28;
                    BtnStart.Visibility = Visibility.Collapsed;
                    BtnClose.Visibility = Visibility.Visible;
                    break;
            }
        }

        /// <summary>
        /// Reset must come before SetupDbPath because Reset overwrites DbPath; the casts throw
        /// InvalidCastException if DataContext is another type.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e) {
            ((V3to4UpgradeViewModel)DataContext).Reset(DbPath);
            ((V3to4UpgradeViewModel)DataContext).SetupDbPath();
        }
        private void BtnClose_Click(object sender, RoutedEventArgs e) {
            // Clears the override cursor in case the window is closed before METHODEND arrives.
            Mouse.OverrideCursor = null;
            Close();
        }
    }


    /// <summary>
    /// AddItem sets Content to the message text, so the ListBox shows the text while Category
    /// travels alongside it.
    /// </summary>
    public class MsgListItem : ListBoxItem {
        public String Category { get; set; }
        public String Message { get; set; }
    }
}
