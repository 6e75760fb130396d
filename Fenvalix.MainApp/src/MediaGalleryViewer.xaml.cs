/*
 * Shows a window that lists the media files attached to one record in a gallery and opens a chosen
 * file either in a popup viewer inside the window or in the system's default application. The
 * constructor scales the window by the app zoom, restores its saved size and asks the view model
 * to load the items. A gallery click then goes through ShowMediaItem, which picks a viewer by
 * media type and user preference. The image, PDF, spreadsheet and text viewers are created on
 * first use, reused across items and tracked through _CurrentViewerType, so ClearCurrentViewer can
 * unload the right one before the next item loads. Closing the popup or the window releases the
 * viewers' inner controls, and closing the window also saves its size divided by the zoom scale.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.IO;
using System.Media;

using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using Fenvalix.Common;
using Fenvalix.DataAccess;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for MediaGalleryViewer.xaml
    /// </summary>
    public partial class MediaGalleryViewer : ThemedWindow
    {
        /// <summary>
        /// Each viewer field is created on first use by its ShowItemIn method and reused for later
        /// items until CloseImageViewPopup sets it back to null.
        /// </summary>
        private GalleryImageViewer _imageViewer;
        private pdfView _pdfViewer;
        private spreadsheetView _spreadsheetViewer;
        private textView _textViewer;
        /// <summary>
        /// Holds the result of SetupMediaCollection from the constructor; when false, no
        /// MediaViewerView is created.
        /// </summary>
        public bool HasRecords;
        public MediaViewerView _FenvalixMediaViewer;
        /// <summary>
        /// App-wide zoom factor captured at construction; the window size is multiplied by it on
        /// open and divided by it on close, so the saved sizes stay unscaled.
        /// </summary>
        private double _zoomScale = 1;
        /// <summary>
        /// Records which viewer currently fills the popup; ClearCurrentViewer and the Next/Prior
        /// commands switch on it to pick whose document to unload and whose Tag to read.
        /// </summary>
        private EMediaViewTypes _CurrentViewerType = EMediaViewTypes.None;
        /// <summary>
        /// Static so the class handler is registered once per process, because a class handler
        /// registered through EventManager applies to every GalleryItemControl in the app.
        /// </summary>
        private static bool _toolTipHandlerRegistered;

        /// <summary>
        /// Receives ToolTipOpening for every GalleryItemControl in the process and forwards it to
        /// the MediaGalleryViewer window that hosts that control, so each open gallery handles only
        /// its own items and controls in other windows are ignored.
        /// </summary>
        private static void SuperTip_ToolTipOpeningShared(object sender, ToolTipEventArgs e)
        {
            if (sender is DependencyObject d && Window.GetWindow(d) is MediaGalleryViewer viewer)
                viewer.SuperTip_ToolTipOpening(sender, e);
        }

        /// <summary>
        /// Initialize an instance of MediaViewer with a specific media owner.
        /// </summary>
        public MediaGalleryViewer(long recID, EDataRecordTypes tabType)
        {
            InitializeComponent();

            // add a common event handler for the gallery item ToolTipOpening once only
            if (!_toolTipHandlerRegistered)
            {
                EventManager.RegisterClassHandler(typeof(GalleryItemControl), FrameworkElement.ToolTipOpeningEvent,
                    new ToolTipEventHandler(SuperTip_ToolTipOpeningShared));
                _toolTipHandlerRegistered = true;
            }

            // With a ZoomScale of 1.25 and a saved height of 600, the content is scaled by 1.25
            // and the window opens 750 high.
            _zoomScale = ((App)Application.Current).ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);

            // open up based on last persisted viewer size
            this.Height = Fenvalix.MainApp.Properties.Settings.Default.MediaGalleryHeight * _zoomScale;
            this.Width = Fenvalix.MainApp.Properties.Settings.Default.MediaGalleryWidth * _zoomScale;

            // fill-up gallery with data from ObjectMedia table
            HasRecords = ((MediaGalleryViewModel)this.DataContext).SetupMediaCollection(recID, tabType);

            // only create if there is data to open
            if (HasRecords)
                _FenvalixMediaViewer = new MediaViewerView(EMediaOwnerType.ObjectMedia);
        }

        // clicking on me will move the clicked item to the main gallery panel
        private void GalleryMenu_ItemClick(object sender, GalleryItemEventArgs e)
        {
            // The position of the clicked item within the menu's first group is used as a group
            // index in the main gallery, so menu item n scrolls to group n.
            int itemIndex = this.galleryMenu.Gallery.Groups[0].Items.IndexOf(e.Item);
            this.gallery.ScrollToGroupByIndex(itemIndex);
        }

        private void bntCloseImageViewer_Click(object sender, RoutedEventArgs e)
        {
            // hide the media view popup
            CloseImageViewPopup();
        }

        /// <summary>
        /// Removes the blur, hides the popup and drops every viewer, so the next item shown in the
        /// popup gets a newly built viewer.
        /// </summary>
        private void CloseImageViewPopup()
        {
            this.mainView.Effect = null;
            this.imageViewPopup.Visibility = Visibility.Collapsed;

            // clear and release all viewers so that file locks can be released
            ReleaseViewers();

            // Nulling after ReleaseViewers makes the lazy creation in each ShowItemIn method build
            // a new control, because the released viewers have lost their inner document controls.
            _imageViewer = null;
            _pdfViewer = null;
            _spreadsheetViewer = null;
            _textViewer = null;
        }

        // clicking on me will open image viewer
        private void Gallery_ItemClick(object sender, GalleryItemEventArgs e)
        {
            ShowMediaItem(e.Item);
        }
        private void OpenExternalSystemViewer(GalleryItem item, EMediaType mediaType)
        {
            ((MediaGalleryViewModel)this.DataContext).DisplayExternalSystemView(item, mediaType);
            // The popup is closed because the file is handed to an outside application instead of
            // being shown here.
            CloseImageViewPopup();
        }
        /// <summary>
        /// Dispatch order: video goes outside before any file check, a missing file shows a
        /// message, the four known types use the built-in viewer unless the view model prefers the
        /// system viewer, and any other type goes outside.
        /// </summary>
        private void ShowMediaItem(GalleryItem item)
        {
            string filePath = ((GalleryItemModel)item.Caption).FilePath;
            EMediaType mediaType = ((MediaGalleryViewModel)this.DataContext).GetMediaType(filePath);

            // unload current viewers
            ClearCurrentViewer();

            if (mediaType == EMediaType.Video)
            {
                OpenExternalSystemViewer(item, mediaType);
                return;
            }

            // Checked only for non-video types, because the built-in viewers need the file on
            // disk.
            if (File.Exists(filePath))
            {
                // viewer titlebar will show current filename
                this.imageViewerTitle.Text = ((GalleryItemModel)item.Caption).Caption;

                switch (mediaType)
                {
                    case EMediaType.Picture:
                        if (((MediaGalleryViewModel)this.DataContext).UseSystemDefaultViewer(EMediaType.Picture))
                        {
                            OpenExternalSystemViewer(item, EMediaType.Picture);
                            return;
                        }
                        ShowItemInImageViewer(item);
                        break;
                    case EMediaType.PDF:
                        if (((MediaGalleryViewModel)this.DataContext).UseSystemDefaultViewer(EMediaType.PDF))
                        {
                            OpenExternalSystemViewer(item, EMediaType.PDF);
                            return;
                        }
                        ShowItemInPdfViewer(item);
                        break;
                    case EMediaType.Text:
                        if (((MediaGalleryViewModel)this.DataContext).UseSystemDefaultViewer(EMediaType.Text))
                        {
                            OpenExternalSystemViewer(item, EMediaType.Text);
                            return;
                        }
                        ShowItemInTextViewer(item);
                        break;
                    case EMediaType.EXCEL:
                        if (((MediaGalleryViewModel)this.DataContext).UseSystemDefaultViewer(EMediaType.EXCEL))
                        {
                            OpenExternalSystemViewer(item, EMediaType.EXCEL);
                            return;
                        }
                        ShowItemInSpreadsheetViewer(item);
                        break;
                    default:
                        // Unknown types open externally and the popup stays hidden.
                        OpenExternalSystemViewer(item, mediaType);
                        return;
                }

                // show the viewer
                this.mainView.Effect = new System.Windows.Media.Effects.BlurEffect { Radius = 3 };
                // Reached only after one of the four built-in viewers has loaded, since every
                // external branch returns first.
                this.imageViewPopup.Visibility = Visibility.Visible;
            }
            else
            {
                DXMessageBox.Show(String.Format("Missing file: {0}", ((GalleryItemModel)item.Caption).FilePath), "File Not Found");
                // Closing here also releases the viewers left from the previous item, whose
                // document ClearCurrentViewer has already unloaded.
                CloseImageViewPopup();
            }
        }
        private void ShowItemInImageViewer(GalleryItem item)
        {
            if (_imageViewer == null)
                _imageViewer = new GalleryImageViewer();
            MediaViewerFrame.Content = _imageViewer;

            // The Uri is built with UriKind.Absolute, so a relative FilePath throws here.
            _imageViewer.ImageSource = new BitmapImage(new Uri(((GalleryItemModel)item.Caption).FilePath, UriKind.Absolute));
            // Tag holds the shown GalleryItem; ControlPanel_CommandClick reads it back to find the
            // next or prior item, and the other viewers store it the same way.
            _imageViewer.Tag = item;
            // Each item starts unrotated, even when the reused viewer was rotated for the previous
            // image.
            _imageViewer.Rotation = Rotation.Rotate0;
            // One-shot subscription: the handler refits once layout has given the viewport real
            // dimensions, then unsubscribes itself.
            _imageViewer.LayoutUpdated += imageViewer_LayoutUpdated;

            FitImageInViewport();

            _CurrentViewerType = EMediaViewTypes.ImageViewer;
        }
        private void ShowItemInPdfViewer(GalleryItem item)
        {
            if (_pdfViewer == null)
                _pdfViewer = new pdfView();
            MediaViewerFrame.Content = _pdfViewer;

            _pdfViewer.pdfviewer1.OpenDocument(((GalleryItemModel)item.Caption).FilePath);
            _pdfViewer.Initialize(((GalleryItemModel)item.Caption).FilePath);
            _pdfViewer.Tag = item;

            _CurrentViewerType = EMediaViewTypes.PdfViewer;
        }
        private void ShowItemInSpreadsheetViewer(GalleryItem item)
        {
            if (_spreadsheetViewer == null)
                _spreadsheetViewer = new spreadsheetView();
            MediaViewerFrame.Content = _spreadsheetViewer;

            _spreadsheetViewer.spreadsheetCtrl.LoadDocument(((GalleryItemModel)item.Caption).FilePath);
            _spreadsheetViewer.Tag = item;

            _CurrentViewerType = EMediaViewTypes.SpreadsheetViewer;
        }
        private void ShowItemInTextViewer(GalleryItem item)
        {
            if (_textViewer == null)
                _textViewer = new textView();
            MediaViewerFrame.Content = _textViewer;

            // The handler is removed before adding so a reused textView holds a single subscription.
            _textViewer.textViewBox.InvalidFormatException -= TextViewBox_InvalidFormatException;
            _textViewer.textViewBox.InvalidFormatException += TextViewBox_InvalidFormatException;
            _textViewer.Tag = item;
            // The handler is subscribed before loading, so a format error raised during
            // LoadDocument reaches it.
            _textViewer.textViewBox.LoadDocument(((GalleryItemModel)item.Caption).FilePath);

            _CurrentViewerType = EMediaViewTypes.TextViewer;
        }
        private void TextViewBox_InvalidFormatException(object sender, DevExpress.XtraRichEdit.RichEditInvalidFormatExceptionEventArgs e)
        {
            // The work is queued on the dispatcher instead of running inside the event, so the
            // text control is closed and disposed only after it has finished raising the event.
            Application.Current.Dispatcher.InvokeAsync(() =>
            {
                LogUtil.LogException(e.Exception);

                DXMessageBox.Show("This file does not have a format Fenvalix recognizes.  Attempting with system default application.", "Invalid Format");
                // The item is read from Tag before CloseImageViewPopup nulls _textViewer; a null
                // item is passed on as it is.
                GalleryItem item = this._textViewer != null ? (GalleryItem)this._textViewer.Tag : null;
                this.CloseImageViewPopup();
                this.OpenExternalSystemViewer(item, EMediaType.Text);
            },
            System.Windows.Threading.DispatcherPriority.Normal);
        }
        /// <summary>
        /// Unloads only the document of the viewer recorded in _CurrentViewerType and keeps the
        /// control for reuse; the image viewer needs nothing here because its ImageSource is simply
        /// replaced.
        /// </summary>
        private void ClearCurrentViewer()
        {
            switch (_CurrentViewerType)
            {
                case EMediaViewTypes.None:

                    break;

                case EMediaViewTypes.ImageViewer:

                    break;

                case EMediaViewTypes.PdfViewer:

                    // release the current File lock, so that the Gallery can be reloaded as needed
                    if (_pdfViewer != null)
                        _pdfViewer.pdfviewer1.CloseDocumentCommand.Execute(null);
                    break;

                case EMediaViewTypes.TextViewer:

                    // Replacing the loaded document with a new empty one lets go of the previous
                    // file; this is skipped while the control is not loaded.
                    if (_textViewer != null && _textViewer.textViewBox.IsLoaded)
                        _textViewer.textViewBox.CreateNewDocument(false);
                    break;

                case EMediaViewTypes.SpreadsheetViewer:

                    // release the current File lock, so that the Gallery can be reloaded as needed
                    if (_spreadsheetViewer != null && _spreadsheetViewer.spreadsheetCtrl.IsLoaded)
                        _spreadsheetViewer.spreadsheetCtrl.CreateNewDocument();
                    break;
            }
        }
        /// <summary>
        /// Walks every integer from 0 up to the value of SpreadsheetViewer and releases the viewer
        /// matching each case; the image viewer is simply dropped, while the other viewer objects
        /// stay set with their inner controls disposed or nulled.
        /// </summary>
        private void ReleaseViewers()
        {
            // dispose all viewers so that File locks can be released
            for (int count = 0; count <= (int)EMediaViewTypes.SpreadsheetViewer; ++count)
            {
                switch ((EMediaViewTypes)count)
                {
                    case EMediaViewTypes.ImageViewer:
                        _imageViewer = null;
                        break;
                    case EMediaViewTypes.PdfViewer:
                        if (_pdfViewer != null)
                        {
                            _pdfViewer.Cleanup();
                            // After cleanup the inner PDF control is gone, so this viewer object
                            // can no longer open documents, which is why CloseImageViewPopup
                            // discards the whole viewer afterwards.
                            _pdfViewer.pdfviewer1 = null;
                        }
                        break;
                    case EMediaViewTypes.TextViewer:
                        if (_textViewer != null)
                        {
                            _textViewer.textViewBox.Dispose();
                            _textViewer.textViewBox = null;
                        }
                        break;
                    case EMediaViewTypes.SpreadsheetViewer:
                        if (_spreadsheetViewer != null)
                        {
                            _spreadsheetViewer.spreadsheetCtrl.Dispose();
                            _spreadsheetViewer.spreadsheetCtrl = null;
                        }
                        break;
                }
            }
        }

        #region Image Viewer painting

        private void imageViewer_LayoutUpdated(object sender, EventArgs e)
        {
            // The refit uses the viewport size measured in this layout pass; removing the handler
            // right after stops later layout passes from overriding the user's zoom.
            FitImageInViewport();
            _imageViewer.LayoutUpdated -= imageViewer_LayoutUpdated;
        }
        /// <summary>
        /// Sets the zoom to the largest scale, capped at 100 percent, that fits the image in the
        /// viewport with 20 units taken off each dimension. Example: a viewport of 820 by 620 and
        /// an image of 1600 by 1200 pixels give 800/1600 = 0.5 and 600/1200 = 0.5, so ZoomValue is
        /// 50; a 400 by 300 image gives values above 1, which are capped to 100.
        /// </summary>
        private void FitImageInViewport()
        {
            if (_imageViewer.ImageSource == null)
            {
                controlPanel.ZoomValue = 100;
                return;
            }

            double zoomH = Math.Min(1, (_imageViewer.Viewport.ActualWidth - 20) / _imageViewer.ImageSource.PixelWidth);
            double zoomV = Math.Min(1, (_imageViewer.Viewport.ActualHeight - 20) / _imageViewer.ImageSource.PixelHeight);
            controlPanel.ZoomValue = 100 * Math.Min(zoomH, zoomV);
        }
        private void imageViewer_MouseWheelZoom(object sender, EventArgs e)
        {
            // Keeps the control panel's zoom display in step with the viewer's scale after wheel
            // zooming, so a Scale of 0.75 shows as 75.
            controlPanel.ZoomValue = _imageViewer.Scale * 100;
        }
        private void ControlPanel_CommandClick(object sender, ControlPanelEventArgs e)
        {
            switch (e.Command)
            {
                case ControlPanelCommand.ZoomValueChanged:
                    // ZoomValue is a percentage while ScaleCenter takes a factor, so 150 becomes
                    // 1.5.
                    _imageViewer.ScaleCenter(controlPanel.ZoomValue / 100);
                    break;
                case ControlPanelCommand.RotateLeft:
                    RotateCounterclockwise();
                    break;
                case ControlPanelCommand.RotateRight:
                    RotateClockwise();
                    break;
                case ControlPanelCommand.ZoomToOriginalSize:
                    controlPanel.SetAndAnimateZoomValue(100);
                    break;
                case ControlPanelCommand.VerSize:
                    controlPanel.SetAndAnimateZoomValue(_imageViewer.VerticalFitScale * 100);
                    break;
                case ControlPanelCommand.HorSize:
                    controlPanel.SetAndAnimateZoomValue(_imageViewer.HorizontalFitScale * 100);
                    break;
                case ControlPanelCommand.AutoSize:
                    // The fit commands turn the viewer's scale factors into percentages before
                    // animating the zoom to them.
                    double bestScale = _imageViewer.GetBestFitScale();
                    controlPanel.SetAndAnimateZoomValue(bestScale * 100);
                    break;
                case ControlPanelCommand.Next:
                    // The active viewer's Tag holds the GalleryItem it is showing, which gives the
                    // starting point for the step.
                    switch (_CurrentViewerType)
                    {
                        case EMediaViewTypes.None:
                            break;
                        case EMediaViewTypes.ImageViewer:
                            ShowMediaItem(GetNextItem((GalleryItem)_imageViewer.Tag));
                            break;
                        case EMediaViewTypes.PdfViewer:
                            ShowMediaItem(GetNextItem((GalleryItem)_pdfViewer.Tag));
                            break;
                        case EMediaViewTypes.TextViewer:
                            ShowMediaItem(GetNextItem((GalleryItem)_textViewer.Tag));
                            break;
                        case EMediaViewTypes.SpreadsheetViewer:
                            ShowMediaItem(GetNextItem((GalleryItem)_spreadsheetViewer.Tag));
                            break;
                    }
                    break;
                case ControlPanelCommand.Prior:
                    switch (_CurrentViewerType)
                    {
                        case EMediaViewTypes.None:
                            break;
                        case EMediaViewTypes.ImageViewer:
                            ShowMediaItem(GetPriorItem((GalleryItem)_imageViewer.Tag));
                            break;
                        case EMediaViewTypes.PdfViewer:
                            ShowMediaItem(GetPriorItem((GalleryItem)_pdfViewer.Tag));
                            break;
                        case EMediaViewTypes.TextViewer:
                            ShowMediaItem(GetPriorItem((GalleryItem)_textViewer.Tag));
                            break;
                        case EMediaViewTypes.SpreadsheetViewer:
                            ShowMediaItem(GetPriorItem((GalleryItem)_spreadsheetViewer.Tag));
                            break;
                    }
                    break;
            }
        }
        /// <summary>
        /// Steps the rotation a quarter turn forward, wrapping 270 back to 0.
        /// </summary>
        private void RotateClockwise()
        {
            switch (_imageViewer.Rotation)
            {
                case Rotation.Rotate0:
                    _imageViewer.Rotation = Rotation.Rotate90;
                    break;
                case Rotation.Rotate90:
                    _imageViewer.Rotation = Rotation.Rotate180;
                    break;
                case Rotation.Rotate180:
                    _imageViewer.Rotation = Rotation.Rotate270;
                    break;
                case Rotation.Rotate270:
                    _imageViewer.Rotation = Rotation.Rotate0;
                    break;
            }
        }
        /// <summary>
        /// Reverse cycle of RotateClockwise, wrapping 0 to 270.
        /// </summary>
        private void RotateCounterclockwise()
        {
            switch (_imageViewer.Rotation)
            {
                case Rotation.Rotate0:
                    _imageViewer.Rotation = Rotation.Rotate270;
                    break;
                case Rotation.Rotate90:
                    _imageViewer.Rotation = Rotation.Rotate0;
                    break;
                case Rotation.Rotate180:
                    _imageViewer.Rotation = Rotation.Rotate90;
                    break;
                case Rotation.Rotate270:
                    _imageViewer.Rotation = Rotation.Rotate180;
                    break;
            }
        }
        private GalleryItem GetNextItem(GalleryItem item)
        {
            return GetItem(item, true);
        }
        private GalleryItem GetPriorItem(GalleryItem item)
        {
            return GetItem(item, false);
        }
        /// <summary>
        /// Returns the adjacent item, crossing into the neighbouring group at a group edge and
        /// wrapping around the whole gallery. Example: with 4 groups, stepping forward past the
        /// last item of group 3 gives (3 + 1 + 4) % 4 = 0, the first item of group 0, and stepping
        /// back from the first item of group 0 gives (0 - 1 + 4) % 4 = 3, the last item of group 3.
        /// </summary>
        private GalleryItem GetItem(GalleryItem item, bool next)
        {
            if (item == null)
                return null;

            // increment / decrement index, wrapping to other end when over/underflow happens
            int change = next ? 1 : -1;

            // next / prior item, wrapping at last item, when needed
            int newIndex = item.Group.Items.IndexOf(item) + change;
            if (item.Group.Items.IsValidIndex(newIndex))
                return item.Group.Items[newIndex];

            // same group reached end, so get next group from collection and wrap at end of collection
            GalleryItemGroupCollection groups = item.Group.Gallery.Groups;
            // Adding groups.Count keeps the sum non-negative before the modulo when stepping back
            // from group 0.
            int newGroupIndex = (groups.IndexOf(item.Group) + change + groups.Count) % groups.Count;

            // new group and its first/last item are next item to show
            GalleryItemGroup newGroup = groups[newGroupIndex];
            // Forward moves land on the new group's first item and backward moves on its last.
            if (next)
                return newGroup.Items.First();
            return newGroup.Items.Last();
        }
        #endregion
        private void ThemedWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The viewers are released before the DataContext check, so their inner controls are
            // disposed even when no size is saved.
            ReleaseViewers();

            if (DataContext == null)
                return;
            

            // note last known size for next open
            Fenvalix.MainApp.Properties.Settings.Default.MediaGalleryHeight = (this.Height / _zoomScale);
            // Dividing by the zoom scale stores the unscaled size: a window 750 high at zoom 1.25
            // saves 600, which the constructor multiplies back on the next open.
            Fenvalix.MainApp.Properties.Settings.Default.MediaGalleryWidth = (this.Width / _zoomScale);
            Fenvalix.MainApp.Properties.Settings.Default.Save();
        }
        /// <summary>
        /// Reached only for items of this window, through the shared class handler; the view model
        /// refreshes the tooltip content for the item's model just before the tooltip opens.
        /// </summary>
        private void SuperTip_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            if (sender is GalleryItemControl && DataContext != null)
            {
                GalleryItemControl galleryItem = sender as GalleryItemControl;

                if (galleryItem.ActualCaption is GalleryItemModel itemModel)
                    ((MediaGalleryViewModel)this.DataContext).UpdateGalleryItemTooltips(itemModel);
            }
        }
    }
}
