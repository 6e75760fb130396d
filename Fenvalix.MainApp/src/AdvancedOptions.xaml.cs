/*
 * Shows a zoom-scaled options dialog whose view model is initialised with an interface type and
 * external ID. OK runs the view model's SetAdvancedAltIDCommand and then closes with a true
 * result. Cleanup detaches the view model and re-registers its type with the IoC container.
 */
namespace Fenvalix.MainApp {
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    using DevExpress.Xpf.Core;

    using Fenvalix.Common;
    using Fenvalix.Common.Ioc;
    using Fenvalix.Models;

    /// <summary>
    /// Interaction logic for AdvancedOptions.xaml
    /// </summary>
    public partial class AdvancedOptions : ThemedWindow {
        // WPF Dialog box (ShowDialog()) will send two "Closed" events when user closes it from the 'x'
        // Need to ensure we do not toggle it twice
        #region Private fields
        private bool _closed;
        #endregion

        #region Constructor
        public AdvancedOptions(EFileInterfaceType otherType, long externalID) {
            InitializeComponent();
            ((AdvancedOptionsViewModel)this.DataContext).Initialize(otherType, externalID);
            // Content is scaled by the app zoom and the window grows to match, so at zoom 1.25 a
            // 400 by 300 window becomes 500 by 375.
            double zoomScale = ((App)App.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale;
            this.Width *= zoomScale;
        }
        #endregion Constructor

        #region Event handlers
        private void btnOK_Click(object sender, RoutedEventArgs e)  {
            ((AdvancedOptionsViewModel)this.DataContext).SetAdvancedAltIDCommand.Execute(null);
            // Setting DialogResult closes a dialog shown with ShowDialog; the flag keeps it from
            // being set a second time.
            if (!_closed) {
                _closed = true;
                this.DialogResult = true;
            }
        }
        #endregion Event handlers

        #region Public methods
        public void Cleanup() {
            this.DataContext = null;
            SimpleIoc.Default.Unregister<AdvancedOptionsViewModel>();
            SimpleIoc.Default.Register<AdvancedOptionsViewModel>();
        }
        #endregion Public methods
    }
}
