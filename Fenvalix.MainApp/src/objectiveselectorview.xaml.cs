/*
 * Hosts a modal dialog for choosing objectives to link, backed by a view model taken from the
 * application locator. The constructor builds and configures the grid, subscribes to show-hidden
 * messages, scales the window and restores its saved size. Window_Loaded gives the tool panel the
 * view model and navigates to the objective list. Escape, Return and the buttons set DialogResult
 * once. Window_Closing reverses each subscription, cleans up and re-registers the view model, then
 * saves the unscaled size.
 */
using System;
using System.Windows;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm;
using Fenvalix.Common;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for ObjectiveSelectorView.xaml
    /// </summary>
    public partial class ObjectiveSelectorView : ThemedWindow
    {
        double _zoomScale = 1.0;
        public ObjectiveSelectorView()
        {
            InitializeComponent();

            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).ObjectiveSelectContext;

            LinkViewFrame.Content = (this.DataContext as ObjectiveSelectorViewModel).GetGridView();
            (LinkViewFrame.Content as MainGridView).MainGrid.View.ShowGroupPanel = false;

            (this.DataContext as ObjectiveSelectorViewModel).DialogOwnerWindow = this;
            (this.DataContext as ObjectiveSelectorViewModel).ShowGroupBy = false;
            (this.DataContext as ObjectiveSelectorViewModel).ShowToolBar = true;

            // This registration is paired with the Unregister in Window_Closing. The messenger
            // calls SetHiddenRows whenever a SetShowHiddenMessage is sent.
            Messenger.Default.Register<SetShowHiddenMessage>( this, SetHiddenRows );

            _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);
            this.PreviewKeyDown += new KeyEventHandler(CloseOnEscape);
            // The stored size is multiplied by the zoom factor: a saved width of 800 at zoom 1.5
            // opens at 1200, and closing saves 1200 / 1.5 = 800.
            this.Height = (double)Properties.Settings.Default.ObjSelectorHgt * _zoomScale;
            this.Width = (double)Properties.Settings.Default.ObjSelectorWidth * _zoomScale;
            ViewToolPanel.SearchRequested += (this.DataContext as ObjectiveSelectorViewModel).tb_SearchRequested;
        }

        /// <summary>
        /// Acts only on messages for the Objectives tab type. It refreshes only the view named
        /// ObjSelectorView, the one GetGridView registers, so the grid is filtered again under the
        /// new setting.
        /// </summary>
        private void SetHiddenRows(SetShowHiddenMessage msg)
        {
            if ( msg.ChildListType == EChildListTabType.Objectives )
            {
                foreach (var vvm in (this.DataContext as ObjectiveSelectorViewModel).SupportedViews)
                {
                    if ( String.Equals( vvm.ViewDisplay, "ObjSelectorView" ) )
                    {
                        (vvm.View as MainGridView).RefreshFilter(true);
                    }
                }
            }
        }

        private void Window_Closing( object sender, System.ComponentModel.CancelEventArgs e )
        {
            ViewToolPanel.SearchRequested -= (this.DataContext as ObjectiveSelectorViewModel).tb_SearchRequested;
            this.PreviewKeyDown -= new KeyEventHandler(CloseOnEscape);
            LogUtil.Log("Objective Selector View closed.", ELogPriority.Information);
            (this.DataContext as ObjectiveSelectorViewModel).DialogOwnerWindow = null;
            Messenger.Default.Unregister<SetShowHiddenMessage>( this, SetHiddenRows );
            (DataContext as ObjectiveSelectorViewModel).Cleanup();
            // Every step that reads the view model through DataContext has to come before this
            // line.
            DataContext = null;
            Fenvalix.Common.Ioc.SimpleIoc.Default.Unregister<ObjectiveSelectorViewModel>();
            Fenvalix.Common.Ioc.SimpleIoc.Default.Register<ObjectiveSelectorViewModel>();
            Fenvalix.MainApp.Properties.Settings.Default.ObjSelectorHgt = this.Height / _zoomScale;
            Fenvalix.MainApp.Properties.Settings.Default.ObjSelectorWidth = this.Width / _zoomScale;
            Fenvalix.MainApp.Properties.Settings.Default.Save();
         }

        /// <summary>
        /// The tool panel shares the window's view model, and the objective list is navigated to
        /// only once the window has loaded.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ViewToolPanel.DataContext = this.DataContext;
            (this.DataContext as ObjectiveSelectorViewModel).NavigateView();
        }

        /// <summary>
        /// Escape closes with a false result, and Return runs the same path as the link button.
        /// </summary>
        private void CloseOnEscape(object sender, KeyEventArgs e)
        {
            if ( e.Key == Key.Escape )
            {
                cancelBtn_Click(sender, e);
                e.Handled = true;
            }
            if (e.Key == Key.Return)
            {
                linkBtn_Click(sender, e);
                e.Handled = true;
            }
        }

        bool _closed;
        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if (_closed == false)
            {
                _closed = true;

                base.DialogResult = false;
            }
        }

        private void linkBtn_Click(object sender, RoutedEventArgs e)
        {
            // Any selection closes the window with a true result, whether or not the link command
            // could execute. An empty selection shows a warning and keeps the dialog open.
            if ((LinkViewFrame.Content as MainGridView).MainGrid.SelectedItems.Count > 0)
            {
                if ((this.DataContext as ObjectiveSelectorViewModel).LinkObjectiveCommand.CanExecute(null))
                {
                    (this.DataContext as ObjectiveSelectorViewModel).LinkObjectiveCommand.Execute(null);
                }

                if (_closed == false)
                {
                    _closed = true;
                    base.DialogResult = true;
                }
            }
            else
            {
                MessageBox.Show("No objectives have been selected.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning);
            }

        }

    }
}
