/*
 * Bulk edit dialog that shows only the parameter grid matching the given navigation class and
 * hands that class to its view model. It closes with a true DialogResult only after the view
 * model's CanExit check passes, and Cancel closes it with false.
 */
using Fenvalix.Common;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Logic behind bulk edit parameters
    /// </summary>
    public partial class BulkEditorView : ThemedWindow
    {
        private ENavigation_Class NavClass;
        private bool _closed;

        public BulkEditorView(ENavigation_Class navClass)
        {
            InitializeComponent();
            this.NavClass = navClass;
            double Scale = ((App)Application.Current).ZoomScale;
            ((FrameworkElement)base.Content).LayoutTransform =
                       new ScaleTransform(Scale, Scale);
            base.Height *= Scale;
            base.Width *= Scale;

            // Each listed case leaves exactly one of the document, subject and source grids
            // visible; any other navigation class leaves the grids as the XAML declares them.
            switch (navClass)
            {
                case ENavigation_Class.ncDocument:
                    subjGrid.Visibility = Visibility.Collapsed;
                    srcGrid.Visibility = Visibility.Collapsed;
                    docGrid.Visibility= Visibility.Visible;
                    srcIDChkBox.IsChecked = false;
                    pfidChkBox.IsChecked = false;
                    break;
                case ENavigation_Class.ncSubject:
                    docGrid.Visibility = Visibility.Collapsed;
                    srcGrid.Visibility = Visibility.Collapsed;
                    subjGrid.Visibility = Visibility.Visible;
                    break;
                case ENavigation_Class.Source:
                    docGrid.Visibility = Visibility.Collapsed;
                    subjGrid.Visibility = Visibility.Collapsed;
                    srcGrid.Visibility = Visibility.Visible;
                    reposCombo.SelectedIndex = -1;
                    break;
            }
            
            ((BulkEditorViewModel)base.DataContext).SetupEditType(navClass);
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            okBtn.IsEnabled = false;
            // The OK button stays disabled while CanExit runs; if the view model refuses, it is
            // re-enabled so the user can correct the input and try again.
            if (((BulkEditorViewModel)base.DataContext).CanExit())
                DialogResult = true;
            else
                okBtn.IsEnabled = true;
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            // Cancel is disabled first, as OK is, so a second click cannot set DialogResult again.
            cancelBtn.IsEnabled = false;
            this.DialogResult = false;
        }
    }
}
