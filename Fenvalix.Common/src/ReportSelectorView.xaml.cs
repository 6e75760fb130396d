/*
 * Shows a list of reports in a zoom-scaled dialog whose DataContext is the window itself. The
 * caller fills the list through LoadReportList, and Button_Click closes the dialog with a true
 * result.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// For selecting custom reports to be printed
    /// </summary>
    public partial class ReportSelectorView : ThemedWindow, INotifyPropertyChanged
	{
		/// <summary>
		/// A plain auto-property, so setting it raises no change notification and leaves IsModified
		/// alone.
		/// </summary>
		public object SelectedRow { get; set; }

		public ReportSelectorView()
		{
			InitializeComponent();

			DataContext = this;

			double zoomScale = FenvalixGlobal.ZoomScale;
			((FrameworkElement)Content).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
			Height *= zoomScale;
			Width *= zoomScale;
		}

		private bool isModified = false;
		public bool IsModified
		{
			get { return isModified; }
			set
			{
				if (value != isModified)
				{
					isModified = value;
					NotifyPropertyChanged("IsModified");
				}
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Notifying any other property sets IsModified, and the name check keeps the nested
		/// IsModified call from recursing.
		/// </summary>
		protected void NotifyPropertyChanged([CallerMemberName] String propertyName = "")
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));

				//If the IsModified property changed, we don't mark it modified
				if (propertyName != "IsModified")
					IsModified = true;
			}
		}

        public void LoadReportList(ObservableCollection<ReportsListItemModel> reportsList) 
        {
            // The collection is bound directly, so later additions or removals in it show up in
            // listBox1 without another call.
            this.listBox1.ItemsSource = reportsList; 
        }

        private void Button_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            DialogResult = true;
        }

    }
}
