/*
 * Keeps the list of media files linked to one record (a document, source, repository or subject)
 * and lets the user add, copy, unlink, reorder, sort, pick and view them. The list arrives through
 * the default messenger: a MediaLinksLoadedMessage goes by editor context to one of four loaders.
 * Each loader acts only when PanelOwnerType matches, sets MediaLinks, restores the display-on-edit
 * selection and rebuilds a grouped CollectionViewSource that is exposed as MediaItems. New items
 * pass through AddMedia, which hands the work to the data service, asks the viewers to show the
 * result and broadcasts "DOCUMENT DATA UPDATE". PanelOwnerType must be set before load or drop
 * messages arrive, because each loader and the drop handler compare against it.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using MEDIA = Fenvalix.Models.MEDIA;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// One instance serves one owner kind, chosen through PanelOwnerType. Messages sent for other
    /// owner kinds are filtered out by owner-type comparisons in the handlers below.
    /// </summary>
    public class MediaPanelViewModel : FenvalixPanelViewModel
    {
        #region ivars
        /// <summary>
        /// The constructor supplies these services and none of them is null-checked here, so every
        /// one must be given.
        /// </summary>
        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private IMediaService _MediaService;
        private IConfigService _ConfigService;

        /// <summary>
        /// Text-measuring inputs read only by MeasureString; they go straight into FormattedText,
        /// so they need to be set before that method is called.
        /// </summary>
        public Typeface Typeface { get; set; }
        public double TypeFontSize { get; set; }
        public double DpiScale { get; set; }

        /// <summary>
        /// Replaced with an owner-specific sentence when PanelOwnerType is assigned.
        /// </summary>
        private string _MediaOverlayText = "No associated media files.";
        private bool _ShowOverlay = true;
        private MediaLinkModelVM _selectedMedia;

        /// <summary>
        /// Id of the owning record. The document, source and repository loaders set it and AddMedia
        /// passes it to AddNewMediaLink; the subject loader leaves it as it was.
        /// </summary>
        private long? _RecordID;
        private bool _primaryVisibility;
        private bool _ReadOnlyMode;
        /// <summary>
        /// Null means no record is loaded: AddMedia returns early, MediaItems yields null and most
        /// commands report they cannot execute.
        /// </summary>
        private ChangeTrackingCollection<MediaLinkModelVM> _MediaLinks;
        private EMediaOwnerType _PanelOwnerType;
        /// <summary>
        /// Sum of THUMBHEIGHT over every link, compared with _mediaGridHgt. For example, thumbnails
        /// of 400, 350 and 300 give 1050, which is above 1000, so CompressedGlyphMode turns on.
        /// </summary>
        private bool _compressedGlyphMode;
        private double _hdrHeights;
        /// <summary>
        /// Holds this value until the view reports the real grid height through MediaGridHgt.
        /// </summary>
        private double _mediaGridHgt = 1000;   // just a number to start
        private string _waterMarkText = "Drop files here to link to this record";
        /// <summary>
        /// Cached view source over MediaLinks, grouped by Media.MEDIAID; setting it to null makes
        /// the MediaItems getter build a fresh one.
        /// </summary>
        private CollectionViewSource _mediaItems;

        public DelegateCommand AddMediaCommand { get; set; }
        public DelegateCommand NewMediaCommand { get; set; }
        public DelegateCommand CopyMediaCommand { get; set; }
        public DelegateCommand<string> ViewMediaCommand { get; set; }
        public DelegateCommand UnlinkMediaCommand { get; set; }
        public DelegateCommand OpenFileSelectCommand { get; set; }
        /// <summary>
        /// These two commands take a LINKID parameter, which their handlers compare against
        /// MediaLink.LINKID.
        /// </summary>
        public DelegateCommand<long> PrimaryMediaCommand { get; set; }
        public DelegateCommand<long> InitialDisplayMediaCommand { get; set; }
        public DelegateCommand MoveMediaUpCommand { get; set; }
        public DelegateCommand MoveMediaDownCommand { get; set; }
        public DelegateCommand SortMediaTitleCommand { get; set; }
        #endregion

        #region ctor
        /// <summary>
        /// Stores the services, registers message handlers with the default messenger and wires
        /// each command to its execute and can-execute pair. The messenger keeps this instance as a
        /// recipient until it is unregistered.
        /// </summary>
        public MediaPanelViewModel(IDataService dataService, IFenvalixDialogService dialogService,
                                   IMediaService mediaService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _MediaService = mediaService;
            _ConfigService = configService;

            // Starting with both null keeps MediaItems null and the add commands disabled until a
            // load message supplies a list.
            _MediaLinks = null;
            _mediaItems = null;
            
            Messenger.Default.Register<MediaLinksLoadedMessage>(this, EditorDataLoaded);
            Messenger.Default.Register<AddNewMediaFileMessage>(this, AddDroppedMediaFile);
            // Plain string messages carry the record-closing notices that MsgMonitor handles.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<MediaFilePathMessage>(this, MediaFilePathChange);
            Messenger.Default.Register<AttachMediaMessage>(this, AttachMediaFile);

            ViewMediaCommand = new DelegateCommand<string>(ExecuteViewMediaCommand, CanExecViewMediaCmd);
            AddMediaCommand = new DelegateCommand(ExecuteAddMediaCommand, CanExecAddMediaCmd);
            NewMediaCommand = new DelegateCommand(ExecuteNewMediaCommand, CanExecNewMediaCmd);
            CopyMediaCommand = new DelegateCommand(ExecuteCopyMediaCommand, CanExecCopyMediaCmd);
            OpenFileSelectCommand = new DelegateCommand(ExecuteOpenFileSelectCommand, CanExecOpenFileCmd);
            UnlinkMediaCommand = new DelegateCommand(ExecuteUnlinkMediaCommand, CanExecUnlinkMediaCmd);
            PrimaryMediaCommand = new DelegateCommand<long>(ExecutesPrimaryMediaCommand, CanExecPrimaryMediaCmd);
            InitialDisplayMediaCommand = new DelegateCommand<long>(ExecutesIntlDisplayMediaCommand, CanExecDisplayMediaCmd);
            MoveMediaUpCommand = new DelegateCommand(ExecuteMoveMediaUpCommand, CanExecMoveMediaUpCmd);
            MoveMediaDownCommand = new DelegateCommand(ExecuteMoveMediaDownCommand, CanExecMoveMediaDownCmd);
            SortMediaTitleCommand = new DelegateCommand(ExecuteSortMediaTitleCommand, CanExecSortMediaTitleCmd);

        }
        #endregion

        #region commands
        /// <summary>
        /// Sorting needs at least two links.
        /// </summary>
        private bool CanExecSortMediaTitleCmd()
        {
            if (MediaLinks == null) return false;

            return MediaLinks.Count > 1;
        }
        private void ExecuteSortMediaTitleCommand()
        {
            // OrderBy is deferred, so it runs once for the numbering loop and again when the new
            // collection is built. Both runs sort by TITLE, which the loop does not change, so
            // they give the same order. The sort is stable: titles "b", "a", "c" become a=0, b=1,
            // c=2, and equal titles keep their current relative order.
            var released = MediaLinks.OrderBy(m => m.Media.TITLE);

            long seq = 0;
            foreach (var mvm in released)
            {
                mvm.MediaLink.SEQUENCENO = seq;
                seq += 1;
            }

            // Assigning through the MediaLinks setter recomputes the overlay and glyph mode.
            // Clearing _mediaItems makes the next MediaItems read build a view over the new
            // collection instead of the old one.
            MediaLinks = new ChangeTrackingCollection<MediaLinkModelVM>(released);
            _mediaItems = null;
            RaisePropertiesChanged("MediaItems");
        }

        /// <summary>
        /// SEQUENCENO is used as the item's position in MediaLinks. With Count 4, items at sequence
        /// 0 to 2 can move down and the item at 3 cannot.
        /// </summary>
        private bool CanExecMoveMediaDownCmd()
        {
            if (MediaLinks == null) return false;
            if (MediaLinks.Count <= 1) return false;
            if (SelectedMedia == null) return false;

            return (SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO < MediaLinks.Count - 1;
        }
        private void ExecuteMoveMediaDownCommand()
        {
            // The move relies on SEQUENCENO matching the list index. If the selected item is at 2,
            // it goes to 3 and takes SEQUENCENO 3, and the item that was at 3 slides to 2 and gets
            // SEQUENCENO 2.
            int oldIndex = (int)(SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO;
            int newIndex = ((int)(SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO) + 1;
            MediaLinks.Move(oldIndex, newIndex);
            MediaLinks[newIndex].MediaLink.SEQUENCENO = newIndex;
            MediaLinks[oldIndex].MediaLink.SEQUENCENO = oldIndex;
        }
        private bool CanExecMoveMediaUpCmd()
        {
            if (MediaLinks == null) return false;
            if (MediaLinks.Count <= 1) return false;
            if (SelectedMedia == null) return false;

            // Allowed for any selected item above position 0.
            return (SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO > 0;
        }
        private void ExecuteMoveMediaUpCommand()
        {
            // Mirror of the move-down case: the item at index 3 goes to 2, and the one it
            // displaces is renumbered to 3.
            int oldIndex = (int)(SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO;
            int newIndex = ((int)(SelectedMedia as MediaLinkModelVM).MediaLink.SEQUENCENO) - 1;
            MediaLinks.Move(oldIndex, newIndex);
            MediaLinks[newIndex].MediaLink.SEQUENCENO = newIndex;
            MediaLinks[oldIndex].MediaLink.SEQUENCENO = oldIndex;
        }

        /// <summary>
        /// Offered only in a document panel that has a selection.
        /// </summary>
        private bool CanExecCopyMediaCmd()
        {
            return _PanelOwnerType == EMediaOwnerType.DOCUMENT && _selectedMedia != null;
        }
        /// <summary>
        /// Sends an add request addressed to the MEDIAGALLERY owner type. AddDroppedMediaFile drops
        /// messages whose owner type differs, so only a panel with that owner type takes it, and
        /// this document panel ignores its own message.
        /// </summary>
        private void ExecuteCopyMediaCommand()
        {
            // Title, tags, description and filing reference travel with the message, so the
            // receiving AddMedia can hand them to the data service through copyMsg.
            AddNewMediaFileMessage newMsg = new AddNewMediaFileMessage
            {
                FilePath = _selectedMedia.Media.FILEPATH,
                MediaType = _MediaService.DetermineType(_selectedMedia.Media.FILEPATH),
                MediaOwnerType = EMediaOwnerType.MEDIAGALLERY,
                IsCopy = true,
                Title = _selectedMedia.Media.TITLE,
                Tags = _selectedMedia.Media.TAGS,
                Description = _selectedMedia.MediaLink.DESCRIPTION,
                FileRef = _selectedMedia.Media.FILINGREF
            };

            Messenger.Default.Send(newMsg);
        }

        private bool CanExecOpenFileCmd()
        {
            // Needs a selection because the handler rewrites the selected item's media fields, and
            // editable mode because that is an edit.
            return _selectedMedia != null && ReadOnlyMode == false ? true : false;
        }

        /// <summary>
        /// The id argument is not used; a non-empty list and a selection are enough.
        /// </summary>
        private bool CanExecPrimaryMediaCmd(long id)
        {
            if (_MediaLinks == null || _MediaLinks.Count <= 0)
                return false;

            if (_selectedMedia == null) return false;

            return true;
        }

        /// <summary>
        /// Clears IsPrimary on every link except the one whose LINKID matches. The matching link is
        /// not set here, so its flag stays whatever the binding gave it.
        /// </summary>
        private void ExecutesPrimaryMediaCommand(long id)
        {
            foreach (var vm in _MediaLinks)
            {
                if (vm.MediaLink.LINKID != id)
                    vm.IsPrimary = false;
            }
        }
        private bool CanExecDisplayMediaCmd(long id)
        {
            if (_MediaLinks == null || _MediaLinks.Count <= 0)
                return false;

            if (_selectedMedia == null) return false;

            return true;
        }

        /// <summary>
        /// Same pattern as the primary command, applied to DisplayOnEdit, and it then raises
        /// MediaLinks so bindings re-read the flags.
        /// </summary>
        private void ExecutesIntlDisplayMediaCommand(long id)
        {
            foreach (var vm in _MediaLinks)
            {
                if (vm.MediaLink.LINKID != id)
                    vm.DisplayOnEdit = false;
            }
            RaisePropertyChanged("MediaLinks");
        }

        private bool CanExecAddMediaCmd()
        {
            // Adding needs a loaded list and editable mode.
            if (_MediaLinks != null && ReadOnlyMode == false)
                return true;

            return false;
        }

        private bool CanExecNewMediaCmd()
        {
            // Same rule as adding from disk, because a new blank item also goes through AddMedia.
            if (_MediaLinks != null && ReadOnlyMode == false)
                return true;

            return false;
        }
        /// <summary>
        /// Replaces the file behind the selected link with the one the user picks.
        /// </summary>
        private void ExecuteOpenFileSelectCommand()
        {
            try
            {
                LogUtil.Log("OpenFileSelectCommand:  Start");

                var dialog = new OpenFileDialog();
                dialog.Title = "Select desired media file";
                // The configured root folder seeds the dialog only when the option is on and the
                // folder exists; otherwise the dialog opens at its own default.
                if (_ConfigService.GetOptions().UseDefaultRootMediaFolder)
                {
                    if (Directory.Exists(_ConfigService.GetOptions().DefaultRootMediaFolder))
                        dialog.InitialDirectory = _ConfigService.GetOptions().DefaultRootMediaFolder;
                }
                dialog.ShowDialog();

                // FileName stays empty when the dialog is cancelled. After a real pick, the
                // default-root option is switched off, so later dialogs stop forcing the root
                // folder.
                if (dialog.FileName != string.Empty)
                {
                    _ConfigService.GetOptions().UseDefaultRootMediaFolder = false;
                    _selectedMedia.Media.FILEPATH = dialog.FileName;
                    // Title, media type and viewer flag are first derived from the chosen file
                    // itself.
                    _selectedMedia.Media.TITLE = Path.GetFileName(_selectedMedia.Media.FILEPATH);
                    _selectedMedia.Media.MEDIATYPE = (int)_MediaService.DetermineMediaType(_selectedMedia.Media.FILEPATH);
                    _selectedMedia.MediaLink.USESYSTEMVIEWER = _MediaService.UseSystemViewerDefault(_selectedMedia.Media.FILEPATH, _ConfigService);
                    LogUtil.Log($"OpenFileSelectCommand:   selected {_selectedMedia.Media.FILEPATH}");

                    // If the media library already has this path, that record's id, audit fields,
                    // tags, type, thumbnail and title replace the values just derived. Otherwise
                    // MEDIAID becomes -1.
                    MEDIA isFilePathInMediaList = _DataService.GetMediaByPath(_selectedMedia.Media.FILEPATH);
                    if (isFilePathInMediaList != null)
                    {
                        _selectedMedia.Media.MEDIAID = isFilePathInMediaList.MEDIAID;
                        _selectedMedia.Media.CREATEDBYID = isFilePathInMediaList.CREATEDBYID;
                        _selectedMedia.Media.CREATEDDATE = isFilePathInMediaList.CREATEDDATE;
                        _selectedMedia.Media.TAGS = isFilePathInMediaList.TAGS;
                        _selectedMedia.Media.MEDIATYPE = isFilePathInMediaList.MEDIATYPE;

                        _selectedMedia.Media.THUMBHEIGHT = isFilePathInMediaList.THUMBHEIGHT;
                        _selectedMedia.Media.THUMBNAIL = isFilePathInMediaList.THUMBNAIL;
                        _selectedMedia.Media.THUMBWIDTH = isFilePathInMediaList.THUMBWIDTH;

                        _selectedMedia.Media.TITLE = isFilePathInMediaList.TITLE;
                    }
                    else
                    {
                        _selectedMedia.Media.MEDIAID = -1;  // indicates new lib media added to the list later when record committed
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged and reported in a dialog; fields assigned before the
                // failure keep their new values.
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error while selecting a media file",
                                                               "Report this to Fenvalix support, but safe to proceed.", ex.Message);
            }
        }

        /// <summary>
        /// Adds each path in the message through AddMedia and flags the path item with media id -1.
        /// Unlike the drop handler, it does not compare owner types, and it does nothing in
        /// read-only mode.
        /// </summary>
        private void AttachMediaFile(AttachMediaMessage message)
        {
            if (_ReadOnlyMode)
            { return; }

            foreach (FileSystemItemModelBase path in message.MediaFilePaths)
            {
                AddMedia(path.FullName);
                path.FenvalixMediaID = -1; // indicates new lib media added to the list later when record committed
            }

            // Tells the sender the request was handled.
            message.Result = true;
        }

        /// <summary>
        /// Handles add requests sent over the messenger; requests for another owner type or
        /// arriving in read-only mode are ignored.
        /// </summary>
        private void AddDroppedMediaFile(AddNewMediaFileMessage msg)
        {
            if (_ReadOnlyMode)
                return;

            if (msg.MediaOwnerType != _PanelOwnerType)
                return;

            // Copy requests pass the whole message, so the copied metadata goes along to the data
            // service.
            if (msg.IsCopy)
            {
                AddMedia(msg.FilePath, msg);
                return;
            }

            AddMedia(msg.FilePath);
        }

        private bool CanExecUnlinkMediaCmd()
        {
            return SelectedMedia != null && ReadOnlyMode == false;
        }
        /// <summary>
        /// Removes the selected link, framed by the in-progress true and false messages so
        /// listeners can hold off during the change.
        /// </summary>
        private void ExecuteUnlinkMediaCommand()
        {
            Messenger.Default.Send(new MediaActivityInProgressMessage { CriticalActionInProgress = true });

            // The path is captured before removal because the selection is cleared next, and the
            // unload message below needs the path.
            string removedFilePath = (SelectedMedia as MediaLinkModelVM).Media.FILEPATH;
            _MediaLinks.Remove(SelectedMedia as MediaLinkModelVM);
            SelectedMedia = null;

            // Recomputes the summed thumbnail height over the remaining links. If 400 and 700
            // remain, the total is 1100; against the starting grid height of 1000 that gives
            // compressed mode.
            if (_ConfigService.GetOptions().CanCompressGlyphs)
            {
                _hdrHeights = 0;
                foreach (var mi in MediaLinks)
                {
                    _hdrHeights += mi.Media.THUMBHEIGHT;
                }

                if (_hdrHeights > _mediaGridHgt)
                { CompressedGlyphMode = true; }
                else
                { CompressedGlyphMode = false; }
            }
            else
            { CompressedGlyphMode = false; }


            LogUtil.Log($"Execute UNLINK MediaCmd:  Sending UnloadViewer Msg {removedFilePath}");
            // The unload request names both the owner type and the file path, so only the viewer
            // showing this item needs to act on it.
            UnloadViewerMessage vwmsg = new UnloadViewerMessage { OwnerType = _PanelOwnerType, FilePath = removedFilePath };
            Messenger.Default.Send(vwmsg);

            Messenger.Default.Send("DOCUMENT DATA UPDATE");
            // The overlay returns once the last link is gone.
            ShowOverlay = _MediaLinks.Count == 0;   // or there are no media files

            Messenger.Default.Send(new MediaActivityInProgressMessage { CriticalActionInProgress = false });

        }

        /// <summary>
        /// An empty path makes AddMedia give the new item the placeholder title instead of showing
        /// it.
        /// </summary>
        private void ExecuteNewMediaCommand()
        {
            AddMedia("");
        }
        /// <summary>
        /// Lets the user pick several files and adds each one as a link.
        /// </summary>
        private void ExecuteAddMediaCommand()
        {
            var dialog = new OpenFileDialog();
            dialog.Title = "Select desired media file";
            dialog.Multiselect = true;
            if (_ConfigService.GetOptions().UseDefaultRootMediaFolder)
            {
                dialog.InitialDirectory = _ConfigService.GetOptions().DefaultRootMediaFolder;
                // An option that names a missing folder triggers an alert, and the dialog falls
                // back to its default start folder.
                if (!string.IsNullOrEmpty(_ConfigService.GetOptions().DefaultRootMediaFolder) &&
                    !Directory.Exists(_ConfigService.GetOptions().DefaultRootMediaFolder))
                {
                    _DialogService.ShowAlertMessage("The default Root Media Folder in the program options does not exist.  See program options on the Home tab page to correct this.",
                                                    "Invalid Options Setting", null);
                    dialog.InitialDirectory = string.Empty;
                }
            }

            dialog.ShowDialog();

            // The dialog is shown first, but with no list loaded nothing is added.
            if (_MediaLinks == null)
                return;

            // FileName holds the first pick, so a non-empty value means at least one file was
            // chosen; each path is then added in the order FileNames returns.
            if (dialog.FileName != string.Empty)
            {
                _ConfigService.GetOptions().UseDefaultRootMediaFolder = false;
                foreach (string path in dialog.FileNames)
                {
                    AddMedia(path);
                }

                // Glyph mode is re-evaluated once, after all the files are added, using the same
                // thumbnail-height sum as the unlink path.
                if (_ConfigService.GetOptions().CanCompressGlyphs)
                {
                    _hdrHeights = 0;
                    foreach (var mi in MediaLinks)
                    {
                        _hdrHeights += mi.Media.THUMBHEIGHT;
                    }

                    if (_hdrHeights > _mediaGridHgt)
                    { CompressedGlyphMode = true; }
                    else
                    { CompressedGlyphMode = false; }
                }
                else
                { CompressedGlyphMode = false; }
            }
        }

        /// <summary>
        /// Core of every add path: it asks the data service to create the link, then updates
        /// viewers, the primary flag, the view and the overlay.
        /// </summary>
        private void AddMedia(string filePath, AddNewMediaFileMessage copyMsg = null)
        {
            string title = string.Empty;
            string tags = string.Empty;
            string descr = string.Empty;
            string fileRef = string.Empty;
            if (copyMsg != null)
            {
                title = copyMsg.Title;
                tags = copyMsg.Tags;
                descr = copyMsg.Description;
                fileRef = copyMsg.FileRef;
            }

            // With no list loaded it returns before the in-progress message, so no true/false pair
            // is sent.
            if (_MediaLinks == null)
                return;

            Messenger.Default.Send(new MediaActivityInProgressMessage { CriticalActionInProgress = true });

            // When the data service reports success, the code treats the last element of
            // _MediaLinks as the link just added.
            if (_DataService.AddNewMediaLink(_MediaLinks, _RecordID, _PanelOwnerType, filePath, null, copyMsg))
            {
                int listCount = _MediaLinks.Count;
                // A real path makes the new item show in the viewer; an empty path makes it get a
                // placeholder title instead.
                if (listCount > 0 && !string.IsNullOrEmpty(filePath))
                {
                    if (_MediaLinks[listCount - 1].Media != null || _MediaLinks[listCount - 1].MediaLink != null)
                    {
                        LogUtil.Log($"Add Media:  Sending Show Media Msg {filePath}");
                        ShowMediaItemMessage showMsg = new ShowMediaItemMessage { OwnerType = _PanelOwnerType, MediaItemVM = _MediaLinks[listCount - 1] };
                        // Items flagged for the system viewer are not sent to the in-app viewer.
                        if (!showMsg.MediaItemVM.MediaLink.USESYSTEMVIEWER)
                            Messenger.Default.Send(showMsg);
                    }
                }
                else if (listCount > 0)
                {
                    _MediaLinks[listCount - 1].Media.TITLE = "No filepath or URL for this item.";
                }

                // A list holding one item after the add means this is the first link, so it
                // becomes primary automatically.
                if (listCount == 1)
                {
                    UpdatePrimaryMedia(_MediaLinks[0], true);
                }

                // Refreshing an existing view lets the grouping pick up the new item.
                if (_mediaItems != null)
                {
                    if (_mediaItems.View != null)
                    {
                        _mediaItems.View.Refresh();
                    }
                }

                RaisePropertiesChanged("MediaItems");
                Messenger.Default.Send("DOCUMENT DATA UPDATE");
            }

            // Recomputed even when the data service declined the add, so the overlay always
            // matches the current count.
            ShowOverlay = _MediaLinks.Count == 0;   // or there are no media files

            Messenger.Default.Send(new MediaActivityInProgressMessage { CriticalActionInProgress = false });
        }

        /// <summary>
        /// Always enabled; the execute handler decides what to show from the parameter and the
        /// selection.
        /// </summary>
        private bool CanExecViewMediaCmd(string filepath)
        {
            return true;
        }

        /// <summary>
        /// An empty parameter shows the selected item. Any other value shows the first link whose
        /// FILEPATH equals it exactly (ordinal, case-sensitive), and nothing is sent when no link
        /// matches.
        /// </summary>
        private void ExecuteViewMediaCommand(string filepath)
        {
            try
            {
                LogUtil.Log($"Media Panel: ExecuteViewMediaCommand... {filepath}");

                if (string.IsNullOrEmpty(filepath) && SelectedMedia != null)
                {
                    LogUtil.Log($"ExecuteViewMediaCmd:  Sending Show Media Msg (item selected)");
                    ShowMediaItemMessage showMsg11 = new ShowMediaItemMessage { OwnerType = _PanelOwnerType, MediaItemVM = _selectedMedia };
                    Messenger.Default.Send(showMsg11);
                    Messenger.Default.Send("DOCUMENT DATA UPDATE");
                }
                else if (!string.IsNullOrEmpty(filepath))
                {
                    foreach (MediaLinkModelVM vm in _MediaLinks)
                    {
                        if (vm.Media.FILEPATH == filepath)
                        {
                            LogUtil.Log($"ExecuteViewMediaCmd:  Sending Show Media Msg (doc)");
                            ShowMediaItemMessage showMsg12 = new ShowMediaItemMessage { OwnerType = _PanelOwnerType, MediaItemVM = vm };
                            Messenger.Default.Send(showMsg12);
                            Messenger.Default.Send("DOCUMENT DATA UPDATE");
                            break;
                        }
                    }
                }

                LogUtil.Log($"ExecuteViewMediaCommand Completed........");
            }
            catch (Exception ex)
            {

                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Error while displaying a media file.   You might try display using the System Viewer option.",
                                                               "Report this to Fenvalix support.", ex.Message);

            }
        }
        #endregion

        #region props
        #region media
        /// <summary>
        /// Typed as object because the grouped list can hand over either a link item or a
        /// CollectionViewGroup. A group selects its first item, and an empty group leaves the
        /// selection null.
        /// </summary>
        public object SelectedMedia
        {
            get => _selectedMedia;
            set
            {
                MediaLinkModelVM nextSelectedMedia = null;
                if (value != null)
                {
                    if (value.GetType() == typeof(MediaLinkModelVM))
                    {
                        nextSelectedMedia = (value as MediaLinkModelVM);
                    }
                    else if ((value as CollectionViewGroup).Items.Count > 0)
                    {
                        nextSelectedMedia = (value as CollectionViewGroup).Items[0] as MediaLinkModelVM;
                    }
                }

                MediaLinkModelVM currSelectedMedia = _selectedMedia;
                // Acts only when the item really changes: the old item loses IsSelected and the
                // new one gains it. URL media are switched to the system viewer, and the dependent
                // properties are raised.
                if (!ReferenceEquals(nextSelectedMedia, currSelectedMedia))    
                {
                    if (currSelectedMedia != null)
                    {
                        _selectedMedia.IsSelected = false;
                    }

                    _selectedMedia = nextSelectedMedia;
                    if (nextSelectedMedia != null)
                    {
                        _selectedMedia.IsSelected = true;
                        if (_selectedMedia.Media.MEDIATYPE == (int)EMediaType.URL)
                        {
                            _selectedMedia.MediaLink.USESYSTEMVIEWER = true;
                            RaisePropertyChanged("SystemBoxEnabled");
                        }
                    }
                    RaisePropertyChanged("SelectedMedia");
                    RaisePropertyChanged("SystemBoxVisible");
                    RaisePropertyChanged("IsDisplayMedia");
                    RaisePropertyChanged("IsPrimaryMedia");
                    RaisePropertyChanged("HasMediaSelection");
                }
            }
        }
        public bool HasMediaSelection
        {
            get => _selectedMedia != null;
        }

        /// <summary>
        /// The document loader turns this on for its three templates; the other loaders keep it
        /// off. It gates IsPrimaryMedia.
        /// </summary>
        public bool PrimaryVisibility
        {
            get => _primaryVisibility;

            set
            {
                _primaryVisibility = value;
                RaisePropertyChanged("PrimaryVisibility");
            }
        }
        /// <summary>
        /// Swaps the watermark between the drop hint and a read-only notice.
        /// </summary>
        public bool ReadOnlyMode
        {
            get => _ReadOnlyMode;
            set
            {
                _ReadOnlyMode = value;
                if (_ReadOnlyMode == true)
                {
                    WaterMarkText = "Read-Only Mode";
                }
                else
                {
                    WaterMarkText = "Drop files here to link to this record";
                }
                RaisePropertyChanged("ReadOnlyMode");
            }
        }

        /// <summary>
        /// Reads false with no selection or while primary is hidden. Setting it goes through
        /// UpdatePrimaryMedia, which keeps exactly one link primary whenever the list has any.
        /// </summary>
        public bool IsPrimaryMedia
        {
            get => _selectedMedia != null ? (_selectedMedia.IsPrimary && _primaryVisibility) : false;
            set
            {
                UpdatePrimaryMedia(_selectedMedia, value);
                RaisePropertyChanged("IsPrimaryMedia");
            }
        }
        /// <summary>
        /// The getter returns the field whether it is null or not.
        /// </summary>
        public ChangeTrackingCollection<MediaLinkModelVM> MediaLinks
        {
            get
            {
                if (_MediaLinks != null)
                {
                    return _MediaLinks;
                }

                return null;
            }
            // A non-empty list hides the overlay and recomputes glyph mode; an empty or null list
            // shows the overlay, and null also drops the cached view.
            set
            {
                _MediaLinks = value;

                // Example: two links with thumbnail heights 300 and 250 sum to 550; that is under
                // the starting grid height of 1000, so compressed mode stays off.
                if(_MediaLinks != null && _MediaLinks.Count > 0)
                {
                    ShowOverlay = false;

                    if (_ConfigService.GetOptions().CanCompressGlyphs)
                    {
                        _hdrHeights = 0;
                        foreach(var mi in MediaLinks)
                        {
                            _hdrHeights += mi.Media.THUMBHEIGHT;
                        }
                        
                        if(_hdrHeights > _mediaGridHgt)
                        { CompressedGlyphMode = true; }
                        else
                        { CompressedGlyphMode = false; }
                    }
                    else
                    {
                        CompressedGlyphMode = false; 
                    }
                }
                else
                {
                    ShowOverlay = true;

                    if(_MediaLinks == null)
                    {
                        _mediaItems = null;
                    }
                }

                RaisePropertyChanged("MediaLinks");
            }
        }

        /// <summary>
        /// Built lazily on first read after being cleared. Grouping is by Media.MEDIAID, so links
        /// with the same id fall into one group; that includes several items that OpenFileSelect
        /// gave -1.
        /// </summary>
        public ICollectionView MediaItems
        {
            get
            {
                if (MediaLinks == null)
                { return null; }

                if(_mediaItems == null)
                {
                    _mediaItems = new CollectionViewSource();
                    _mediaItems.Source = MediaLinks;
                    _mediaItems.GroupDescriptions.Add(new PropertyGroupDescription("Media.MEDIAID"));
                }

                if (_mediaItems != null)
                {
                    return _mediaItems.View;
                }

                return null;
            }
        }

        /// <summary>
        /// Set-only; the view reports the grid height here. Glyph mode is re-decided against the
        /// last computed height sum without summing again: a sum of 900 turns compressed on if the
        /// grid shrinks to 800.
        /// </summary>
        public double MediaGridHgt
        {
            set
            {
                 _mediaGridHgt = value;
                if (_ConfigService.GetOptions().CanCompressGlyphs)
                {
                    if (_hdrHeights > _mediaGridHgt)
                    { CompressedGlyphMode = true; }
                    else
                    {CompressedGlyphMode = false; }
                }
                else
                { CompressedGlyphMode = false; }
            }
        }
        /// <summary>
        /// Choosing the owner type picks the overlay sentence; the setter does not raise a change
        /// notice for PanelOwnerType itself.
        /// </summary>
        public EMediaOwnerType PanelOwnerType
        {
            get => _PanelOwnerType;
            set
            {
                _PanelOwnerType = value;

                switch (_PanelOwnerType)
                {
                    case EMediaOwnerType.DOCUMENT:
                        MediaOverlayText = "There are no media files associated with this Information Record.";
                        break;
                    case EMediaOwnerType.SOURCE:
                        MediaOverlayText = "There are no media files associated with this Source.";
                        break;
                    case EMediaOwnerType.REPOSITORY:
                        MediaOverlayText = "There are no media files associated with this Repository.";
                        break;
                    case EMediaOwnerType.SUBJECT:
                        MediaOverlayText = "No Information Record has been selected, or the selected record is not associated with any media files.";
                        break;
                    default:
                        MediaOverlayText = "No associated media files.";
                        break;
                }
            }
        }
        public bool CompressedGlyphMode
        {
            get => _compressedGlyphMode;
            set
            {
                _compressedGlyphMode = value;
                RaisePropertiesChanged("CompressedGlyphMode");
            }
        }

        public string WaterMarkText
        {
            get => _waterMarkText;
            set
            {
                _waterMarkText = value;
                RaisePropertiesChanged("WaterMarkText");
            }
        }

        public bool ShowOverlay
        {
            get => _ShowOverlay;
            set{
                _ShowOverlay = value;
                RaisePropertyChanged("ShowOverlay");
            }
        }

        public string MediaOverlayText
        {
            get => _MediaOverlayText;
            set{
                _MediaOverlayText = value;
                RaisePropertyChanged("MediaOverlayText");
            }
        }

        /// <summary>
        /// Reads the option afresh on each call rather than caching it.
        /// </summary>
        public bool UseMediaUseSelector()
        {
            return _ConfigService.GetOptions().UseMediaUseToolSelector;
        }

        /// <summary>
        /// For URL media the getter also forces USESYSTEMVIEWER on and reports the box disabled;
        /// other media and no selection report it enabled.
        /// </summary>
        public bool SystemBoxEnabled
        {
            get
            {
                if (_selectedMedia != null)
                {
                    if (_selectedMedia.Media.MEDIATYPE == (int)EMediaType.URL)
                    {
                        _selectedMedia.MediaLink.USESYSTEMVIEWER = true;
                        return false;
                    }
                    else
                        return true;
                }
                else
                    return true;
            }
        }
        /// <summary>
        /// For pictures, PDF, text and spreadsheets, the box shows only when the matching in-app
        /// viewer option is on. URL, any other type and no selection always show it.
        /// </summary>
        public bool SystemBoxVisible
        {
            get
            {
                if (_selectedMedia != null)
                {
                    EMediaType mediatype = (EMediaType)_selectedMedia.Media.MEDIATYPE;
                    switch (mediatype)
                    {
                        case EMediaType.Picture:
                            return _ConfigService.GetOptions().UseFenvalixImageViewer;
                        case EMediaType.URL:
                            return true;
                        case EMediaType.PDF:
                            return _ConfigService.GetOptions().UseFenvalixPdfViewer;
                        case EMediaType.Text:
                            return _ConfigService.GetOptions().UseFenvalixTextViewer;
                        case EMediaType.EXCEL:
                            return _ConfigService.GetOptions().UseFenvalixSpreadsheetViewer;
                        default:
                            return true;
                    }
                }
                else
                    return true;
            }
        }
        #endregion
        #endregion

        #region methods

        #region state context handlers
        /// <summary>
        /// With true, every link is cleared and then the target is set; with false, only the target
        /// is cleared. If that leaves no primary, the first link becomes primary. Example: if the
        /// only primary is item 2 and it is set to false, item 0 becomes primary. A null target
        /// changes nothing.
        /// </summary>
        private void UpdatePrimaryMedia(MediaLinkModelVM mlModelVM, bool newValue)
        {
            if (mlModelVM != null)
            {
                // FIRST CLEAR OUT EXISTING PRIMARY
                if (newValue == true)
                {
                    foreach (var medialinkVM in _MediaLinks)
                    {
                        medialinkVM.IsPrimary = false;
                    }
                }
                mlModelVM.IsPrimary = newValue;

                bool found = false;
                foreach(var c in _MediaLinks)
                {
                    if (c.IsPrimary == true)
                    {
                        found = true;
                    }
                }

                if (!found && _MediaLinks.Count > 0)
                {
                    _MediaLinks[0].IsPrimary = true;
                }
            }
        }
        /// <summary>
        /// Routes the load to the loader for the editor context. ReadOnlyMode is taken from every
        /// load message, even one the matching loader ignored because of an owner-type mismatch.
        /// </summary>
        private void EditorDataLoaded(MediaLinksLoadedMessage obj)
        {
            switch (obj.EditorContext)
            {
                case EEditorContext.Document:
                    DocumentDataLoaded(obj);
                    break;
                case EEditorContext.Source:
                    SourceDataLoaded(obj);
                    break;
                case EEditorContext.Repository:
                    RepositoryDataLoaded(obj);
                    break;
                case EEditorContext.Subject:
                    SubjectDataLoaded(obj);
                    break;
                default:
                    break;
            }

            ReadOnlyMode = obj.ReadOnlyMode;
        }

        /// <summary>
        /// Takes its links straight from the message, does not touch _RecordID and restores no
        /// display-on-edit selection.
        /// </summary>
        private void SubjectDataLoaded(MediaLinksLoadedMessage obj)
        {
            if (_PanelOwnerType != EMediaOwnerType.SUBJECT)
                return;

            MediaLinks = obj.MediaLinks;

            PrimaryVisibility = false;

            // Clearing the selection here releases the IsSelected flag on any item left over from
            // the previous list.
            SelectedMedia = null;

            RaisePropertyChanged("MediaLinks");

            // A new view source replaces the cached one, so the view binds to the newly loaded
            // collection rather than the old one.
            _mediaItems = new CollectionViewSource();
            _mediaItems.Source = MediaLinks;
            _mediaItems.GroupDescriptions.Add(new PropertyGroupDescription("Media.MEDIAID"));
            RaisePropertiesChanged("MediaItems");
        }
        /// <summary>
        /// Reads its links from the data service's current document rather than from the message,
        /// and also restores primary visibility and the primary item.
        /// </summary>
        private void DocumentDataLoaded(MediaLinksLoadedMessage obj)
        {
            // doc data loads media links, source does not
            if (_PanelOwnerType != EMediaOwnerType.DOCUMENT)
                return;

            DocumentDataModelVM docpkg = _DataService.GetCurrentDocument();     // for reading only
            _RecordID = docpkg.DocumentID;

            // The setter runs first, so the overlay and glyph mode reflect the new list before the
            // selection is restored.
            MediaLinks = docpkg.MediaLinks;

            PrimaryVisibility = docpkg.TEMPLATECODE == Constants.PHOTO_TEMPLATE ||     // regular letter
                                docpkg.TEMPLATECODE == Constants.MAP_TEMPLATE ||     // report nt
                                docpkg.TEMPLATECODE == Constants.VIDEO_TEMPLATE        // report
                                ? true : false;

            bool displayPresentedTo = false;
            SelectedMedia = null;
            // DISPLAYONEDIT and PRIMARYMEDIAID are compared against Media.MEDIAID. Because the
            // primary check sits in the same loop, the primary flag is applied only when
            // DISPLAYONEDIT has a value.
            if (docpkg.DISPLAYONEDIT != null)
            {
                foreach (var mi in MediaLinks)
                {
                    if (mi.Media.MEDIAID == docpkg.DISPLAYONEDIT)
                    {
                        displayPresentedTo = true;
                        SelectedMedia = mi;
                        mi.DisplayOnEdit = true;
                    }
                    if (mi.Media.MEDIAID == docpkg.PRIMARYMEDIAID)
                    {
                        mi.IsPrimary = true;
                    }
                }

                // If no link matches the stored display id, that id is cleared on the document so
                // it no longer points at a media item missing from the list.
                if (!displayPresentedTo)
                {
                    docpkg.DISPLAYONEDIT = null;
                }
            }
            RaisePropertyChanged("MediaLinks");

            _mediaItems = new CollectionViewSource();
            _mediaItems.Source = MediaLinks;
            _mediaItems.GroupDescriptions.Add(new PropertyGroupDescription("Media.MEDIAID"));
            RaisePropertiesChanged("MediaItems");
        }
        /// <summary>
        /// Takes its record id from the current repository and its links from the message, with
        /// primary hidden.
        /// </summary>
        private void RepositoryDataLoaded(MediaLinksLoadedMessage obj)
        {
            if (_PanelOwnerType != EMediaOwnerType.REPOSITORY)
                return;

            REPOSITORYVM docpkg = _DataService.GetCurrentRepository();     // for reading only
            _RecordID = docpkg.REPOSITORYID;

            MediaLinks = obj.MediaLinks;

            PrimaryVisibility = false;

            bool displayPresentedTo = false;
            SelectedMedia = null;
            if (docpkg.DISPLAYONEDIT != null)
            {
                foreach (var mi in MediaLinks)
                {
                    if (mi.Media.MEDIAID == docpkg.DISPLAYONEDIT)
                    {
                        displayPresentedTo = true;
                        SelectedMedia = mi;
                        mi.DisplayOnEdit = true;
                    }
                }

                // An unmatched display id is cleared on the repository, the same way the document
                // loader does it.
                if (!displayPresentedTo)
                {
                    docpkg.DISPLAYONEDIT = null;
                }
            }
            RaisePropertyChanged("MediaLinks");

            _mediaItems = new CollectionViewSource();
            _mediaItems.Source = MediaLinks;
            _mediaItems.GroupDescriptions.Add(new PropertyGroupDescription("Media.MEDIAID"));
            RaisePropertiesChanged("MediaItems");
        }
        /// <summary>
        /// Takes its record id from the current source and its links from the message, with primary
        /// hidden.
        /// </summary>
        private void SourceDataLoaded(MediaLinksLoadedMessage obj)
        {
            if (_PanelOwnerType != EMediaOwnerType.SOURCE)
                return;

            SOURCEVM srcpkg = _DataService.GetCurrentSource();     // for reading only
            _RecordID = srcpkg.SOURCEID;

            MediaLinks = obj.MediaLinks;

            PrimaryVisibility = false;

            bool displayPresentedTo = false;
            SelectedMedia = null;
            if (srcpkg.DISPLAYONEDIT != null)
            {
                foreach (var mi in MediaLinks)
                {
                    if (mi.Media.MEDIAID == srcpkg.DISPLAYONEDIT)
                    {
                        displayPresentedTo = true;
                        SelectedMedia = mi;
                        mi.DisplayOnEdit = true;
                    }
                }

                // An unmatched display id is cleared on the source.
                if (!displayPresentedTo)
                {
                    srcpkg.DISPLAYONEDIT = null;
                }
            }
            RaisePropertyChanged("MediaLinks");

            _mediaItems = new CollectionViewSource();
            _mediaItems.Source = MediaLinks;
            _mediaItems.GroupDescriptions.Add(new PropertyGroupDescription("Media.MEDIAID"));
            RaisePropertiesChanged("MediaItems");
        }
        /// <summary>
        /// Runs after the path is edited by hand. The path is trimmed and the thumbnail and its
        /// size are regenerated whatever the validity flag says. Only when the path is valid are
        /// the type re-derived and the system-viewer flags updated. The update broadcast goes out
        /// for any MEDIAVM payload.
        /// </summary>
        private void MediaFilePathChange(MediaFilePathMessage obj)
        {
            // handles manual changes on the Media Info Details Tab
            MEDIAVM mvm = obj.MediaVM as MEDIAVM;
            // Payloads that are not a MEDIAVM are ignored.
            if (mvm == null)
            {
                return;
            }

            if (!string.IsNullOrEmpty(mvm.FILEPATH))
            {
                mvm.FILEPATH = mvm.FILEPATH.Trim();
            }
            bool useShellViewer;

            mvm.THUMBNAIL =_MediaService.CreateThumbnailBytes(mvm.FILEPATH, (EMediaType)mvm.MEDIATYPE, out double thumbH, out double thumbW, out useShellViewer);
            mvm.THUMBHEIGHT = thumbH;
            mvm.THUMBWIDTH = thumbW;

            if (obj.IsValid)
            {
                mvm.MEDIATYPE = (int)_MediaService.DetermineMediaType(mvm.FILEPATH);
                // The shell-viewer hint from thumbnail creation is applied only when the edited
                // media belongs to the current selection.
                if (useShellViewer && _selectedMedia != null && _selectedMedia.Media == mvm)
                {
                    _selectedMedia.MediaLink.USESYSTEMVIEWER = true;
                }

                // find the media link view model with this media and tell the "sysbox" to hide itself.....
                if (MediaLinks != null)
                {
                    var type = (EMediaType)mvm.MEDIATYPE;
                    if (type == EMediaType.URL || type == EMediaType.Video ||
                        type == EMediaType.Text || type == EMediaType.URL)
                    {
                        // Links are matched by reference to the edited media object, not by id.
                        foreach (var mlModel in MediaLinks)
                        {
                            if (mlModel != null && mlModel.Media == mvm)
                            {
                                mlModel.MediaLink.USESYSTEMVIEWER = true;
                                RaisePropertyChanged("ExternalBoxEnabled");
                            }
                        }
                    }
                }
            }

            Messenger.Default.Send("DOCUMENT DATA UPDATE");
        }

        #endregion

        /// <summary>
        /// The three drag handlers pass the event to the media service; the drop also passes this
        /// panel's owner type.
        /// </summary>
        public void ProcessDragEnter(DragEventArgs e)
        {
            _MediaService.ProcessDragEnter(e);
            
        }
        public void ProcessDragOver(DragEventArgs e)
        {
            _MediaService.ProcessDragOver(e);
        }

        public void ProcessDragDrop(DragEventArgs e)
        {
            _MediaService.ProcessDragDrop(e, _PanelOwnerType);
        }

        /// <summary>
        /// Each closing notice clears only the panel of the matching owner type. It writes the
        /// field directly and skips the MediaLinks setter, so ShowOverlay and _mediaItems are left
        /// as they were, while MediaItems reads null because MediaLinks is now null.
        /// </summary>
        private void MsgMonitor(string msg)
        {
            if (msg == "DOCUMENT CLOSING")
            {
                if (_PanelOwnerType == EMediaOwnerType.DOCUMENT)
                {
                    SelectedMedia = null;
                    _MediaLinks = null;
                    RaisePropertiesChanged("MediaItems");
                }
            }
            else if (msg == "SOURCE CLOSING")
            {
                if (_PanelOwnerType == EMediaOwnerType.SOURCE)
                {
                    SelectedMedia = null;
                    _MediaLinks = null;
                    RaisePropertiesChanged("MediaItems");
                }
            }
            else if (msg == "REPOSITORY CLOSING")
            {
                if (_PanelOwnerType == EMediaOwnerType.REPOSITORY)
                {
                    SelectedMedia = null;
                    _MediaLinks = null;
                    RaisePropertiesChanged("MediaItems");
                }
            }
            else if (msg == "SUBJECT CLOSING")
            {
                if (_PanelOwnerType == EMediaOwnerType.SUBJECT)
                {
                    SelectedMedia = null;
                    _MediaLinks = null;
                    RaisePropertiesChanged("MediaItems");
                }
            }
        }

        /// <summary>
        /// Measures text with the panel's Typeface and TypeFontSize. DpiScale is passed as the
        /// pixels-per-dip argument, and the size comes back in device-independent units.
        /// </summary>
        public Size MeasureString(string candidate)
        {
            var formattedText = new FormattedText(
                candidate,
                CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                Typeface,
                TypeFontSize,
                Brushes.Black,
                DpiScale);

            return new Size(formattedText.Width, formattedText.Height);
        }
        /// <summary>
        /// Clearing SelectedMedia first removes IsSelected from the current item. The view, list
        /// and several commands are then dropped, and the load, drop and string message handlers
        /// are unregistered.
        /// </summary>
        public void Cleanup()
        {
            SelectedMedia = null;
            _mediaItems = null;
            RaisePropertiesChanged("MediaItems");
            _MediaLinks = null;

            AddMediaCommand = null;
            NewMediaCommand = null;
            ViewMediaCommand = null;
            UnlinkMediaCommand = null;
            OpenFileSelectCommand = null;

            Messenger.Default.Unregister<MediaLinksLoadedMessage>(this, EditorDataLoaded);
            Messenger.Default.Unregister<AddNewMediaFileMessage>(this, AddDroppedMediaFile);
            Messenger.Default.Unregister<string>(this, MsgMonitor);
        }
        #endregion
    }
}
