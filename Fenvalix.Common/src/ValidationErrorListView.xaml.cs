using DevExpress.Xpf.Core;
using System;
using System.Windows;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for ValidationErrorListView.xaml
    /// </summary>
    public partial class ValidationErrorListView : ThemedWindow
    {
        IFenvalixDialogService _dialogService;
        
        public ValidationErrorListView(IFenvalixDialogService dSvc)
        {                       
            InitializeComponent();
            // Resets any busy cursor so the user can click Continue.
            System.Windows.Input.Mouse.OverrideCursor = null;

            string appname = SystemInfo.ApplicationName();
            // The heading depends on the application name: Editor builds get their own label, apps
            // without Fenvalix in the name get a generic one, and the XAML default stays for
            // Fenvalix.
            if (appname.Contains("Editor"))
            {
                this.leadlabel.Content = "Template Editor has a problem:";
            }
            else if (!appname.Contains("Fenvalix"))
            {
                this.leadlabel.Content = "A problem has occurred:";
            }
            _dialogService = dSvc;

            // Scaling happens after the label is set; it changes only the layout size, not the
            // text.
            double scale = FenvalixGlobal.ZoomScale;
            ((FrameworkElement)this.Content).LayoutTransform = new System.Windows.Media.ScaleTransform(scale, scale);
            this.Height = this.Height * scale;
            this.Width = this.Width * scale;
        }
       
        private void ContinueBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}
