/*
 * Runs a modal report picker. The constructor passes the template groups and report type to the
 * view model in DataContext, then scales the content and window by the zoom factor. The select
 * button closes with a true result only when a report item is selected. A row double-click closes
 * with true directly, and columns are best-fitted once the window loads.
 */
using System.Windows;
using DevExpress.Xpf.Core;
using Fenvalix.Common;
using DevExpress.Xpf.Grid;

namespace Fenvalix.MainApp
{
    public partial class ReportSelectorView : ThemedWindow
    {
        long _reportTemplateGroup;
        bool _closed;
        EReportTypes _reportType;

        public ReportSelectorView( long ReportTemplateGroup, long SpecialTemplateGroup, EReportTypes reportType )
        {
            InitializeComponent();
            _reportTemplateGroup = ReportTemplateGroup;
            _reportType = reportType;

            (this.DataContext as ReportSelectorViewModel).Initialize(ReportTemplateGroup, SpecialTemplateGroup, reportType );
            double _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;
        }

        private void SimpleButton_Click(object sender, RoutedEventArgs e)
        {
            if ( (this.DataContext as ReportSelectorViewModel).SelectedReportItem != null )
            {
                if ( _closed == false )
                {
                    _closed = true;
                    base.DialogResult = true;
                }
            }
        }

        /// <summary>
        /// Unlike the button, this path does not check SelectedReportItem; _closed keeps
        /// DialogResult from being set twice.
        /// </summary>
        private void reportView_RowDoubleClick( object sender, RowDoubleClickEventArgs e )
        {
            if ( _closed == false )
            {
                _closed = true;
                base.DialogResult = true;
            }
        }

        private void ThemedWindow_Loaded( object sender, RoutedEventArgs e )
        {
            reportView.BestFitColumns();
        }

    }
}
