/*
 * Hosts a RepositoryView in a zoomed window and drives it through the RepositoryViewModel already
 * in the window's DataContext. The constructor primes that view model with the window's font and
 * DPI, loads the requested repository and passes the same view model to the inner view. The window
 * closes either when the view model sends "CLOSE REPOSITORY WINDOW" after a save or cancel, or
 * directly, in which case Window_Closing runs the save prompt and tears everything down.
 */
using Fenvalix.Common.Ioc;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for RepositoryEditor.xaml
    /// </summary>
    public partial class RepositoryEditor : ThemedWindow
    {
        private RepositoryView ReposView;
        private double _zoomScale = 1;

        public RepositoryEditor(long reposID = -1)
        {
            InitializeComponent();

            Messenger.Default.Register<string>(this, MsgMonitor);
            PreviewKeyDown += CloseOnEscape;

            ReposView = new RepositoryView();
            ReposPanelFrame.Content = ReposView;
            
            _zoomScale = ((App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale,_zoomScale);
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;

            // The typeface, font size and pixels-per-dip passed here are exactly what the view
            // model's MeasureString needs to size text.
            var typeface = new Typeface(this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch);
            ((RepositoryViewModel)DataContext).Typeface = typeface;
            ((RepositoryViewModel)DataContext).TypeFontSize = this.FontSize;
            ((RepositoryViewModel)DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;

            ((RepositoryViewModel)DataContext).LoadCurrentRepository(reposID); // supports edit from existing source
            ReposView.DataContext = DataContext;
        }

        /// <summary>
        /// PreviewKeyDown reaches the window before the focused control, so marking Escape and
        /// Return handled stops the key from also reaching the editor; Return therefore saves even
        /// while a text field has focus.
        /// </summary>
        private void CloseOnEscape(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                cancelBtn_Click(sender, e);
                e.Handled = true;
            }
            if (e.Key == Key.Return)
            {
                saveBtn_Click(sender, e);
                e.Handled = true;
            }
        }

        private void MsgMonitor(string msg)
        {
            if (msg == "CLOSE REPOSITORY WINDOW")
            { this.Close(); }
        }

        /// <summary>
        /// The save prompt must run first, while the view model still holds its data and before the
        /// view and DataContext are cleared; the container registration for the view model is then
        /// removed and added again.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            this.PreviewKeyDown -= CloseOnEscape;
            ((RepositoryViewModel)DataContext).SaveCheckonClosing();
            ReposPanelFrame.Content = null;
            ReposView.DataContext = null;
            ReposView = null;
            ((RepositoryViewModel)DataContext).CleanUp();
            this.DataContext = null;
            SimpleIoc.Default.Unregister<RepositoryViewModel>();
            SimpleIoc.Default.Register<RepositoryViewModel>();
        }

        private void saveBtn_Click(object sender, RoutedEventArgs e)
        {
            ((RepositoryViewModel)DataContext).SaveReposCommand.Execute(null);
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            ((RepositoryViewModel)DataContext).CancelReposCommand.Execute(null);
        }
    }
}
