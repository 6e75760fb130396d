/*
 * Shows a dialog where the user picks subjects to link in a given link mode, backed by a view
 * model fetched from the IoC container under a key built from that mode. When asked, the
 * constructor first cleans up and unregisters earlier view models stored under the same key. It
 * then wires the view model to the grid view, toolbar search, zoom scaling and saved window size.
 * Closing detaches the search handler and owner window, clears the view model and saves the size
 * without zoom.
 */
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using System.Collections.Generic;
using System.Windows.Media;
using System.Windows.Automation;
using System.Windows.Automation.Peers;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for SubjectSelectorView.xaml
    /// </summary>
    public partial class SubjectSelectorView
    {
        private ESubjectType _SubjectType = ESubjectType.None;

        public ESubjectType SubjectType
        {
            get { return _SubjectType; }
            // The view model is updated only when a DataContext exists: Person turns the custom
            // tooltip on, and any other type turns it off.
            set { _SubjectType = value;
                if (DataContext != null)
                {
                    ((Fenvalix.MainApp.SubjectSelectorViewModel)DataContext).SubjectType = _SubjectType;
                    if (_SubjectType == ESubjectType.Person)
                    {
                        ((SubjectSelectorViewModel)DataContext).ShowCustomToolTip = true;
                    }
                    else
                        ((SubjectSelectorViewModel)DataContext).ShowCustomToolTip = false;
                }
            }
        }

        /// <summary>
        /// Stops the link and cancel buttons from setting DialogResult more than once; linking
        /// resets it when it cannot go ahead, so the user can try again.
        /// </summary>
        bool _closed = false;
        /// <summary>
        /// Saved window sizes are stored without zoom: they are multiplied by this on open and
        /// divided by it on close.
        /// </summary>
        double _zoomScale = 1.0;
        string vmKey;

        public SubjectSelectorView(ELinkMode linkMode, bool resetVM, long? researchObjectiveID = null)
        {   InitializeComponent();

            // For example, ELinkMode.DocumentSubject gives "KeyDocumentSubject", so each link mode
            // has its own view model instance.
            vmKey = ("Key" + linkMode.ToString());

            // Clean up lingering VM instances
            if(resetVM)
            {   SubjectSelectorViewModel vm;
                List<SubjectSelectorViewModel> vmList;
                int i;

                vmList = SimpleIoc.Default.GetAllCreatedInstances<SubjectSelectorViewModel>().ToList();
                // Walks backwards over a copied list, so unregistering does not change the
                // collection being iterated; only instances whose KeyName matches this mode are
                // cleaned up.
                for ( i = vmList.Count -1; i >= 0; i--)
                {   vm = vmList[i];
                    if(vm.KeyName == vmKey)
                    {   vm.Cleanup();
                        SimpleIoc.Default.Unregister<SubjectSelectorViewModel>(vm);
                        vmList[i] = null;
                    }
                }
            }

            // KeyName is set next so a later reset loop can match this instance.
            DataContext = SimpleIoc.Default.GetInstance<SubjectSelectorViewModel>(vmKey);
            ((SubjectSelectorViewModel)DataContext).KeyName = vmKey;

            // The grid view has to be in the frame before the cast of LinkViewFrame.Content to
            // MainGridView below.
            LinkViewFrame.Content = ((SubjectSelectorViewModel)DataContext).GetGridView();
            ((SubjectSelectorViewModel)DataContext).Initialize();
            ((SubjectSelectorViewModel)DataContext).LinkMode = linkMode;

            // Assigns only on a change; a null ID replaces a non-null one, while null against null
            // assigns nothing.
            if( ((SubjectSelectorViewModel)DataContext).ResearchObjectiveID != researchObjectiveID)
            {   ((SubjectSelectorViewModel)DataContext).ResearchObjectiveID = researchObjectiveID;}

            ((SubjectSelectorViewModel)DataContext).DialogOwnerWindow = this;
            ((SubjectSelectorViewModel)DataContext).ShowGroupBy = false;
            ((SubjectSelectorViewModel)DataContext).ShowToolBar = true;
            ((SubjectSelectorViewModel)DataContext).ShowCustomToolTip = true;

            ((DevExpress.Xpf.Grid.TableView)((MainGridView)LinkViewFrame.Content).MainGrid.View).ShowGroupPanel = false;

            // For example, a zoom of 1.25 scales the content and, below, the window size by 1.25.
            _zoomScale = ((App)System.Windows.Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new System.Windows.Media.ScaleTransform(_zoomScale, _zoomScale);

            switch (linkMode)
            {   case ELinkMode.DocumentSubject:
                    Title = "Select subject to link to document";
                    break;

                case ELinkMode.ToRO:
                case ELinkMode.ToROStatus:
                    Title = "Select subject to link to research objective";
                    break;

                default: break;
            }

            // For example, a saved height of 600 at zoom 1.25 opens the window at 750.
            Height = Properties.Settings.Default.LinkViewerHeight * _zoomScale;
            Width = Properties.Settings.Default.LinkViewerWidth * _zoomScale;

            // Toolbar search handler is search requested and search options applied
            // Will call workers search routine
            ViewToolPanel.SearchRequested += ((SubjectSelectorViewModel)DataContext).tb_SearchRequested;
        }

        /// <summary>
        /// DataContext is set to null below, so a second call to Closing returns at once.
        /// </summary>
        void Window_Closing(object sender, CancelEventArgs e)
        {   if (DataContext == null)
            { return; }

            ViewToolPanel.SearchRequested -= ((SubjectSelectorViewModel)DataContext).tb_SearchRequested;
            ((SubjectSelectorViewModel)DataContext).DialogOwnerWindow = null;
            ((SubjectSelectorViewModel)DataContext).LimitedClear();
            DataContext = null;

            // Dividing reverses the zoom, so 750 at 1.25 is saved again as 600.
            Properties.Settings.Default.LinkViewerHeight = Height / _zoomScale;
            Properties.Settings.Default.LinkViewerWidth = Width / _zoomScale;
            Properties.Settings.Default.Save();
        }

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The toolbar shares the window's view model once the window has loaded.
            ViewToolPanel.DataContext = DataContext;
        }

        void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if(!_closed)
            {
                _closed = true;
                DialogResult = false;
            }
        }

        private void linkBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {   _closed = true;

                if (((MainGridView)LinkViewFrame.Content).MainGrid.SelectedItems.Count > 0)
                { if ( ((SubjectSelectorViewModel)DataContext).LinkSubjectsCommand.CanExecute(null))
                    { ((SubjectSelectorViewModel)DataContext).LinkSubjectsCommand.Execute(null);

                      // DialogResult is set only if the window is still active after the command
                      // runs.
                      if(this.IsActive)
                        DialogResult = true;
                    }
                    else
                        _closed = false;
                }
                else
                {   _closed = false;

                    // _closed has already been reset above, so the user can select subjects and
                    // press link again.
                    MessageBox.Show("No subjects have been selected.", "Invalid Selection", MessageBoxButton.OK, MessageBoxImage.Warning);
                }
            }
        }
    }
}
