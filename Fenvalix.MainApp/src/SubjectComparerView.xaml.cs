/*
 * A themed window, scaled by the application zoom factor, lets the user pick subjects and returns
 * their IDs when closed through a merge. The constructor passes the subject list and the window
 * itself to the view model in DataContext. CloseWithMerger reads that view model's selection. On
 * closing, the size is written back to settings divided by the zoom. ShuttingDown unregisters the
 * messenger handler and re-registers the view model type.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.MainApp.Properties;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for SubjectComparerView.xaml
    /// </summary>
    public partial class SubjectComparerView : ThemedWindow
    {
        /// <summary>
        /// Filled only by CloseWithMerger, so callers read it after the dialog returns true.
        /// </summary>
        public List<Int64> SelectedSubjectIDs = new List<Int64>();
        double _zoomScale;

        public SubjectComparerView(List<SubjListItemModel> Subjects)
        {
            InitializeComponent();

            _zoomScale = ((App)App.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
            // Settings hold the unscaled size, which is multiplied here and divided back on
            // closing; e.g. a stored 600 at zoom 1.5 opens 900 tall.
            Height = Settings.Default.SubjectComparerHeight * _zoomScale;
            Width = Settings.Default.SubjectComparerWidth * _zoomScale;
            (DataContext as SubjectComparerViewModel).SubjectList = Subjects;
            (DataContext as SubjectComparerViewModel).ComparerView = this;
        }

        public void CloseWithMerger()
        {
            // Merging needs at least two selected subjects; with one or none the window stays open
            // and SelectedSubjectIDs stays empty.
            if ((DataContext as SubjectComparerViewModel).SelectedSubjects != null && (DataContext as SubjectComparerViewModel).SelectedSubjects.Count > 1)
            {
                foreach (var item in (DataContext as SubjectComparerViewModel).SelectedSubjects)
                {
                    SelectedSubjectIDs.Add((item as SubjectItem).SubjectID);
                }

                DialogResult = true;
                Close();
            }
        }

        /// <summary>
        /// Message action handler.
        /// </summary>
        /// <param name="msg">String message sent through the messenger.</param>
        void MsgMonitor(string msg)
        {
            if (msg == "APPLICATION CLOSING")
            {
                Close();
                ShuttingDown();
            }
        }
        private void ThemedWindow_Closing(object sender, CancelEventArgs e)
        {
            Settings.Default.SubjectComparerHeight = Height / _zoomScale;
            Settings.Default.SubjectComparerWidth = Width / _zoomScale;
        }

        public void ShuttingDown()
        {
            Messenger.Default.Unregister<string>(this, action => MsgMonitor(action));

            if (DataContext != null)
            {
                (DataContext as SubjectComparerViewModel).Cleanup();
                DataContext = null;
                // Replaces the registration of the view model that was just cleaned up and
                // detached from this window.
                SimpleIoc.Default.Unregister<SubjectComparerViewModel>();
                SimpleIoc.Default.Register<SubjectComparerViewModel>();
            }
        }

        private void ThemedWindow_Loaded(object sender, RoutedEventArgs e)
        {
            var MinD = (DataContext as SubjectComparerViewModel).MinDate ?? DateTime.MaxValue;
            var MaxD = (DataContext as SubjectComparerViewModel).MaxDate ?? DateTime.MinValue;

            // Years below 1000 or above 2200 count as missing and lead to the 300-year fallback
            // range.
            if (MinD.Year < 1000)
                MinD = DateTime.MaxValue;
            if (MaxD.Year > 2200)
                MaxD = DateTime.MinValue;

            if (MinD != DateTime.MaxValue && MaxD != DateTime.MinValue)
            {
                // Pads the known range by 25 years on each side, e.g. 1900–1950 is fitted as
                // 1875–1975.
                MinD = MinD.AddYears(-25);
                MaxD = MaxD.AddYears(25);

                timeLine.timelineGantt.View.FitRangeToWidth(MinD, MaxD);
            }
            else
            {
                timeLine.timelineGantt.View.FitRangeToWidth(DateTime.Now.AddYears(-300), DateTime.Now);
            }

            // Clears the main window's busy indicator and the cursor override once the timeline
            // range is set.
            Messenger.Default.Send(new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true });
            Mouse.OverrideCursor = null;
        }
    }
}
