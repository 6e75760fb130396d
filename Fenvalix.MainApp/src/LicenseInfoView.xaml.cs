/*
 * Code-behind for the license panel that hosts the component tree and opens hyperlink targets
 * externally.
 */
using System;
using System.Windows;
using System.Diagnostics;
using System.Windows.Navigation;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for LicenseInfoView.xaml
    /// </summary>
    public partial class LicenseInfoView : UserControl
    {
        public LicenseInfoView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Starts the link's absolute URI as a process, so the OS default handler opens it; marking
        /// the event handled stops in-control navigation.
        /// </summary>
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri));
            e.Handled = true;
        }
    }
}
