/*
 * Hosts the modal dialog for creating a subject and drives its NewSubjectViewModel through one
 * lifetime. The constructor fills the view model's lists, presets the subject type and hands this
 * window over as dialog owner. Loaded asks the view model for a new subject, and ContentRendered
 * puts focus in that subject's Name1Box. Save and Cancel end the dialog through DialogResult, with
 * Escape routed to Cancel. Closing detaches the view model, resets its container registration and
 * stores the window size without zoom.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.ComponentModel;
using Fenvalix.Common.Ioc;
using Fenvalix.Common;
using DevExpress.Mvvm;
using System.Windows.Media;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using Fenvalix.MainApp.Properties;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for NewSubjectView.xaml
    /// </summary>
    public partial class NewSubjectView : ThemedWindow
    {
        /// <summary>
        /// Set once DialogResult has been assigned, so neither the save nor the cancel path assigns
        /// it again on a window that is already closing.
        /// </summary>
        private bool _closed = false;
        private double _zoomScale;

        public NewSubjectView(ESubjectType defaultSubjectType)
        {
            _zoomScale = 1;
            InitializeComponent();

            // PreviewKeyDown tunnels down from the window, so Escape reaches this handler before
            // any editor in the dialog can consume it; Window_Closing removes the handler.
            this.PreviewKeyDown += new KeyEventHandler(CloseOnEscape);

            //Redefine this every time the dialog is opened
            ((NewSubjectViewModel)this.DataContext).InitLists();

            ((NewSubjectViewModel)this.DataContext).SelectedSubjectType = (int)defaultSubjectType;
            
            ((NewSubjectViewModel)this.DataContext).DialogOwnerWindow = this;

            // Size settings are kept at zoom 1 and scaled here: with NewSubjHeight 400 and
            // ZoomScale 1.25 the window opens 500 high, and Window_Closing divides by the same
            // factor to store 400 again.
            _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
            this.Height = Settings.Default.NewSubjHeight * _zoomScale;
            this.Width = Settings.Default.NewSubjWidth * _zoomScale;
        }

        void CloseOnEscape(object sender, KeyEventArgs e)
        {
            if (e.Key == System.Windows.Input.Key.Escape)
            {
                this.cancelBtn1_Click(sender, e);
                e.Handled = true;
            }
        }

        private void saveBtn1_Click(object sender, RoutedEventArgs e)
        {
            // CanExecute is false when there is no subject or Name1 is null or empty, which is the
            // only case the warning below reports.
            if (((NewSubjectViewModel)this.DataContext).SaveNewSubjectCommand.CanExecute(null))
            {
                ((NewSubjectViewModel)this.DataContext).SaveNewSubjectCommand.Execute(null);
                if (!_closed)
                {
                    this._closed = true;
                    // Runs only after the save command has executed; assigning DialogResult ends a
                    // dialog shown with ShowDialog.
                    this.DialogResult = true;
                }
            }
            else 
            {
                MessageBox.Show("A name must be entered.", "Invalid Subject", MessageBoxButton.OK, MessageBoxImage.Warning);  
            }
        }

        private void cancelBtn1_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                this._closed = true;
                this.DialogResult = false;
            }
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            this.PreviewKeyDown -= CloseOnEscape;
            LogUtil.Log("New Subject View closed.", ELogPriority.Information);
            
            ((NewSubjectViewModel)this.DataContext).DialogOwnerWindow = null;
            // The owner is cleared first, while the DataContext is still set, so the dialog
            // service stops pointing at this closing window.
            this.DataContext = null;
            // Unregister and Register run as a pair, so the view model type stays registered for
            // the next dialog.
            SimpleIoc.Default.Unregister<NewSubjectViewModel>();
            SimpleIoc.Default.Register<NewSubjectViewModel>();
            
            Settings.Default.NewSubjHeight = this.Height / _zoomScale;
            Settings.Default.NewSubjWidth = this.Width / _zoomScale;
            Settings.Default.Save();
        }

        /// <summary>
        /// The constructor has already set SelectedSubjectType, so the subject loaded here carries
        /// the preset type.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ((NewSubjectViewModel)this.DataContext).GetSubject();
        }

        /// <summary>
        /// Loaded comes before ContentRendered, so SubjectModel is set by the time this reads it.
        /// The first visual child of subjectPanelControl is the ContentPresenter that shows the
        /// type's template, and FindName searches that template instance. A type outside the five
        /// below gets no focus.
        /// </summary>
        private void Window_ContentRendered(object sender, EventArgs e)
        {
            ESubjectType subjectType = (ESubjectType)((NewSubjectViewModel)this.DataContext).SubjectModel.SUBJECTTYPE;
            ContentPresenter presenter = VisualTreeHelper.GetChild(this.subjectPanelControl, 0) as ContentPresenter;
            if (subjectType == ESubjectType.Person)
            {
                (((DataTemplate)(this.Resources["PersonSubject"])).FindName("Name1Box", presenter as FrameworkElement as FrameworkElement) as TextEdit).Focus();
            }
            else if (subjectType == ESubjectType.Business)
            {
                (((DataTemplate)(this.Resources["BusinessSubject"])).FindName("Name1Box", presenter as FrameworkElement) as TextEdit).Focus();
            }
            else if (subjectType == ESubjectType.Building)
            {
                (((DataTemplate)(this.Resources["BuildingSubject"])).FindName("Name1Box", presenter as FrameworkElement) as TextEdit).Focus();
            }
            else if (subjectType == ESubjectType.Ship)
            {
                (((DataTemplate)(this.Resources["ShipSubject"])).FindName("Name1Box", presenter as FrameworkElement) as TextEdit).Focus();
            }
            else if (subjectType == ESubjectType.Artifact)
            {
                (((DataTemplate)(this.Resources["ArtifactSubject"])).FindName("Name1Box", presenter as FrameworkElement) as TextEdit).Focus();
            }
        }
    }
}
