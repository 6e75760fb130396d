/*
 * Runs a modal dialog for picking documents in a grid and linking them. The constructor takes the
 * shared view model from the application's locator, puts that view model's grid view in the frame,
 * configures it, and wires up the search and keyboard handlers. Window_Loaded gives the same view
 * model to the tool panel. The link and cancel paths set DialogResult once. Window_Closing undoes
 * the wiring, cleans up the view model, re-registers its type with the container and saves the
 * window size without the zoom factor.
 */
using System.Windows;
using DevExpress.Xpf.Core;
using Fenvalix.Common;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    public partial class DocumentSelectorView : ThemedWindow
    {
        /// <summary>
        /// The value is stored locally and forwarded to the view model only while a DataContext
        /// exists. After Window_Closing clears DataContext, setting this changes only the field.
        /// </summary>
        public EChildListTabType SubjTabType
        {
            get { return _SubjTabType; }
            set
            {
                _SubjTabType = value;
                if ( DataContext != null )
                {
                    (DataContext as DocumentSelectorViewModel).SubjTabType = _SubjTabType;
                }
            }
        }
        EChildListTabType _SubjTabType;
        EEditorContext _EditorContext;
        double _zoomScale = 1.0;
        public DocumentSelectorView(
                EEditorContext editorContext )
        {
            InitializeComponent();

            _EditorContext = editorContext;

            this.DataContext = ((ViewModelLocator)Application.Current.Resources["Locator"]).DocumentSelectorContext;

            // The frame holds the MainGridView built by the view model, and the casts below and in
            // linkBtn_Click rely on that type.
            LinkViewFrame.Content = (this.DataContext as DocumentSelectorViewModel).GetGridView();
            (LinkViewFrame.Content as MainGridView).MainGrid.View.ShowGroupPanel = false;

            (this.DataContext as DocumentSelectorViewModel).RegisterEvents();
            (this.DataContext as DocumentSelectorViewModel).EditorContext = _EditorContext;
            (this.DataContext as DocumentSelectorViewModel).DialogOwnerWindow = this;
            (this.DataContext as DocumentSelectorViewModel).ShowGroupBy = false;
            (this.DataContext as DocumentSelectorViewModel).ShowToolBar = true;
            this.PreviewKeyDown += new KeyEventHandler(CloseOnEscape);
            // Saved sizes are unscaled, so they are multiplied here and divided back on close.
            // With zoom 1.25 and a stored height of 600, the window opens at 750, and closing at
            // 750 saves 600 again.
            _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);
            this.Height = (double)Properties.Settings.Default.DocSelectorHgt * _zoomScale;
            this.Width = (double)Properties.Settings.Default.DocSelectorWidth * _zoomScale;
            // This subscription is removed in Window_Closing using the same view-model method.
            ViewToolPanel.SearchRequested += (this.DataContext as DocumentSelectorViewModel).tb_SearchRequested;
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            ViewToolPanel.SearchRequested -= (this.DataContext as DocumentSelectorViewModel).tb_SearchRequested;
            // Removing a newly created delegate works because delegates for the same method on the
            // same instance compare equal.
            this.PreviewKeyDown -= new KeyEventHandler(CloseOnEscape);
            LogUtil.Log("Document Selector View Closed.", ELogPriority.Information);
            (this.DataContext as DocumentSelectorViewModel).DialogOwnerWindow = null;

            (DataContext as DocumentSelectorViewModel).Cleanup();
            DataContext = null;
            // The view-model type is unregistered and then registered again with the container,
            // after Cleanup has run and DataContext has been cleared.
            Fenvalix.Common.Ioc.SimpleIoc.Default.Unregister<DocumentSelectorViewModel>();
            Fenvalix.Common.Ioc.SimpleIoc.Default.Register<DocumentSelectorViewModel>();
            Fenvalix.MainApp.Properties.Settings.Default.DocSelectorHgt = this.Height / _zoomScale;
            Fenvalix.MainApp.Properties.Settings.Default.DocSelectorWidth = this.Width / _zoomScale;
            Fenvalix.MainApp.Properties.Settings.Default.Save();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ViewToolPanel.DataContext = this.DataContext;
        }

        /// <summary>
        /// Escape takes the cancel path and Return takes the link path. Both mark the key handled
        /// so it is not processed further.
        /// </summary>
        private void CloseOnEscape( object sender, KeyEventArgs e )
        {
            if ( e.Key == Key.Escape )
            {
                cancelBtn_Click( sender, e );
                e.Handled = true;
            }
            if ( e.Key == Key.Return )
            {
                linkBtn_Click( sender, e );
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// Ensures DialogResult is set at most once, whichever of Escape, Return or the buttons
        /// comes first.
        /// </summary>
        bool _closed;
        private void cancelBtn_Click( object sender, RoutedEventArgs e )
        {
            if ( _closed == false )
            {
                _closed = true;

                base.DialogResult = false;
            }
        }

        private void linkBtn_Click( object sender, RoutedEventArgs e )
        {
            // With rows selected, the window closes with a true result only if the link command
            // can execute and has run; otherwise it stays open. With no rows selected, a warning
            // is shown instead.
            if ( (LinkViewFrame.Content as MainGridView).MainGrid.SelectedItems.Count > 0 )
            {
                if ( (this.DataContext as DocumentSelectorViewModel).LinkDocumentCommand.CanExecute( null ) )
                {
                    (this.DataContext as DocumentSelectorViewModel).LinkDocumentCommand.Execute( null );

                    if ( _closed == false )
                    {
                        _closed = true;
                        base.DialogResult = true;
                    }
                }
            }
            else
            {
                MessageBox.Show( "No subjects have been selected.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning );
            }

        }

   }
}
