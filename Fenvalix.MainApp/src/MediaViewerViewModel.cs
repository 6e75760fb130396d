/*
 * Shows one media item at a time in an editor panel, either in one of four embedded viewers
 * (image, PDF, text, spreadsheet) or by passing the file to the system viewer. Each instance
 * belongs to one owner type and listens to broadcasts on the shared default messenger, ignoring
 * most messages meant for other owner types. ShowMedia takes a request, stores the view settings
 * of the item being replaced, decides whether the new item goes to the system viewer, and then
 * NavigateViewer loads the file into the matching embedded view. ClearViewer, MsgMonitor and
 * ReleaseViewers unload documents from those views. Cleanup releases the views and unregisters
 * every handler the constructor registered.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The main shared state is SupportedMediaViews, whose positions are fixed by the constructor:
    /// 0 image, 1 PDF, 2 text, 3 spreadsheet, 4 empty. Many methods reach views through these
    /// literal indices, so adding or reordering entries means changing each of those places.
    /// </summary>
    public class MediaViewerViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Used here only to read the current template code when choosing the image viewer's
        /// PerformanceModeUpdate flag.
        /// </summary>
        readonly IDataService _DataService;
        readonly IFenvalixDialogService _DialogService;
        readonly IMediaService _MediaService;
        readonly IConfigService _ConfigService;

        #region Properties

        /// <summary>
        /// Use mode given to each embedded view before it loads a file. Initialize resets it to
        /// Internal and SaveViewerUseMode changes it.
        /// </summary>
        EMediaViewerUseModes _UseMode;

        private EMediaOwnerType _ViewerOwnerType;
        /// <summary>
        /// SupportedMediaViews must already exist when this is set. The owner type can therefore
        /// only be assigned after the constructor has run and before Cleanup sets the list to null.
        /// </summary>
        public EMediaOwnerType ViewerOwnerType { 
            get { return _ViewerOwnerType; }
            set
            {
                _ViewerOwnerType = value;
                //index all the viewers
                foreach (SupportedMediaView mediaview in SupportedMediaViews)
                {
                    // The constructor built each display name by appending the owner type's name
                    // at construction time. Replace only changes a name that contains NONE, so
                    // once an assignment has replaced it, later assignments leave the names
                    // unchanged.
                    mediaview.viewVM.ViewDisplay = mediaview.viewVM.ViewDisplay.Replace("NONE", _ViewerOwnerType.ToString());
                }
            } 
        }  //index so we know which one we are

        /// <summary>
        /// Only written to the log, so that messages handled by different instances can be told
        /// apart.
        /// </summary>
        private Guid _mediaViewerGUID = Guid.Empty;
        public Guid MediaViewerGUID { get { return _mediaViewerGUID; }
            set { _mediaViewerGUID = value; }
        }

        /// <summary>
        /// Each entry pairs a view model with the path of the file it currently holds. An empty
        /// path means nothing is loaded in that view, and ClearViewer relies on this.
        /// </summary>
        public List<SupportedMediaView> SupportedMediaViews { get; set; }

        #region Current Media

        /// <summary>
        /// Set to ImageViewer by Initialize. NavigateViewer works with a local view type and never
        /// updates this property.
        /// </summary>
        public EMediaViewTypes CurrentMediaViewType { get; set; }
        /// <summary>
        /// The item being shown, or null when nothing is shown. Several handlers return early on
        /// null, and ShowMedia reads this item's settings before replacing it.
        /// </summary>
        public MediaLinkModelVM CurrentMediaVM { get; set; }

        #endregion
        #endregion

        #region Constructor

        /// <summary>
        /// Registers the handlers first, then resets state, then builds the five views. The list is
        /// created after Initialize, so nothing reached from Initialize can use
        /// SupportedMediaViews.
        /// </summary>
        public MediaViewerViewModel(IDataService dataService, IFenvalixDialogService dialogService, IMediaService mediaService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _MediaService = mediaService;
            _ConfigService = configService;

            // The messenger is shared by every instance, so each handler receives messages meant
            // for other owner types and must filter them itself.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Register<MediaSettingsChangeMessage>(this, ChangeMediaSettings);
            Messenger.Default.Register<UnloadViewerMessage>(this, ClearViewer);
            Messenger.Default.Register<ViewerUseModeMessage>(this, SaveViewerUseMode);

            //give this a unique id so we can debug the messaging
            MediaViewerGUID = Guid.NewGuid();
            // Logged at creation so later ShowMedia log lines can be matched to this instance.
            LogUtil.Log(String.Format("MediaViewerVM: Created GUID {0}", _mediaViewerGUID.ToString()), ELogPriority.Information);

            Initialize();

            //initilize the VM to all 5 supported views
            SupportedMediaViews = new List<SupportedMediaView>();
            // The owner type still holds the enum's default value here, so each display name ends
            // with that value's name until the ViewerOwnerType setter rewrites it.
            SupportedMediaViews.Add(new SupportedMediaView() { viewVM = new ViewVM() { ViewDisplay = "ImageView" + ViewerOwnerType.ToString(), ViewType = typeof(FenvalixImageViewer), ViewModelType = typeof(MediaViewerViewModel) }, viewerType = EMediaViewTypes.ImageViewer, currentFilePath = "" });
            SupportedMediaViews.Add(new SupportedMediaView() { viewVM = new ViewVM() { ViewDisplay = "PdfView" + ViewerOwnerType.ToString(), ViewType = typeof(pdfView), ViewModelType = typeof(MediaViewerViewModel) }, viewerType = EMediaViewTypes.PdfViewer, currentFilePath = "" });
            SupportedMediaViews.Add(new SupportedMediaView() { viewVM = new ViewVM() { ViewDisplay = "TextView" + ViewerOwnerType.ToString(), ViewType = typeof(textView), ViewModelType = typeof(MediaViewerViewModel) }, viewerType = EMediaViewTypes.TextViewer, currentFilePath = "" });
            SupportedMediaViews.Add(new SupportedMediaView() { viewVM = new ViewVM() { ViewDisplay = "SpreadsheetView" + ViewerOwnerType.ToString(), ViewType = typeof(spreadsheetView), ViewModelType = typeof(MediaViewerViewModel) }, viewerType = EMediaViewTypes.SpreadsheetViewer, currentFilePath = "" });
            // The empty view is the fallback for unrecognised view types and the target when
            // NavigateViewer is given null.
            SupportedMediaViews.Add(new SupportedMediaView() { viewVM = new ViewVM() { ViewDisplay = "EmptyViewer" + ViewerOwnerType.ToString(), ViewType = typeof(emptyView), ViewModelType = typeof(MediaViewerViewModel) }, viewerType = EMediaViewTypes.None, currentFilePath = "" });
        }

        #endregion

        /// <summary>
        /// Also runs after an editor-closing message, once the views have been cleared. It returns
        /// the instance to its starting state but keeps the view list.
        /// </summary>
        private void Initialize()
        {
            CurrentMediaViewType = EMediaViewTypes.ImageViewer;
            CurrentMediaVM = null;
            // Every reset returns to Internal, so a use mode sent earlier through
            // ViewerUseModeMessage is lost until another such message arrives.
            _UseMode = EMediaViewerUseModes.Internal;  //set no matter what mode we are in

            this.RefreshData();
        }

        //save the current media viewer settings
        private void SaveViewerUseMode(ViewerUseModeMessage msg)
        {
            // Use-mode changes for another owner type's viewer are ignored.
            if (_ViewerOwnerType != msg.OwnerType) return; //no action

            // Only the image view gets the new mode at once. The PDF, text and spreadsheet views
            // receive _UseMode the next time NavigateViewer loads a file into them.
            _UseMode = msg.ViewerUseMode;
            if (SupportedMediaViews[0].viewVM.View != null)
                ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).UseMode = _UseMode;
        }

        /// <summary>
        /// An empty FilePath unloads every view that holds a file; otherwise only views whose
        /// stored path equals FilePath are unloaded. The image view is replaced by a new instance
        /// rather than emptied, the PDF view closes its document, and the text and spreadsheet
        /// views get a blank document if their control is loaded.
        /// </summary>
        private void ClearViewer(UnloadViewerMessage msg)
        {
            if (_ViewerOwnerType != msg.OwnerType) return; //no action
            
            // In the clear-all case this becomes true even if no view held a file; in the path
            // case only when a view matched. When true and the current item's path equals
            // FilePath, the viewer moves to the empty view and CurrentMediaVM becomes null. With
            // an empty FilePath, that move happens only if the current item's own path is empty.
            bool viewFoundAndUnloaded = false;
            //unload a specific viewer
            if (string.IsNullOrEmpty(msg.FilePath))
            {
                viewFoundAndUnloaded = true;
                foreach (SupportedMediaView mediaview in SupportedMediaViews)
                {
                    // Views never loaded, or already cleared, have an empty path and are skipped,
                    // so repeating a clear does nothing more.
                    if (mediaview.viewVM.View != null && !string.IsNullOrEmpty(mediaview.currentFilePath))
                    {
                        switch (mediaview.viewerType)
                        {
                            case EMediaViewTypes.ImageViewer:
                                if (mediaview.viewVM.View != null)
                                {
                                    ((FenvalixImageViewer)(mediaview.viewVM.View)).Cleanup();
                                    mediaview.viewVM.View = null;
                                }
                                // A fresh viewer does not have the owner type yet, so it is set
                                // again on the new instance.
                                mediaview.viewVM.View = new FenvalixImageViewer();
                                ((FenvalixImageViewer)(mediaview.viewVM.View)).OwnerType = _ViewerOwnerType;

                                break;
                            case EMediaViewTypes.PdfViewer:
                                ((((pdfView)(mediaview.viewVM.View)).pdfviewer1)).CloseDocumentCommand.Execute(null);
                                break;
                            case EMediaViewTypes.TextViewer:
                                // The text and spreadsheet branches reach their views through the
                                // fixed indices 2 and 3, not through mediaview.
                                if (((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.IsLoaded)
                                    ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.CreateNewDocument();
                                break;
                            case EMediaViewTypes.SpreadsheetViewer:
                                if (((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.IsLoaded)
                                    ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.CreateNewDocument();
                                break;
                            default:
                                break;
                        }

                        // Marks the view as empty so later clears and path matches skip it.
                        mediaview.currentFilePath = "";
                    }
                }
            }
            else  //always match the file name or path so we know it is the right viewer
            {
                foreach (SupportedMediaView mediaview in SupportedMediaViews)
                {
                    // The comparison is an exact string match, so the message's path must be
                    // written exactly as it was when the file was loaded.
                    if (mediaview.viewVM.View != null && mediaview.currentFilePath == msg.FilePath)
                    {
                        viewFoundAndUnloaded = true;
                        switch (mediaview.viewerType)
                        {
                            case EMediaViewTypes.ImageViewer:
                                if (mediaview.viewVM.View != null)
                                {
                                    ((FenvalixImageViewer)(mediaview.viewVM.View)).Cleanup();
                                    mediaview.viewVM.View = null;
                                }
                                mediaview.viewVM.View = new FenvalixImageViewer();
                                ((FenvalixImageViewer)(mediaview.viewVM.View)).OwnerType = _ViewerOwnerType;

                                break;
                            case EMediaViewTypes.PdfViewer:
                                ((((pdfView)(mediaview.viewVM.View)).pdfviewer1)).CloseDocumentCommand.Execute(null);
                                break;
                            case EMediaViewTypes.TextViewer:
                                if (((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.IsLoaded)
                                    ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.CreateNewDocument();
                                break;
                            case EMediaViewTypes.SpreadsheetViewer:
                                if (((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.IsLoaded)
                                    ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.CreateNewDocument();
                                break;
                            default:
                                break;
                        }

                        mediaview.currentFilePath = "";
                    }
                }
            }

            //if the viewer has been cleared then navigate away from is so there is no pending navigation
            if (viewFoundAndUnloaded)
                if (CurrentMediaVM != null)
                    if (msg.FilePath == CurrentMediaVM.Media.FILEPATH)
                        NavigateViewer(null);

        }

        //clear all the viewers so nothing is left hanging
        private void ReleaseViewers()
        {
            //free all the resources of the supported viewers
            if (SupportedMediaViews == null) return;

            // Each view's control is cleaned up or disposed according to its type, then the view
            // reference is dropped whatever the type. The image and empty views only lose their
            // reference here.
            foreach (SupportedMediaView mediaview in SupportedMediaViews)
            {
                if (mediaview.viewVM.View != null)
                {
                    switch (mediaview.viewerType)
                    {
                        case EMediaViewTypes.ImageViewer:
                            break;
                        case EMediaViewTypes.None:
                            break;
                        // The PDF view is cleaned up and its control reference cleared. The text
                        // and spreadsheet views dispose their controls before clearing them.
                        case EMediaViewTypes.PdfViewer:
                            ((pdfView)(mediaview.viewVM.View))?.Cleanup();
                            ((pdfView)(mediaview.viewVM.View)).pdfviewer1 = null;
                            break;
                        case EMediaViewTypes.TextViewer:
                            ((textView)(mediaview.viewVM.View)).textViewBox.Dispose();
                            ((textView)(mediaview.viewVM.View)).textViewBox = null;
                            break;
                        case EMediaViewTypes.SpreadsheetViewer:
                            ((spreadsheetView)(mediaview.viewVM.View)).spreadsheetCtrl.Dispose();
                            ((spreadsheetView)(mediaview.viewVM.View)).spreadsheetCtrl = null;
                            break;
                        default:
                            break;
                    }
                }

                //remove the resources
                mediaview.viewVM.View = null;
            }

            //clear the array
            SupportedMediaViews.Clear();
        }

        // take current load media settings and change the database if there is something wrong
        private void ChangeMediaSettings(MediaSettingsChangeMessage msg)
        {
            // Returns when the message is for another owner type, when nothing is shown, or when
            // the shown item has no media record.
            if (msg.OwnerType != _ViewerOwnerType) return;
            if (CurrentMediaVM == null) return;
            if (CurrentMediaVM.Media == null) return;

            // Settings are applied only when the message names the file currently shown; a change
            // for a file that has since been replaced is dropped.
            if (CurrentMediaVM.Media.FILEPATH == msg.filename)
            {
                // The broadcast string sent next also reaches MsgMonitor in every instance, where
                // no branch matches it, so it unloads nothing there.
                CurrentMediaVM.Media.VIEWSETTINGS = msg.viewsettings; //update the settings

                //check if message to save has been sent and update the settings that are loaded
                Messenger.Default.Send("DOCUMENT DATA UPDATE");
            }
        }

        /// <summary>
        /// String messages reach every instance. Each closing message is handled only by the
        /// instance with the matching owner type, which clears all its views and resets through
        /// Initialize. The save message is not filtered by owner type, so every instance with a
        /// current item responds to it.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "DOCUMENT CLOSING")   // document editor is closing
            {
                if (_ViewerOwnerType != EMediaOwnerType.DOCUMENT) return;
                // ClearViewer is called directly with this instance's own owner type so that its
                // filter passes.
                ClearViewer(new UnloadViewerMessage() { FilePath = "", OwnerType = _ViewerOwnerType});
                // Initialize sets CurrentMediaVM to null, so the item that was open in the closing
                // editor is no longer tracked.
                this.Initialize();
            }
            else if (msg == "SOURCE CLOSING")   // source editor is closing
            {
                if (_ViewerOwnerType != EMediaOwnerType.SOURCE) return;
                ClearViewer(new UnloadViewerMessage() { FilePath = "", OwnerType = _ViewerOwnerType});
                this.Initialize();
            }
            else if (msg == "REPOSITORY CLOSING")   // repository editor is closing
            {
                if (_ViewerOwnerType != EMediaOwnerType.REPOSITORY) return;
                ClearViewer(new UnloadViewerMessage() { FilePath = "", OwnerType = _ViewerOwnerType});
                this.Initialize();
            }
            else if (msg == "SUBJECT CLOSING")   // subject editor is closing
            {
                if (_ViewerOwnerType != EMediaOwnerType.SUBJECT) return;
                ClearViewer(new UnloadViewerMessage() { FilePath = "", OwnerType = _ViewerOwnerType});
                this.Initialize();
            }
            else if (msg == "SAVE THE MEDIA VIEWER SETTINGS")
            {
                // Without a current item there are no settings to store, so the views are left as
                // they are.
                if (CurrentMediaVM == null) return;
                //if the current filetype is an image 
                //then call save on the view
                foreach (SupportedMediaView mediaview in SupportedMediaViews)
                {
                    if (mediaview.viewVM.View != null)
                    {
                        switch (mediaview.viewerType)
                        {
                            case EMediaViewTypes.None: //save for system viewer
                                break;
                            case EMediaViewTypes.ImageViewer:
                                // Reads the settings string from the image view if one exists and
                                // writes it into the current item's record. Unlike
                                // ChangeMediaSettings and ShowMedia, no data-update broadcast is
                                // sent here.
                                string updateviewsettings = ((FenvalixImageViewer)(mediaview.viewVM.View)).SaveViewerSettings();
                                if (CurrentMediaVM.Media.VIEWSETTINGS != updateviewsettings)
                                {
                                    CurrentMediaVM.Media.VIEWSETTINGS = updateviewsettings;
                                }
                                break;
                            case EMediaViewTypes.PdfViewer:
                                //clear the current document
                                ((((pdfView)(mediaview.viewVM.View)).pdfviewer1)).CloseDocumentCommand.Execute(null);
                                break;
                            case EMediaViewTypes.TextViewer:
                                if (((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.IsLoaded)
                                    ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.CreateNewDocument();
                                break;
                            case EMediaViewTypes.SpreadsheetViewer:
                                if (((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.IsLoaded)
                                    ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.CreateNewDocument();
                                break;
                            default:
                                break;
                        }
                    }

                }

            }
            else if (msg == "ERROR IN THE TEXT VIEWER")
            {
                // This is raised from outside the class and reaches every viewer instance, so only
                // one whose current item is shown in its text view drops that view, and the item
                // falls back to the system viewer.
                if (CurrentMediaVM == null || CurrentMediaVM.UseSystemViewer || _MediaService.DetermineType(CurrentMediaVM.Media.FILEPATH) != EMediaViewTypes.TextViewer) return;
                ShutdownTextViewer();
            }
        }

        //receives the message from another vm to display a specific media file
        private void ShowMedia(ShowMediaItemMessage msg)
        {
            // Logged before the owner-type filter, so every instance logs every request, which
            // shows which instance acted on it.
            LogUtil.Log(string.Format("MediaViewerVM ShowMedia: GUID {0}   My type: {1}  Need: {2}", _mediaViewerGUID.ToString(), _ViewerOwnerType.ToString(), msg.OwnerType.ToString()), ELogPriority.Information);

            if (msg.OwnerType != ViewerOwnerType) return ;

            try
            {
                // The outgoing item's settings are recomputed here. Only a picture shown in the
                // embedded image viewer yields a value; every other case leaves the empty string.
                // Example: an outgoing PDF item whose stored settings are "x" gets "" written and
                // a data update broadcast, while one already holding "" causes no broadcast.
                string currentSettings = "";
                if (CurrentMediaVM != null) //just update the database
                {
                    switch ((EMediaType)CurrentMediaVM.Model.Media.MEDIATYPE)
                    {
                        case EMediaType.Picture:
                            if (SupportedMediaViews[0].viewVM.View != null)
                                if (!CurrentMediaVM.Model.MediaLink.USESYSTEMVIEWER)
                                    currentSettings = ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).SaveViewerSettings();
                            break;
                        case EMediaType.Word:
                            break;
                        case EMediaType.Audio:
                            break;
                        case EMediaType.Video:
                            break;
                        case EMediaType.PDF:
                            break;
                        case EMediaType.Transcript:
                            break;
                        case EMediaType.EXCEL:
                            break;
                        case EMediaType.Text:
                            break;
                        default:
                            break;
                    }
                    if (CurrentMediaVM.Media.VIEWSETTINGS != currentSettings)
                    {
                        CurrentMediaVM.Media.VIEWSETTINGS = currentSettings;
                        Messenger.Default.Send("DOCUMENT DATA UPDATE");
                    }
                }

                
                // Null settings become empty, so the comparison in this handler and the default in
                // NavigateViewer treat them alike.
                if (string.IsNullOrEmpty(msg.MediaItemVM.Media.VIEWSETTINGS))
                    msg.MediaItemVM.Media.VIEWSETTINGS = "";

                // The link's own flag wins, and otherwise the matching option decides. Example: a
                // picture whose link flag is false while UseFenvalixImageViewer is off gets
                // UseSystemViewer true. Types other than the four listed always go to the system
                // viewer.
                switch ((EMediaType)msg.MediaItemVM.Media.MEDIATYPE)
                {
                    case EMediaType.Picture:
                        msg.MediaItemVM.UseSystemViewer = msg.MediaItemVM.MediaLink.USESYSTEMVIEWER || !_ConfigService.GetOptions().UseFenvalixImageViewer;
                        break;
                    case EMediaType.PDF:
                        msg.MediaItemVM.UseSystemViewer = msg.MediaItemVM.MediaLink.USESYSTEMVIEWER || !_ConfigService.GetOptions().UseFenvalixPdfViewer;
                        break;
                    case EMediaType.Text:
                        msg.MediaItemVM.UseSystemViewer = msg.MediaItemVM.MediaLink.USESYSTEMVIEWER || !_ConfigService.GetOptions().UseFenvalixTextViewer;
                        break;
                    case EMediaType.EXCEL:
                        msg.MediaItemVM.UseSystemViewer = msg.MediaItemVM.MediaLink.USESYSTEMVIEWER || !_ConfigService.GetOptions().UseFenvalixSpreadsheetViewer;
                        break;
                    default:                    //use the system viewer
                        msg.MediaItemVM.UseSystemViewer = true;
                        break;
                }

                // Resets the panel before the external program opens the file, so no embedded view
                // stays on screen.
                if (msg.MediaItemVM.UseSystemViewer)
                {
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });  //reset the viewer
                }

                //set the current media for the viewer
                CurrentMediaVM = msg.MediaItemVM;
                //call the NavigateExecute to change the view
                //between the DirectoryItem and the SourceViewer for the requested item
                NavigateViewer(CurrentMediaVM);
            }
            catch (Exception e)
            {
                // Any failure in this handler is logged and shown in a dialog instead of being
                // thrown back to the messenger. CurrentMediaVM keeps whatever value it had when
                // the exception occurred.
                LogUtil.LogException(e);
                _DialogService.ShowExceptionMessage("Error showing media file", "Report this to Fenvalix support.", e.Message);
            }
        }

        /// <summary>
        /// Displays the current item depending on the file type
        /// </summary>
        private void NavigateViewer(MediaLinkModelVM mlmVM)
        {
            // Null means show nothing. The list entry at the index equal to EMediaViewTypes.None's
            // numeric value is navigated to, the current item is cleared and the panel is reset.
            if (mlmVM == null)
            {
                SupportedMediaViews[(int)(EMediaViewTypes.None)].viewVM.NavigateExecute();
                CurrentMediaVM = null;
                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer }); //reset the viewer
                return;
            }

            EMediaViewTypes MediaViewType;
            // Works on a copy of the stored path, so later changes to the record do not change the
            // file being opened.
            string currentFilename = string.Copy(mlmVM.Media.FILEPATH);

            // Items of type Other skip the existence check and go straight to type detection.
            if (mlmVM.Media.MEDIATYPE != (int)(EMediaType.Other))
            {
                // A missing file leaves CurrentMediaVM pointing at that item. Only a warning, a
                // thumbnail if none is stored, and a panel reset follow.
                if (!System.IO.File.Exists(currentFilename))
                {
                    _DialogService.ShowWarningMessage("Media file not found.  Check file path.", "File Not Found");
                    if (mlmVM.Media.THUMBNAIL == null)
                    {
                        // Returns the thumbnail size through out parameters and can mark the item
                        // for the system viewer.
                        mlmVM.Media.THUMBNAIL = _MediaService.CreateThumbnailBytes(mlmVM.Media.FILEPATH, (EMediaType)(mlmVM.Media.MEDIATYPE), out double h, out double w, out bool UseDocumentViewer);
                        mlmVM.Media.THUMBHEIGHT = h;
                        mlmVM.Media.THUMBWIDTH = w;
                        if (UseDocumentViewer) { mlmVM.UseSystemViewer = true; }
                    }
                    Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer }); //reset the viewer
                    return;
                }
            }
            string ViewerSettings = mlmVM.Media.VIEWSETTINGS;
            // The view type comes from the file path alone, not from the stored media type.
            MediaViewType = _MediaService.DetermineType(currentFilename);

            if (mlmVM.UseSystemViewer)
            {
                // The file is opened externally and no embedded view is touched. MediaViewType is
                // set to None only as a local value.
                _MediaService.DisplayFile(currentFilename, (EMediaType)(mlmVM.Model.Media.MEDIATYPE));
                MediaViewType = EMediaViewTypes.None;
            }
            else
            {
                // show the wait cursor - can take some time for larger images to load
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;
                
                // Each branch first navigates to its view, which makes the view current. A null
                // View afterwards means that navigation failed, and the branch then does nothing
                // more.
                switch (MediaViewType)
                {
                    case EMediaViewTypes.ImageViewer:
                        SupportedMediaViews[0].viewVM.NavigateExecute(); // navigates to this and loads FenvalixImageViewer
                        if (SupportedMediaViews[0].viewVM.View != null) // if the load of the file is unsuccessful then the load fails so check for null
                        {
                            // in some cases the uri is the same for the newly created view but not the underlying image.  
                            // In which case we want to clear the view display and try a new one.
                            ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).OwnerType = _ViewerOwnerType;

                            // Empty settings get a fixed default string, so the
                            // RestoreViewerSettings step below always runs for the image view.
                            if (string.IsNullOrEmpty(ViewerSettings))
                            {
                                ViewerSettings = "0|1.5|0|0|"; //reset the default
                            }

                            // A non-null UriSource means this view instance has already shown an
                            // image. It is cleaned up and a new instance is navigated to, so the
                            // new file never reuses the previous bitmap.
                            if (((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).origBitmap != null)
                            {
                                if (((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).origBitmap.UriSource != null)
                                {
                                    ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).Cleanup();
                                    SupportedMediaViews[0].viewVM.View = null;
                                    SupportedMediaViews[0].viewVM.NavigateExecute(); // navigates to this and loads FenvalixImageViewer
                                    if (SupportedMediaViews[0].viewVM.View != null) // if the load of the file is unsuccessful then the load fails so check for null
                                        ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).OwnerType = _ViewerOwnerType;
                                }
                            }

                            LogUtil.Log(String.Format("Openining in Viewer: {0}   {1} ", _UseMode.ToString(), currentFilename), ELogPriority.Information);

                            // Lets queued UI work finish so the newly created view is ready before
                            // its properties are set.
                            DBUtils.DoEvents();

                            //need to do this last after the OwnerType was set
                            bool onoff = _ConfigService.GetOptions().UseVideoHardwareAccel;
                            ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).UseMode = _UseMode;
                            ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).SetAutoCloseBtn(true);

                            LogUtil.Log(String.Format("Hardware acceleration mode on: {0}  Use Mode: {1} ", onoff.ToString(), _UseMode.ToString()), ELogPriority.Information);

                            ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).UseHardwareAccel = onoff;

                            // True only when the owner is DOCUMENT and the current template code
                            // equals the photo template constant; in every other case it is false.
                            bool PerformanceModeUpdate = ((ViewerOwnerType == EMediaOwnerType.DOCUMENT) && (_DataService.GetCurrentTemplate().TEMPLATECODE == Constants.PHOTO_TEMPLATE));

                            ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).DisplayFile(currentFilename, PerformanceModeUpdate, ViewerSettings);
                            // Recording the path lets ClearViewer find this view by file name.
                            SupportedMediaViews[0].currentFilePath = currentFilename;

                            // Applies the settings again after another DoEvents, once the
                            // DisplayFile call has been processed.
                            if (!string.IsNullOrEmpty(ViewerSettings))
                            {
                                DBUtils.DoEvents();
                                ((FenvalixImageViewer)(SupportedMediaViews[0].viewVM.View)).RestoreViewerSettings(ViewerSettings);
                            }

                        }
                        break;
                    case EMediaViewTypes.PdfViewer:
                        // The PDF view is navigated to and given a DoEvents pass before its
                        // document is opened.
                        SupportedMediaViews[1].viewVM.NavigateExecute();
                        DBUtils.DoEvents();
                        try
                        {
                            // UseMode is set before the document opens and OwnerType after.
                            // Initialize receives the path only after OpenDocument has returned.
                            if (SupportedMediaViews[1].viewVM.View != null) // if the load of the file is unsuccessful then the load fails so check for null
                            {
                                ((pdfView)(SupportedMediaViews[1].viewVM.View)).UseMode = _UseMode;
                                ((((pdfView)(SupportedMediaViews[1].viewVM.View)).pdfviewer1)).OpenDocument(currentFilename);
                                ((pdfView)(SupportedMediaViews[1].viewVM.View)).OwnerType = _ViewerOwnerType;
                                SupportedMediaViews[1].currentFilePath = currentFilename;

                                ((pdfView)(SupportedMediaViews[1].viewVM.View)).Initialize(currentFilename);
                                DBUtils.DoEvents();
                            }
                        }
                        catch(Exception e) //handle error with PDF viewer throwing exception - use system viewer instead
                        {
                            // Both answers close the PDF document and reset the panel. Yes also
                            // sets the link's USESYSTEMVIEWER flag, which ShowMedia honours on
                            // later requests, and opens the file externally.
                            bool showsystemviewer = _DialogService.ShowYesNoMessage(string.Format("There is a problem with this file ({0}). " +
                                                                    "\\rTry system viewer instead? ", e.Message), 
                                                                    "Viewer Display Issue", MessageBoxButtonDefault.Button1);

                            if (showsystemviewer)
                            {
                                ((((pdfView)(SupportedMediaViews[1].viewVM.View)).pdfviewer1)).CloseDocumentCommand.Execute(null);
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                                mlmVM.MediaLink.USESYSTEMVIEWER = true;
                                _MediaService.DisplayFile(currentFilename, (EMediaType)(mlmVM.Model.Media.MEDIATYPE));
                                MediaViewType = EMediaViewTypes.None;
                            }
                            else
                            {
                                ((((pdfView)(SupportedMediaViews[1].viewVM.View)).pdfviewer1)).CloseDocumentCommand.Execute(null);
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                            }
                        }
                        break;
                    case EMediaViewTypes.TextViewer:
                        // Unlike the PDF and spreadsheet views, the text view gets no DoEvents
                        // between navigation and loading.
                        SupportedMediaViews[2].viewVM.NavigateExecute();
                        try
                        {
                            // The invalid-format handler is attached only around LoadDocument and
                            // detached afterwards, so format errors raised outside that load do
                            // not reach it.
                            if (SupportedMediaViews[2].viewVM.View != null) // if the load of the file is unsuccessful then the load fails so check for null
                            {
                                ((textView)(SupportedMediaViews[2].viewVM.View)).UseMode = _UseMode;
                                ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.InvalidFormatException += TextViewBox_InvalidFormatException;
                                ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.LoadDocument(currentFilename);
                                ((textView)(SupportedMediaViews[2].viewVM.View)).OwnerType = _ViewerOwnerType;
                                SupportedMediaViews[2].currentFilePath = currentFilename;
                                ((textView)(SupportedMediaViews[2].viewVM.View)).textViewBox.InvalidFormatException -= TextViewBox_InvalidFormatException;
                                DBUtils.DoEvents();
                            }
                        }
                        catch (Exception e)
                        {
                            // Offers the same choices as the PDF branch, except that no document
                            // is closed here.
                            bool showsystemviewer = _DialogService.ShowYesNoMessage(string.Format("There is a problem with this file ({0}). " +
                                                                    "\\rTry system viewer instead? ", e.Message),
                                                                    "Viewer Display Issue", MessageBoxButtonDefault.Button1);

                            if (showsystemviewer)
                            {
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                                // Persisting the flag on the link means the next ShowMedia call
                                // for this item goes straight to the system viewer.
                                mlmVM.MediaLink.USESYSTEMVIEWER = true;
                                _MediaService.DisplayFile(currentFilename, (EMediaType)(mlmVM.Model.Media.MEDIATYPE));
                                MediaViewType = EMediaViewTypes.None;
                            }
                            else
                            {
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                            }
                        }
                        break;
                    case EMediaViewTypes.SpreadsheetViewer:
                        SupportedMediaViews[3].viewVM.NavigateExecute();
                        DBUtils.DoEvents();
                        try
                        {
                            // Records the path like the other branches, but runs no DoEvents after
                            // loading.
                            if (SupportedMediaViews[3].viewVM.View != null) // if the load of the file is unsuccessful then the load fails so check for null
                            {
                                ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).UseMode = _UseMode;
                                ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).spreadsheetCtrl.LoadDocument(currentFilename);
                                ((spreadsheetView)(SupportedMediaViews[3].viewVM.View)).OwnerType = _ViewerOwnerType;
                                SupportedMediaViews[3].currentFilePath = currentFilename;
                            }
                        }
                        catch (Exception e)
                        {
                            bool showsystemviewer = _DialogService.ShowYesNoMessage(string.Format("There is a problem with this file ({0}). " +
                                                                    "\\rTry system viewer instead? ", e.Message),
                                                                    "Viewer Display Issue", MessageBoxButtonDefault.Button1);

                            if (showsystemviewer)
                            {
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                                mlmVM.MediaLink.USESYSTEMVIEWER = true;
                                _MediaService.DisplayFile(currentFilename, (EMediaType)(mlmVM.Model.Media.MEDIATYPE));
                                MediaViewType = EMediaViewTypes.None;
                            }
                            else
                            {
                                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                            }
                        }
                        break;
                    default:
                        // An unrecognised view type shows the empty view at index 4, not the
                        // system viewer.
                        SupportedMediaViews[4].viewVM.NavigateExecute();
                        break;
                }
                // Clears the wait cursor set before the switch; the system-viewer path never set
                // it.
                System.Windows.Input.Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// Raised by the text control while a document loads. The work is queued on the dispatcher
        /// so it runs after the current call has returned; it then marks the current item's link
        /// for the system viewer and resets the panel.
        /// </summary>
        private void TextViewBox_InvalidFormatException(object sender, DevExpress.XtraRichEdit.RichEditInvalidFormatExceptionEventArgs e)
        {
            System.Windows.Application.Current.Dispatcher.InvokeAsync(() =>
            {
                LogUtil.LogException(e.Exception);
                _DialogService.ShowWarningMessage(e.Exception.Message, "Invalid Format");
                Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer });//reset the viewer
                // Uses CurrentMediaVM as it is when the queued work runs, which may differ from
                // the item that was loading.
                CurrentMediaVM.MediaLink.USESYSTEMVIEWER = true;
                // nameof yields only the last member, so the property name raised is
                // USESYSTEMVIEWER.
                RaisePropertyChanged(nameof(CurrentMediaVM.MediaLink.USESYSTEMVIEWER));
            }, DispatcherPriority.Normal);
        }

        // shutdown the textviewer and revert back to the system display
        private void ShutdownTextViewer()
        {
            // Resets the panel, flags the current item's link for the system viewer, and drops the
            // reference to the text view at index 2 without disposing its control. CurrentMediaVM
            // must be non-null, which MsgMonitor checks before calling this.
            Messenger.Default.Send(new ViewerActionMessage() { EditorType = this.ViewerOwnerType, ViewerAction = EViewerActions.ShowViewer }); //reset the viewer
            CurrentMediaVM.MediaLink.USESYSTEMVIEWER = true;
            RaisePropertyChanged(nameof(CurrentMediaVM.MediaLink.USESYSTEMVIEWER));
            SupportedMediaViews[2].viewVM.View = null;
        }

        #region Drag and Drop

        public void ProcessDragEnter(System.Windows.DragEventArgs e)
        {
            // Drag handling is delegated to the media service. Only the drop passes this
            // instance's owner type, so the service knows which editor received the files.
            _MediaService.ProcessDragEnter(e);
        }

        public void ProcessDragOver(System.Windows.DragEventArgs e)
        {
            _MediaService.ProcessDragOver(e);
        }

        public void ProcessDragDrop(System.Windows.DragEventArgs e)
        {
            _MediaService.ProcessDragDrop(e, _ViewerOwnerType);
        }

        #endregion

        // clean up any memory leaks here
        public void Cleanup()
        {
            // Releases the views first, because ReleaseViewers needs the list that is set to null
            // next. The messenger handlers are then removed one by one, matching those registered
            // in the constructor. After this, assigning ViewerOwnerType would fail because the
            // list is null.
            this.ReleaseViewers();

            CurrentMediaVM = null;
            SupportedMediaViews = null;
            Messenger.Default.Unregister<string>(this, MsgMonitor);
            Messenger.Default.Unregister<ShowMediaItemMessage>(this, ShowMedia);
            Messenger.Default.Unregister<MediaSettingsChangeMessage>(this, ChangeMediaSettings);
            Messenger.Default.Unregister<UnloadViewerMessage>(this, ClearViewer);
            Messenger.Default.Unregister<ViewerUseModeMessage>(this, SaveViewerUseMode);
        }
    }
}
