/*
 * A user control that wraps a DevExpress PDF viewer with two command buttons whose icon, tooltip
 * and action follow UseMode. Button 1 sends a DockViewer or FloatViewer message through the
 * default Messenger and then switches UseMode to the other mode, which reruns the button setup.
 * Button 2 sends HideViewer, and in the floating modes it first closes the document. Initialize
 * records the path and configures the viewer, and viewer exceptions are forwarded as
 * ErrorOccurredMessage. OwnerType is copied into each message's EditorType.
 */
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using DevExpress.Mvvm;
using DevExpress.Xpf.DocumentViewer;
using DevExpress.Xpf.PdfViewer;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for pdfView.xaml
    /// </summary>
    public partial class pdfView : System.Windows.Controls.UserControl
    {
        #region Fields

        /// <summary>
        /// This field decides both how SetupUseMode draws the buttons and what each click does. In
        /// the shown code it is only assigned through the UseMode setter.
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

        #endregion // Properties

        public pdfView()
        {
            LogUtil.Log("pdfView being Constructed.");

            InitializeComponent();
        }

        private string _filePath = "";
        /// <summary>
        /// This does not open the file itself. It records the path, hides the attachments panel and
        /// sets the zoom to fit the page width.
        /// </summary>
        public void Initialize(string filepath)
        {
            _filePath = filepath;
            pdfviewer1.AttachmentsViewerSettings = new PdfAttachmentsViewerSettings { HideAttachmentsViewer = true };
            pdfviewer1.ZoomMode = DevExpress.Xpf.DocumentViewer.ZoomMode.FitToWidth;
        }

        /// <summary>
        /// FloatWithDock gives button 1 the Float image and float tooltip, and Internal gives it
        /// the Dock ones. FloatWithoutDock collapses button 1, and no case makes it visible again,
        /// so it stays hidden after that mode has been set.
        /// </summary>
        private void SetupUseMode()
        {
            switch (_UseMode)

            {
                case EMediaViewerUseModes.FloatWithDock:
                    {
                        // This assumes button 1's content is an Image; any other content makes img
                        // null, and the next line then throws.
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

        #region Cleanup
        public void Cleanup()
        {
        }
        #endregion

        /// <summary>
        /// For example, in Internal mode a click sends FloatViewer and then sets UseMode to
        /// FloatWithDock. FloatWithoutDock and any other value fall through the switch without
        /// doing anything.
        /// </summary>
        private void CommandButton1_Click(object sender, RoutedEventArgs e)
        {
            switch (_UseMode)
            {
                case EMediaViewerUseModes.FloatWithDock:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.DockViewer });
                    this.UseMode = EMediaViewerUseModes.Internal;
                    break;
                case EMediaViewerUseModes.Internal:
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.FloatViewer });
                    this.UseMode = EMediaViewerUseModes.FloatWithDock;
                    break;
            }
        }

        private void CommandButton2_Click(object sender, RoutedEventArgs e)
        {
            switch (this._UseMode)
            {
                case EMediaViewerUseModes.FloatWithDock:
                case EMediaViewerUseModes.FloatWithoutDock:
                    // Only in the floating modes is the document closed here before the viewer is
                    // asked to close; the docked case sends the message alone.
                    pdfviewer1.CloseDocumentCommand.Execute(null);
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.HideViewer });
                    break;
                case EMediaViewerUseModes.Internal:
                    {
                        Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.OwnerType, ViewerAction = EViewerActions.HideViewer });
                    }
                    break;
                default: break;
            }
        }

        /// <summary>
        /// The sender and the arguments are passed on unchanged inside an ErrorOccurredMessage, so
        /// the error is handled by whoever registers for that message rather than here.
        /// </summary>
        private void pdfviewer1_ExceptionMessage(object sender, ExceptionMessageEventArgs e)
        {
            var m = new ErrorOccurredMessage() { Sender = sender, ErrorArgs = e };

            #region MessengerHelper delegate handler

            Messenger.Default.Send(m);

            #endregion
        }

    }
}
