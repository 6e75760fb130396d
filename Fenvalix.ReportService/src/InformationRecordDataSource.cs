/*
 * Builds report models for Information Records. GetDetailRecords builds each selected record as
 * the report enumerates it, while GetCachedDetailRecords returns an InformationRecords list that
 * calls back into BuildInfoRecModel for each row it reads. BuildInfoRecModel works on the data
 * service's current document: it loads a document and later clears it only when none was loaded,
 * and it keeps the last model so a repeated ID reuses it. For the thumbnail, the code picks one
 * media link, then reads its file, falls back to the stored thumbnail, or returns an empty
 * RptImage.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.XtraReports.Parameters;
using System.Collections.ObjectModel;
using Fenvalix.DataService;

namespace Fenvalix.ReportService
{
    [DisplayName("Information Record Datasource")]
    [HighlightedClass]
    // A data component that exposes an Information Record ("root") collection and an Information Record collection
    public class InformationRecordDataSource : BaseFenvalixDataSource
    {
        // allow defined data source to include/exclude data source details
        private bool showInfoRecSubjects;
        /// <summary>
        /// Only the full constructor sets these flags, and they go unchanged into each
        /// RptRootInformationRecord. With the default constructor they stay false, while
        /// includeBlankFields and combinePlaceFields stay true.
        /// </summary>
        private bool showMedia;
        private bool showEvents;
        private bool showParticipants;
        private bool showFamilies;
        private bool showFamilyMembers;
        private bool showExtFileLinks;
        private bool showTasks;
        private bool includeBlankFields = true;
        private bool combinePlaceFields = true;
        /// <summary>
        /// This is the longest side passed to the thumbnail sizing. A value of 0 or less means no
        /// thumbnail is built, and both detail methods overwrite it with their argument.
        /// </summary>
        private int largestImageSide = 400;
        private int subjectDetailFormat;
        private bool isCached;


        /// <summary>
        /// This is a one-entry cache keyed by InformationRecordID. For the selection [5, 5, 7],
        /// record 5 is built once and 7 once; asking for 5 again after 7 builds 5 anew.
        /// </summary>
        public RptRootInformationRecord LastBuiltRecord { get; set; }


        // Present the full list of selected Information Record details using meaningful column and subject detail naming
        [DisplayName("Information Records (Cached; Full Content)")]
        [HighlightedMember]
        public InformationRecords GetCachedDetailRecords(long[] selectedRecords, int largestImageSide, int subjDetailFormat)
        {
            // Nothing is built here: the returned list stores only the IDs and the format, and it
            // builds each row when the report reads it.
            isCached = true;
            this.largestImageSide = largestImageSide;
            return new InformationRecords(selectedRecords, subjDetailFormat, this);
        }

        [DisplayName("Information Records (Full Content)")]
        [HighlightedMember]
        public IEnumerable<RptRootInformationRecord> GetDetailRecords(long[] selectedRecords, int largestImageSide, int subjDetailFormat)
        {
            // Because this is an iterator, these assignments and every build run only when the
            // report starts enumerating, not when the method is called.
            subjectDetailFormat = subjDetailFormat;
            this.largestImageSide = largestImageSide;

            // A null selection yields no rows, and IDs whose build returns null are skipped.
            if (selectedRecords != null)
                foreach (var recordID in selectedRecords)
                {
                    var infoRec = BuildInfoRecModel(recordID, (EReportSubjDetailFormat)subjectDetailFormat);
                    if (infoRec != null)
                        yield return infoRec;
                }
        }


        [DisplayName("Information Record Lookup List")]
        [HighlightedMember]
        public IEnumerable<DocListItemModel> GetLookupList()
        {
            var retVal = new ObservableCollection<DocListItemModel>();
            if (_DataService != null && _DataService.FenvalixDBReady())
            {
                try
                {
                    // If a document is already open, the lookup offers just that one document;
                    // otherwise it lists all documents for report use.
                    var doc = _DataService.GetCurrentDocument();

                    if (doc != null)
                        retVal.Add(new DocListItemModel()
                        {
                            DOCUMENTID = doc.DocumentID,
                            SourceTitle = doc.SOURCE.SOURCETITLE,
                            SourceLabel = doc.SOURCE.SOURCELABEL,
                            YEAR = doc.YEAR,
                            PLACESUMMARY = doc.PLACESUMMARY,
                            USERFILEID = doc.USERFILEID,
                            USERFIELD1 = doc.USERFIELD1,
                            USERFIELD2 = doc.USERFIELD2,
                            EventType = _DataService.GetEventType(doc.EVENTTYPECODE ?? 0).EVENTTYPENAME,
                            DESCRIPTION = doc.DESCRIPTION,
                            DISPLAYNAME = doc.GetDocumentTitle(_DataService, true)
                        });
                    else
                        retVal = _DataService.BuildDocumentsList(EListControlTypes.Report, Constants.ALL_DOCUMENTS, 0);
                }
                catch (System.Exception ex)
                {
                    // Any exception while the list is built is logged as a warning and swallowed,
                    // and the caller gets whatever retVal held at that point, normally the empty
                    // list.
                    LogUtil.Log("InformationRecordDataSource - Suppress DocumentsList exception", ELogPriority.Warning);
                    LogUtil.LogException(ex);
                }
            }
            return retVal;
        }

        public override LookUpValueCollection GetReportColumns(bool forDetailedDataset)
        {
            return new LookUpValueCollection();
        }

        // default constructor is needed for using this data source
        public InformationRecordDataSource()
        {
            // The default constructor uses INFOREC_REC_REPORTS_GROUP and, unlike the full
            // constructor, does not register itself as the current data source.
            TemplateGroupCode = Constants.INFOREC_REC_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.InfoRecord;
        }

        //  constructor used in report (for control over dataset details) and context provider for SourceRecordExtractor and AccessionRecordExtractor
        public InformationRecordDataSource(bool showInfoRecSubjects, bool showMedia, bool showEvents,
            bool showParticipants, bool showFamilies, bool showFamilyMembers,
            bool showExtFileLinks, bool showTasks, bool includeBlankFields, bool combinePlaceFields)
        {
            TemplateGroupCode = Constants.INFOREC_REPORTS_GROUP;
            ReportDataSourceType = EReportDataSourceTypes.InfoRecord;
            this.showInfoRecSubjects = showInfoRecSubjects;
            this.showMedia = showMedia;
            this.showEvents = showEvents;
            this.showParticipants = showParticipants;
            this.showFamilies = showFamilies;
            this.showFamilyMembers = showFamilyMembers;
            this.showExtFileLinks = showExtFileLinks;
            this.showTasks = showTasks;
            this.includeBlankFields = includeBlankFields;
            this.combinePlaceFields = combinePlaceFields;

            // Registers this instance on the report service so other report code can reach the one
            // built with these options; a later construction replaces it.
            ReportService.Instance.CurrentDataSource = this;
        }


        public RptRootInformationRecord BuildInfoRecModel(long docID, EReportSubjDetailFormat subjDetailFormat)
        {
            // Check if we already built this one: probably more efficient than re-reading the same DocumentID over and over
            if (LastBuiltRecord != null && docID == LastBuiltRecord.InformationRecordID)
            {
                return LastBuiltRecord;
            }

            var doc = _DataService.GetCurrentDocument();
            var template = _DataService.GetCurrentTemplate();
            bool weLoadedItHere = false;
            // An already loaded current document is used as it is, whatever docID was asked for.
            // Only when none is loaded does this load docID and take the template that the load
            // makes current.
            if (doc == null)
            {
                weLoadedItHere = true;
                doc = _DataService.LoadCurrentDocument(docID);
                template = _DataService.GetCurrentTemplate();
            }

            // The common layout and the details layout are attached to the template before the
            // model is built, so RptRootInformationRecord receives both.
            template.FieldSetModelVM = _DataService.GetCurrentCommonLayout();
            template.FieldPagesSetModelVM = _DataService.GetCurrentDetailsLayout();
            LogUtil.Log($"Building InfoRec Model: DocID {doc.DocumentID.ToString()}   ThumbSize {largestImageSide.ToString()}   Memory {SystemInfo.GetMappedPhysicalMem()}  Template {doc.TEMPLATECODE.ToString()}", ELogPriority.Information);

            RptImage infoRecImage = null;
            // With largestImageSide of 0 or less, infoRecImage stays null and the model is built
            // without a thumbnail.
            if (largestImageSide > 0)
            {
                infoRecImage = BuildInfoRecThumbnail(largestImageSide, doc.MediaLinks);
            }

            var infoRecModel = new RptRootInformationRecord(doc, template, subjDetailFormat,
                                showInfoRecSubjects, showMedia, showEvents,
                                showParticipants, showFamilies, showFamilyMembers, showTasks, showExtFileLinks,
                                infoRecImage, _DataService, _SourceService, _MediaService, includeBlankFields, combinePlaceFields);
            // Clearing the document and template loaded here leaves the service with no current
            // document, so the next call loads its own ID instead of reusing this one.
            if (weLoadedItHere == true)
            {
                _DataService.ClearCurrentDocument();
                _DataService.ClearCurrentTemplate();
            }
            LastBuiltRecord = infoRecModel;
            return infoRecModel;
        }

        /// <summary>
        /// Uses the first link marked IsPrimary, or else the first link; an empty collection gives
        /// an RptImage with no image. For links [A, B primary, C] it picks B, and for [A, C] it
        /// picks A.
        /// </summary>
        private RptImage BuildInfoRecThumbnail(int largestSide, ChangeTrackingCollection<MediaLinkModelVM> MediaLinks)
        {
            MediaLinkModelVM mediaLink = null;
            if (MediaLinks.Count > 0)
                mediaLink = MediaLinks[0];
            foreach (MediaLinkModelVM ml in MediaLinks)
            {
                if (ml.IsPrimary)
                {
                    mediaLink = ml;
                    break;
                }
            }

            if (mediaLink != null) //pick the primary link, or the first in the list
            {
                return BuildReportImage(largestSide, mediaLink.Media, (EMediaType)mediaLink.Media.MEDIATYPE);
            }
            else //no image
            {
                return new RptImage();
            }
        }

        private RptImage BuildReportImage(int largestSide, MEDIAVM mediaItem, EMediaType mediaType)
        {
            string preloadMemory = SystemInfo.GetMappedPhysicalMem();
            string filePath = mediaItem.FILEPATH;
            RptImage rptImage = new RptImage { Image = null, ImageHeight = 0, ImageWidth = 0 };

            if (System.IO.File.Exists(filePath)) //file exists, process it
            {
                var fileInfo = new System.IO.FileInfo(filePath);
                // A zero-length file shows an error dialog and returns the blank image, with Image
                // null and both sizes 0.
                if (fileInfo.Exists && fileInfo.Length == 0)
                {
                    _DialogService.ShowErrorMessage($"File {filePath} has no content.", "Empty Media File Error");
                    return rptImage;
                }

                // Non-picture media request 500 from GetImageBytes. For pictures the request is
                // capped by the real size, so 1200 x 800 gives 500 and 300 x 200 gives 300.
                int targetDimension = 500;
                if (mediaType == EMediaType.Picture)
                {
                    double Pwidth = 0, Pheight = 0;
                    int iBitsPerPixel = 0;
                    bool altPic = false;
                    string imageFormat = null;
                    int speedUps = 0;
                    var dimensions = MediaService.GetImageDimensions(filePath, out Pwidth, out Pheight, out iBitsPerPixel, out altPic, out imageFormat, out speedUps, MediaService.Get_DialogService());
                    // If the reported size is 0 x 0, targetDimension becomes 0; the byte load
                    // below is then skipped and only an error line is logged.
                    targetDimension = Math.Min(500, Math.Max(dimensions.Width, dimensions.Height));
                    string postloadMemory = SystemInfo.GetMappedPhysicalMem();
                    if (altPic == true)
                        LogUtil.Log($"Alt Picture: start {preloadMemory}  end {postloadMemory}  ({dimensions.Width} x {dimensions.Height})   {filePath}", ELogPriority.Information);
                    else
                        LogUtil.Log($"Picture: start {preloadMemory}  end {postloadMemory}  ({dimensions.Width} x {dimensions.Height})   {filePath}", ELogPriority.Information);
                }

                if (targetDimension > 0)
                {
                    double imgHeight, imgWidth; int mediaWidth, mediaHeight;
                    bool hadErrors = false;

                    // The bytes are loaded at targetDimension, and the size shown in the report is
                    // then computed from the loaded image's size and largestSide.
                    rptImage.Image = _MediaService.GetImageBytes(filePath, mediaType, targetDimension, out imgHeight, out imgWidth, out hadErrors).ToArray();
                    // If errors were reported, the bytes are kept but ImageWidth and ImageHeight
                    // stay 0.
                    if (hadErrors == false)
                    {
                        mediaWidth = (int)imgWidth;
                        mediaHeight = (int)imgHeight;
                        // CalcThumbnailWidth returns the width and sets mediaHeight to the
                        // matching height through its out parameter, so the height is read after
                        // the call.
                        rptImage.ImageWidth = MediaService.CalcThumbnailWidth(new System.Drawing.Size(mediaWidth, mediaHeight), largestSide, out mediaHeight);
                        rptImage.ImageHeight = mediaHeight;
                        string postloadMemory = SystemInfo.GetMappedPhysicalMem();
                        LogUtil.Log($"Byte Array Length: {rptImage.Image.GetLongLength(0).ToString()}", ELogPriority.Information);
                        LogUtil.Log($"Image: start {preloadMemory}  end {postloadMemory} (Img{imgWidth} x {imgHeight})  (Thumb{rptImage.ImageWidth} x {rptImage.ImageHeight})   {filePath}", ELogPriority.Information);
                    }
                    else
                        LogUtil.Log($"Image processing had errors   {filePath}", ELogPriority.Information);
                }
                else
                {
                    LogUtil.Log($"Image processing had errors   {filePath}", ELogPriority.Information);
                }
            }
            else if (mediaItem.THUMBNAIL != null) //file doesn't exist, use thumbnail if available
            {
                // When the file is missing, the thumbnail stored with the media record is used,
                // together with its stored size.
                rptImage.Image = mediaItem.THUMBNAIL;
                rptImage.ImageWidth = (float)mediaItem.THUMBWIDTH;
                rptImage.ImageHeight = (float)mediaItem.THUMBHEIGHT;
            }
            else
            {
                LogUtil.Log($"File does not exist, empty image provided   {filePath}", ELogPriority.Information);
            }

            return rptImage;
        }

    }
}
