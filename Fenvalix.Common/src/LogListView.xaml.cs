/*
 * Shows LogList1 followed by LogList2 as one list in a window scaled by the global zoom. The
 * window size is multiplied by the same factor, so the scaled content still fits. OK clears the
 * list box and closes the window.
 */
using System.Windows;
using System.Collections.Generic;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for LogListView.xaml
    /// </summary>

    public partial class LogListView : DevExpress.Xpf.Core.ThemedWindow
    {

        /// <summary>
        /// Both lists must be non-null, since each one is enumerated.
        /// </summary>
        public LogListView(List<string> LogList1, List<string> LogList2)
        {
            InitializeComponent();
            double scale = FenvalixGlobal.ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height = this.Height * scale;
            this.Width = this.Width * scale;

            foreach (string s in LogList1)
            {
                logListBox.Items.Add(s);
            }
            foreach (string s in LogList2)
            {
                logListBox.Items.Add(s);
            }


        }


        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            this.logListBox.Items.Clear();
            this.Close();
        }


    }

}
