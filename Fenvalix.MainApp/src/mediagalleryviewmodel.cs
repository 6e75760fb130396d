/*
 * Collects the media linked to one record of a chosen kind, sorts it into groups by group name for
 * a gallery view and a side list of group captions, and builds a title that names the record.
 * SetupMediaCollection drives the work: it clears both collections, gets the title from
 * GetRecordTitle and the items from GetMediaItems, then fills the collections. The other members
 * serve the view. They decide from the config options whether a media type opens in the system
 * default viewer, hand a file to the media service, and fill up to six tooltip lines for an item
 * according to the kind of record it is linked to. The injected services are kept for the object's
 * lifetime and used by every call.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using DevExpress.Xpf.Bars;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Linq;

namespace Fenvalix.MainApp
{
    public class MediaGalleryViewModel : FenvalixPanelViewModel
    {
        #region Data Members
        private readonly IDataService _DataService = null;
        private readonly IFenvalixDialogService _DialogService = null;
        private readonly IConfigService _ConfigService = null;
        private readonly IMediaService _MediaService = null;

        private long _RecordID;
        #endregion Data Members

        #region public observable properties
        /// <summary>
        /// The setter replaces the whole collection and raises a change. SetupMediaCollection never
        /// calls it; it clears and adds to the existing instance, so views bound to the collection
        /// see those edits through the ObservableCollection notifications.
        /// </summary>
        public ObservableCollection<GalleryGroupModel> GalleryMediaGroups
        {
            get
            { return _galleryMediaGroups; }
            set
            {
                _galleryMediaGroups = value;
                RaisePropertiesChanged("GalleryMediaGroups");
            }
        }
        private ObservableCollection<GalleryGroupModel> _galleryMediaGroups = new ObservableCollection<GalleryGroupModel>();

        /// <summary>
        /// Holds one caption-only entry for each distinct group name, added the first time that
        /// name appears among the media items.
        /// </summary>
        public ObservableCollection<GalleryItemModel> GalleryMenuItems
        {
            get
            { return _galleryMenuItems; }
            set
            {
                _galleryMenuItems = value;
                RaisePropertiesChanged("GalleryMenuItems");
            }
        }
        private ObservableCollection<GalleryItemModel> _galleryMenuItems = new ObservableCollection<GalleryItemModel>();

        /// <summary>
        /// Set by SetupMediaCollection from GetRecordTitle. It is empty when the record ID is 0 or
        /// the record kind has no title case.
        /// </summary>
        public string Title
        {
            get { return _Title; }
            set
            {
                _Title = value;
                RaisePropertiesChanged("Title");
            }
        }
        private string _Title = string.Empty;


        #endregion public observable properties


        #region Data Members

        private EDataRecordTypes _tabType = EDataRecordTypes.Various;
        #endregion Data Members
        #region Constructor
        public MediaGalleryViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService, IMediaService mediaService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;
            _MediaService = mediaService;
        }
        #endregion Constructor

        #region Public Methods

        /// <summary>
        /// For the selected record type and record ID, get all associated media; group them
        /// by category; build ObservableCollections for the GroupControl and the left-side
        /// navigation panel.
        /// </summary>
        /// <param name="recID">Record ID to gather media for</param>
        /// <param name="screenType">Person/Repository/Source etc.</param>
        public bool SetupMediaCollection(long recID, EDataRecordTypes screenType)
        {
            _RecordID = recID;
            _tabType = screenType;
            // Both collections are cleared before any lookup, so an empty result leaves the view
            // empty rather than showing the previous record's media.
            GalleryMediaGroups.Clear();
            RaisePropertyChanged("GalleryMediaGroups");
            GalleryMenuItems.Clear();
            RaisePropertyChanged("GalleryMenuItems");

            Title = GetRecordTitle(recID, screenType);
            var mediaItemList = GetMediaItems(recID, screenType);
            // With no items, an alert is shown and false is returned. The collections stay empty,
            // but Title has already been set for the new record.
            if (mediaItemList.Count == 0)
            {
                _DialogService.ShowAlertMessage("No media linked to this record.", "No Media Found");
                return false;
            }
            // Groups items by GroupName. For example, items in groups A, B, A give group A with
            // two items and group B with one, and the menu captions A then B. A null GroupName
            // makes the dictionary lookup throw ArgumentNullException.
            Dictionary<string, GalleryGroupModel> galleryDict = new Dictionary<string, GalleryGroupModel>();
            foreach (GalleryItemModel item in mediaItemList)
            {
                if (!galleryDict.ContainsKey(item.GroupName))
                {
                    galleryDict.Add(item.GroupName, new GalleryGroupModel() { GroupName = item.GroupName });
                    GalleryMenuItems.Add(new GalleryItemModel { Caption = item.GroupName });
                }
                galleryDict[item.GroupName].MediaItems.Add(item);
            }
            // Groups are published only after every item has been assigned, so each group arrives
            // with its full MediaItems list.
            foreach (KeyValuePair<string, GalleryGroupModel> keyvalue in galleryDict)
            {
                GalleryMediaGroups.Add(keyvalue.Value);
            }
            RaisePropertyChanged("GalleryMediaGroups");
            RaisePropertyChanged("GalleryMenuItems");
            return true;
        }

        /// <summary>
        /// Returns "Media Items linked to: name [id]", where the name comes from a different field
        /// or helper for each record kind. An ID of 0 or an unlisted kind returns an empty string.
        /// </summary>
        private string GetRecordTitle(long RecID, EDataRecordTypes recType)
        {
            string recTitle = string.Empty;
            if (RecID == 0) return recTitle;
            switch (recType)
            {
                case EDataRecordTypes.Repository:
                    REPOSITORY myRepoRec = _DataService.GetDataAccess().GetRecord<REPOSITORY>(RecID);
                    recTitle = string.Format("Media Items linked to: {0} [{1}]", myRepoRec.REPOSITORYNAME, RecID);
                    break;
                case EDataRecordTypes.Source:
                    SOURCE mySrcRec = _DataService.GetDataAccess().GetRecord<SOURCE>(RecID);
                    recTitle = string.Format("Media Items linked to: {0} [{1}]", mySrcRec.SOURCELABEL, RecID);
                    break;
                case EDataRecordTypes.Subject:
                    // The second argument is passed as 0 and the full name is built from four name
                    // parts plus the subject type.
                    SUBJECTVM person = _DataService.GetSubject(RecID, 0);
                    string personName = TextUtils.BuildFullName(person.Name1, person.Name2, person.Name3, person.Name4, (ESubjectType)person.SUBJECTTYPE);
                    recTitle = string.Format("Media Items linked to: {0} [{1}]", personName, RecID);
                    break;
                case EDataRecordTypes.InfoRecord:
                    // The row is dynamic, so YEAR, SHORTTITLE, PLACESUMMARY and the event names
                    // are resolved at run time. A missing member fails only when this line runs.
                    dynamic infoRec = _DataService.GetDataAccess().GetDocumentInfo(RecID).FirstOrDefault();
                    string infoRecName = string.Format("{0} {1} [{2}] - {3}", infoRec.YEAR, infoRec.SHORTTITLE, RecID, infoRec.PLACESUMMARY);
                    // Fills <subevt> and <event> placeholders that may appear in the formatted
                    // text with the sub-event and event-type names; a null name removes the
                    // placeholder.
                    infoRecName = infoRecName.Replace("<subevt>", infoRec.SubEventName ?? string.Empty);
                    infoRecName = infoRecName.Replace("<event>", infoRec.EVENTTYPENAME ?? string.Empty);
                    recTitle = string.Format("Media Items linked to: {0}", infoRecName);
                    break;
                default:
                    break;
            }
            return recTitle;
        }

        /// <summary>
        /// Sends each supported record kind to its own data-access query. Any other kind gets an
        /// empty list, which SetupMediaCollection reports as having no media.
        /// </summary>
        private List<GalleryItemModel> GetMediaItems(long RecID, EDataRecordTypes recType)
        {
            switch (recType)
            {
                case EDataRecordTypes.Subject:
                    return _DataService.GetDataAccess().GetSubjectMedia(RecID);
                case EDataRecordTypes.InfoRecord:
                    return _DataService.GetDataAccess().GetInfoRecMedia(RecID);
                case EDataRecordTypes.Source:
                    return _DataService.GetDataAccess().GetSourceMedia(RecID);
                case EDataRecordTypes.Repository:
                    return _DataService.GetDataAccess().GetRepositoryMedia(RecID);
                default:
                    return new List<GalleryItemModel>();
            }
        }

        public EMediaType GetMediaType(string filePath)
        {
            return _MediaService.DetermineMediaType(filePath);
        }

        /// <summary>
        /// Send the selected media item to the stock system viewer
        /// </summary>
        public void DisplayExternalSystemView(GalleryItem galleryItem, EMediaType mediaType)
        {
            // The gallery item's Caption holds the GalleryItemModel itself, so it is cast back to
            // reach FilePath. A Caption of any other type throws InvalidCastException.
            _MediaService.DisplayFile(((GalleryItemModel)galleryItem.Caption).FilePath, mediaType);
        }

        /// <summary>
        /// Returns true when the file should open in the system default viewer. Picture, PDF, text
        /// and Excel read the options on every call; for example, with UseFenvalixPdfViewer set,
        /// PDF returns false. Video, rich text and other types always return true.
        /// </summary>
        public bool UseSystemDefaultViewer(EMediaType mediaType)
        {
            switch (mediaType)
            {
                case EMediaType.Picture:
                    return !_ConfigService.GetOptions().UseFenvalixImageViewer;
                case EMediaType.Video:
                    return true;
                case EMediaType.PDF:
                    return !_ConfigService.GetOptions().UseFenvalixPdfViewer;
                case EMediaType.Text:
                    return !_ConfigService.GetOptions().UseFenvalixTextViewer;
                case EMediaType.EXCEL:
                    return !_ConfigService.GetOptions().UseFenvalixSpreadsheetViewer;
                case EMediaType.RichText:
                case EMediaType.Other:
                default:
                    return true;
            }
        }

        #endregion Public Methods
        #region Private Methods
        /// <summary>
        /// Append/update tooltip properties of the media gallery and repository gallery
        /// group items.
        /// </summary>
        public void UpdateGalleryItemTooltips(GalleryItemModel item)
        {
            // All six lines are reset first so text from an earlier call does not linger. Subject
            // items and unlisted kinds end with every line empty.
            item.ToolTip1 = string.Empty;
            item.ToolTip2 = string.Empty;
            item.ToolTip3 = string.Empty;
            item.ToolTip4 = string.Empty;
            item.ToolTip5 = string.Empty;
            item.ToolTip6 = string.Empty;
            switch (item.RecLinkType)
            {
                // repository version
                case EDataRecordTypes.Repository:
                    item.ToolTip1 = item.PlaceSummary;
                    item.ToolTip2 = item.MainHintStr;
                    if (!string.IsNullOrEmpty(item.AltID))
                    {
                        item.ToolTip3 = string.Format("Alternate ID: {0}", item.AltID);
                        item.ToolTip4 = item.MediaDesc;
                    }
                    else
                    {
                        item.ToolTip3 = item.MediaDesc;
                    }
                    break;

                // source version
                case EDataRecordTypes.Source:
                    item.ToolTip1 = item.MainHintStr;
                    if (!string.IsNullOrEmpty(item.ReposName))
                    {
                        item.ToolTip2 = string.Format("Repository: {0}", item.ReposName);
                    }
                    if (!string.IsNullOrEmpty(item.AltID))
                    {
                        item.ToolTip3 = string.Format("Alternate ID: {0}", item.AltID);
                        item.ToolTip4 = item.MediaDesc;
                    }
                    else
                    {
                        item.ToolTip3 = item.MediaDesc;
                    }
                    break;

                case EDataRecordTypes.Subject:
                    break;

                // fact or event version
                case EDataRecordTypes.InfoRecord:
                    item.ToolTip1 = item.PlaceSummary;
                    item.ToolTip2 = item.MainHintStr;
                    if (!string.IsNullOrEmpty(item.SourceLabel))
                    {
                        item.ToolTip3 = string.Format("Source: {0}", item.SourceLabel);
                    }
                    if (!string.IsNullOrEmpty(item.ReposName))
                    {
                        item.ToolTip4 = string.Format("Repository: {0}", item.ReposName);
                    }
                    if (!string.IsNullOrEmpty(item.AltID))
                    {
                        item.ToolTip5 = string.Format("Alternate ID: {0}", item.AltID);
                        item.ToolTip6 = item.MediaDesc;
                    }
                    else
                    {
                        item.ToolTip5 = item.MediaDesc;
                    }
                    break;
            }
        }
        #endregion Private Methods
    }
}
