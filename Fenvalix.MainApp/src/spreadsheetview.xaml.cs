/*
 * A user control that hosts a DevExpress spreadsheet with the same two-button dock, float and
 * close scheme as the other media views. Setting UseMode redraws the buttons. Button 1 sends
 * DockViewer or FloatViewer through the default Messenger and flips UseMode, and button 2 sends
 * HideViewer in each of the three modes. When the toolbar loads, its overflow area is hidden, and
 * the cell context menu is emptied before it appears.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Spreadsheet;
using DevExpress.Xpf.Spreadsheet;
using DevExpress.Xpf.Bars;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for spreadsheetView.xaml
    /// </summary>
    public partial class spreadsheetView : System.Windows.Controls.UserControl
    {
        #region Fields

        /// <summary>
        /// This is read by SetupUseMode and by both click handlers, and it is assigned only through
        /// the UseMode setter.
        /// </summary>
        private EMediaViewerUseModes _UseMode;
        private EMediaOwnerType _OwnerType;

        #endregion

        #region Properties
        public EMediaOwnerType OwnerType
        {
            get { return _OwnerType; }
            set
            {
                _OwnerType = value;
            }
        }

        /// <summary>
        /// Every assignment reruns SetupUseMode, so the icons and tooltips are always taken from
        /// the latest value.
        /// </summary>
        public EMediaViewerUseModes UseMode
        {
            get { return _UseMode; }
            set
            {
                _UseMode = value;
                SetupUseMode();
            }
        }

        #endregion

        public spreadsheetView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Here FloatWithDock shows the Dock image and dock tooltip, and Internal shows the Float
        /// ones. FloatWithoutDock collapses button 1, and nothing shown restores it.
        /// </summary>
        private void SetupUseMode()
        {
            switch (this._UseMode)

            {
                case EMediaViewerUseModes.FloatWithDock:
                    {
                        var img = commandButton1.Content as Image;
                        img.Source = Resources["Dock"] as System.Windows.Media.ImageSource;
                        commandButton1.ToolTip = "Dock the viewer back into the Information Record Editor window.";
                        commandButton1.InvalidateVisual();
                        commandButton2.ToolTip = "Close the media viewer.";
                        commandButton2.InvalidateVisual();
                        break;
                    }
                case EMediaViewerUseModes.Internal:
                    {
                        var img = commandButton1.Content as System.Windows.Controls.Image;
                        img.Source = Resources["Float"] as System.Windows.Media.ImageSource;
                        commandButton1.ToolTip = "Float viewer as a separate window.";
                        commandButton1.InvalidateVisual();
                        commandButton2.ToolTip = "Close the media viewer.";
                        commandButton2.InvalidateVisual();
                        break;
                    }
                case EMediaViewerUseModes.FloatWithoutDock:
                    {
                        commandButton1.Visibility = Visibility.Collapsed;
                        commandButton1.InvalidateVisual();
                        commandButton2.ToolTip = "Close the media viewer.";
                        commandButton2.InvalidateVisual();
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// FindName looks up a named part in the toolbar's template. If sender is not a ToolBar or
        /// the template has no OverflowGrid element, nothing changes.
        /// </summary>
        private void ToolBar_Loaded(object sender, RoutedEventArgs e)
        {
            if (sender is ToolBar toolBar)
            {
                // Identify the overflow menu.
                if (toolBar.Template.FindName("OverflowGrid", toolBar) is FrameworkElement overflowMenu)
                {
                        // Suppress the overflow menu by making it invisible.
                        overflowMenu.Visibility = Visibility.Collapsed;
                    
                }
            }
        }

        /// <summary>
        /// For example, FloatWithDock sends DockViewer and switches to Internal, and the setter
        /// then swaps the icon and tooltip. FloatWithoutDock does nothing, since its button is
        /// collapsed anyway.
        /// </summary>
        private void CommandButton1_Click(object sender, RoutedEventArgs e)
        {
            switch (this._UseMode)
            {
                case EMediaViewerUseModes.FloatWithDock:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.DockViewer });
                    this.UseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerUseModes.Internal:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.FloatViewer });
                    this.UseMode = EMediaViewerUseModes.FloatWithDock;
                    break;
                default: break;
            }
        }

        /// <summary>
        /// Each of the three modes sends the same HideViewer message tagged with OwnerType. Unlike
        /// the PDF view, nothing is closed first. Any other mode value sends nothing.
        /// </summary>
        private void CommandButton2_Click(object sender, RoutedEventArgs e)
        {
            switch (this._UseMode)
            {
                case EMediaViewerUseModes.FloatWithDock:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.HideViewer });
                    break;
                case EMediaViewerUseModes.Internal:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.HideViewer });
                    break;
                case EMediaViewerUseModes.FloatWithoutDock:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.HideViewer });
                    break;
                default: break;
            }
        }

        /// <summary>
        /// Clearing ItemLinks leaves the spreadsheet's context menu with no commands.
        /// </summary>
        private void spreadsheetCtrl_PopupMenuShowing(object sender, DevExpress.Xpf.Spreadsheet.Menu.PopupMenuShowingEventArgs e)
        {
            e.Menu.ItemLinks.Clear();
        }
    }
}
