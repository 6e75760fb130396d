/*
 * Builds the report model for one source record: it copies the source's information records, wraps
 * its research tasks and external file links, and wraps its media links after putting a fresh
 * thumbnail on each one it can read. The full constructor does this work in a fixed order, with
 * every section switched on or off by its own flag. It then builds the templated content set last,
 * because that step reads IncludeBlankFields and _DataService, which the constructor assigns
 * first.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using Fenvalix.Models;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Source report root that carries the source's related-record lists next to the fields
    /// inherited from RptSource.
    /// </summary>
    public class RptRootSource : RptSource
    {
        [Description("List of media items attached to this source record.")]
        [DisplayName("Media Links")]
        public List<RptLinkedMedia> MediaLinks { get; set; }

        [Description("List of research tasks referencing this source record.")]
        [DisplayName("Research Tasks")]
        public List<RptResearchTask> Tasks { get; set; }

        [Description("List of Information Records citing this source record.")]
        [DisplayName("Information Records")]
        public List<SourceInfoRecListModelVM> InfoRecs { get; set; }

        [Description("List of external files this source record is linked to.")]
        [DisplayName("External File Links")]
        public List<RptExternalFile> ExtLinks { get; set; }

        /// <summary>
        /// Templated form fields for the source; it stays null until the full constructor runs
        /// LoadGeneralContent.
        /// </summary>
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        /// <summary>
        /// Passed into the content set so the template can keep or drop empty fields; the
        /// parameterless constructor defaults it to true.
        /// </summary>
        public bool IncludeBlankFields { get; set; }
        public bool CombinePlaceFields { get; set; }
        public IDataService _DataService { get; set; }

        /// <summary>
        /// Creates an empty root with empty lists; ContentSet and _DataService are left unset.
        /// </summary>
        public RptRootSource()
            : base()
        {
            MediaLinks = new List<RptLinkedMedia>();
            Tasks = new List<RptResearchTask>();
            InfoRecs = new List<SourceInfoRecListModelVM>();
            ExtLinks = new List<RptExternalFile>();
            IncludeBlankFields = true;
        }

        /// <summary>
        /// Each show flag fills only its own list, and any list whose flag is false stays empty but
        /// not null.
        /// </summary>
        public RptRootSource(SOURCEVM srcVM, TEMPLATEVM templateVM, bool showInfoRecs, bool showTasks,
            bool showExtFileLinks, bool showMediaLinks, ISourceService srcSvc, IDataService dataService,
            IMediaService mediaService, bool includeBlankFields)
            : base(srcVM, dataService, srcSvc)
        {
            MediaLinks = new List<RptLinkedMedia>();
            Tasks = new List<RptResearchTask>();
            InfoRecs = new List<SourceInfoRecListModelVM>();
            ExtLinks = new List<RptExternalFile>();
            IncludeBlankFields = includeBlankFields;
            _DataService = dataService;

            if (showInfoRecs)
            {
                // Information records are added as the same view-model objects, not wrapped in
                // report types.
                foreach (SourceInfoRecListModelVM infoRec in srcVM.InfoRecs)
                {
                    InfoRecs.Add(infoRec);
                }
            }

            if (showTasks)
            {
                foreach (TaskPanelRecordVM task in srcVM.Tasks)
                {
                    Tasks.Add(new RptResearchTask(task, dataService));
                }
            }

            if (showExtFileLinks)
            {
				// External file links come from a data-service query keyed by the source id, not
				// from the view model.
				foreach (Common.ExtFileListItemModel extFile in dataService.GetReportExtFileListItems(srcVM.SOURCEID, 2L))
                {
					ExtLinks.Add(new RptExternalFile(extFile, dataService));
                }
            }

            if (showMediaLinks)
            {
                // Every media link is added to MediaLinks, but only one whose file exists and
                // whose media is valid gets a regenerated thumbnail first.
                foreach (MediaLinkModelVM mediaLink in srcVM.SourceMediaLinks)
                {
                    string fullPath = mediaLink.Media.FILEPATH;
                    if (File.Exists(fullPath) && mediaLink.Media.IsValid)
                    {
                        EMediaType mediaType = (EMediaType)mediaLink.Media.MEDIATYPE;

                        int thumbSize = 200;
                        int dimension;
                        
                        int width = 0;
                        // Pictures get a thumbnail box scaled from their real size with a 200
                        // limit, while other media types use 200 directly.
                        if (mediaType == EMediaType.Picture)
                        {
#pragma warning disable 0219 //unused variables
                            double imageWidthIn = 0;
                            double imageHeightIn = 0;
                            int imageWidth = 0;
                            bool isAnimatedGif = false;
                            string mimeType = string.Empty;
#pragma warning restore 0219
                            Size imgSize = MediaService.GetImageDimensions(fullPath, out imageWidthIn,
                                out imageHeightIn, out imageWidth, out isAnimatedGif, out mimeType,
                                out width, MediaService.Get_DialogService());
                            // Scaling is skipped when both sides are zero; the dimension then ends
                            // as 0 and the error branch below logs the path.
                            if (imgSize.Width > 0 || imgSize.Height > 0)
                            {
                                imgSize = MediaService.CalcThumbnailSize(
                                    new Size(imgSize.Width, imgSize.Height), thumbSize);
                            }
                            // The longer side of the scaled box becomes the pixel size requested
                            // from the media service, e.g. a scaled 200x150 asks for 200.
                            dimension = Math.Max(imgSize.Width, imgSize.Height);
                        }
                        else
                        {
                            dimension = thumbSize;
                        }

                        if (dimension > 0)
                        {
                            double mediaWidthIn, mediaHeightIn;
                            bool mediaIsMultiFrame;

                            byte[] thumbnailImage = mediaService.GetImageBytes(fullPath, mediaType, dimension,
                                out mediaWidthIn, out mediaHeightIn, out mediaIsMultiFrame);
                            if (thumbnailImage != null && thumbnailImage.Length > 0)
                            {
                                // The thumbnail is stored only when bytes came back, so a null or
                                // empty result leaves the existing THUMBNAIL unchanged.
                                mediaLink.Media.THUMBNAIL = thumbnailImage.ToArray();
                                thumbnailImage = null;
                            }

                            if (mediaIsMultiFrame == false)
                            {
                                MediaService.CalcThumbnailWidth(new Size((int)mediaHeightIn, (int)mediaWidthIn),
                                    Math.Min(400, dimension), out int thumbWidth);
                            }
                        }
                        else
                        {
                            LogUtil.Log("Image processing had errors   {0}", fullPath);
                        }
                    }
                    // The thumbnail set above is present while the RptLinkedMedia is built and is
                    // cleared on the view model right after.
                    MediaLinks.Add(new RptLinkedMedia(mediaLink, dataService));
                    mediaLink.Media.THUMBNAIL = null;
                }
            }

            // Runs after the fields are assigned because the content set is built from
            // IncludeBlankFields and _DataService.
            LoadGeneralContent(srcVM, templateVM);
        }

        /// <summary>
        /// Creates the source content set from the template code and source id, then fills its form
        /// fields from the source and template view models for all subject types.
        /// </summary>
        private void LoadGeneralContent(SOURCEVM srcVM, TEMPLATEVM templateVM)
        {
            ContentSet = new TemplatedContentSet(
                        EReportContentSetTypes.Source,
                        srcVM.SOURCEID, 0, templateVM.TEMPLATECODE, 0,
                        string.Empty, null, IncludeBlankFields,
                        false /* CombinePlaceFields */,
                        _DataService);

            ContentSet.LoadFormFields(srcVM, templateVM, ESubjectType.ALL, string.Empty, null);
        } //LoadGeneralContent()
    }
}
