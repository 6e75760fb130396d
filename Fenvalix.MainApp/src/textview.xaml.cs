/*
 * A user control that hosts a DevExpress rich edit box as a text viewer with the same two command
 * buttons. Setting UseMode redraws the buttons. Button 1 sends DockViewer or FloatViewer through
 * the default Messenger and then flips UseMode, and button 2 sends HideViewer in each of the three
 * modes. The toolbar's overflow area is hidden on load and the context menu is emptied before it
 * shows. Unhandled exceptions from the editor are logged and announced as a plain string message.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using DevExpress.Xpf.RichEdit;
using DevExpress.Mvvm;
using DevExpress.XtraRichEdit;
using System;
using DevExpress.Xpf.Bars;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for textView.xaml
    /// </summary>
    public partial class textView : System.Windows.Controls.UserControl
    {
        #region Fields

        /// <summary>
        /// This is read by SetupUseMode and by both click handlers, and it is assigned only through
        /// the UseMode setter below.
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
        /// Every assignment reruns SetupUseMode, including one that repeats the current value.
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

        public textView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// FloatWithDock gives button 1 the Float image and float tooltip, and Internal gives it
        /// the Dock ones. FloatWithoutDock collapses button 1, and no case makes it visible again.
        /// In every case button 1's content must be an Image, or the image assignment throws.
        /// </summary>
        private void SetupUseMode()
        {
            switch (this._UseMode)

            {
                case EMediaViewerUseModes.FloatWithDock:
                    {
                        var img = commandButton1.Content as Image;
                        img.Source = Resources["Float"] as System.Windows.Media.ImageSource;
                        commandButton1.ToolTip = "Float viewer as a separate window.";
                        commandButton1.InvalidateVisual();
                        commandButton2.ToolTip = "Close the media viewer.";
                        commandButton2.InvalidateVisual();
                        break;
                    }
                case EMediaViewerUseModes.Internal:
                    {
                        var img = commandButton1.Content as System.Windows.Controls.Image;
                        img.Source = Resources["Dock"] as System.Windows.Media.ImageSource;
                        commandButton1.ToolTip = "Dock the viewer back into the Information Record Editor window.";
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
        /// FindName searches the toolbar's template for the named part. If sender is not a ToolBar
        /// or the part is missing, the overflow area is left as it is.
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
        /// For example, in Internal mode a click sends FloatViewer and then sets UseMode to
        /// FloatWithDock, which reruns SetupUseMode. Any other mode leaves both the state and the
        /// messages unchanged.
        /// </summary>
        private void CommandButton1_Click(object sender, RoutedEventArgs e)
        {
            switch (_UseMode)
            {
                case EMediaViewerUseModes.FloatWithDock:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.DockViewer });
                    UseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerUseModes.Internal:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.FloatViewer });
                    UseMode = EMediaViewerUseModes.FloatWithDock;
                    break;
            }
        }

        /// <summary>
        /// Each of the three modes sends HideViewer tagged with OwnerType, and the text is not
        /// closed first. Any other mode value sends nothing.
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
        /// Removing every item link leaves the editor's context menu empty.
        /// </summary>
        private void textViewBox_PopupMenuShowing(object sender, DevExpress.Xpf.RichEdit.PopupMenuShowingEventArgs e)
        {
            e.Menu.ItemLinks.Clear();
        }

        /// <summary>
        /// The logging and the message are marshalled to the application's UI dispatcher. Because
        /// Invoke is synchronous, the handler returns only after both have run.
        /// </summary>
        private void textViewBox_UnhandledException(object sender, RichEditUnhandledExceptionEventArgs e)
        {
            e.Handled = false;  // we didn't handle fully

            System.Windows.Application.Current.Dispatcher.Invoke(() =>
            {
                LogUtil.LogException(e.Exception);

                // This is sent as a bare string, so it reaches recipients registered for string
                // messages rather than the ErrorOccurredMessage used by the PDF view.
                string message = "ERROR IN THE TEXT VIEWER";
                Messenger.Default.Send<string>(message);

              }, System.Windows.Threading.DispatcherPriority.Normal);
        }
    }
}
