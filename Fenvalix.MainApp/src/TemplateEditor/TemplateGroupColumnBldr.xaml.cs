/*
 * Dialog that edits a list of column settings through its view model and puts the given name into
 * the title. OK and Cancel set DialogResult for the caller.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Xpf.Grid;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace Fenvalix.MainApp.TemplateEditor
{
    /// <summary>
    /// Interaction logic for TemplateGroupColumnBldr.xaml
    /// </summary>
    public partial class TemplateGroupColumnBldr : Window
    {
        public TemplateGroupColumnBldr(List<MainGridColumnSettings> newSettings, string title)
        {
            InitializeComponent();
            ((TemplateGroupColumnBldrViewModel)this.DataContext).ColumnSettings = newSettings;
            Title = "Column Editor for " + title;
        }

        private void BldrOKBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void BldrCancelBtn_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }
    }
}
