/*
 * Assembles the repository section of a report. The base RptRepository constructor fills the
 * repository's own fields, then four flags decide which child lists are filled. Media links are
 * copied one by one, with a new thumbnail generated for media whose file exists and is valid.
 * Sources are listed by repository and each loaded in full, task-panel rows become report tasks,
 * and external file links are fetched by repository ID. Each thumbnail is staged in the shared
 * media model, captured by the RptLinkedMedia row, and then cleared from the model.
 */
namespace Fenvalix.ReportService
{
    using Fenvalix.Common;
    using Fenvalix.DataAccess;
    using Fenvalix.DataService;
    using Fenvalix.DataService.Wrappers;
    using Fenvalix.Models;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Linq;

    public class RptRootRepository : RptRepository
    {
        #region ===== CONSTRUCTORS ========================

        [Description("List of media items attached to the repository record.")]
        [DisplayName("Media")]
        public List<RptLinkedMedia> MediaLinks { get; set; }


        [Description("List of research tasks referencing this repository.")]
        [DisplayName("Research Tasks")]
        public List<RptResearchTask> Tasks { get; set; }


        [Description("List of sources used from this repository.")]
        [DisplayName("Sources")]
        public List<RptSource> Sources { get; set; }


        [Description("List of external file links for this repository.")]
        [DisplayName("External File Links")]
        public List<RptExternalFile> ExtLinks { get; set; }


        public RptRootRepository()
        {
            MediaLinks = new List<RptLinkedMedia>();
            Sources = new List<RptSource>();
            Tasks = new List<RptResearchTask>();
            ExtLinks = new List<RptExternalFile>();
        }


        public RptRootRepository(REPOSITORYVM reposDataModelVM,
                                 bool showMedia, bool showSources, bool showTasks, bool showExternalLinks,
                                 IDataService dataService, IMediaService mediaService, bool includeBlankFields)
                     : base(reposDataModelVM, dataService)
        {
            // Created before any flag is checked, so a disabled section yields an empty list,
            // never null.
            MediaLinks = new List<RptLinkedMedia>();
            Sources = new List<RptSource>();
            Tasks = new List<RptResearchTask>();
            ExtLinks = new List<RptExternalFile>();

            // Fetched once and shared by every RptSource built below.
            ISourceService srcSvc = ReportService.Instance.GetSourceService();

            if (showMedia)
            {
                // Upper bound for the longer side of a picture's thumbnail, and the width used as
                // is for other media types.
                int maxImageSize = 200;

                foreach (MediaLinkModelVM mediaLinkVM in reposDataModelVM.ReposMediaLinks)
                {
                    string mediaFile = mediaLinkVM.Media.FILEPATH;

                    // A missing file or invalid media skips thumbnail generation, but the link is
                    // still added below with whatever thumbnail the model already holds.
                    if (File.Exists(mediaFile) && (mediaLinkVM.Media).IsValid == true)
                    {
                        EMediaType mediaType = (EMediaType)mediaLinkVM.Media.MEDIATYPE;
                        int desiredWidth = maxImageSize;

                        // For images, determine the best fit size to show.

                        if (mediaType == EMediaType.Picture)
                        {
                            int iPgNumber = 0;
                            bool moreThanOnePage = false;
                            string sErrMsg = string.Empty;
                            double dOriginalHeight = 0.0;
                            double dOriginalWidth = 0.0;
                            int iBitsPerPixel = 0;

                            Size baseImageSize = MediaService.GetImageDimensions(mediaFile, out dOriginalWidth, out dOriginalHeight,
                                                                                      out iBitsPerPixel, out moreThanOnePage, out sErrMsg, out iPgNumber,
                                                                                      MediaService.Get_DialogService());

                            // Scaling runs only when the measured size has a positive side;
                            // otherwise the unscaled size feeds the check below.
                            if (baseImageSize.Width > 0 || baseImageSize.Height > 0)
                            {
                                baseImageSize = MediaService.CalcThumbnailSize(new Size(baseImageSize.Width, baseImageSize.Height), maxImageSize);
                            }

                            // For a scaled size of 200 by 150 the target is 200; for 150 by 200 it
                            // is also 200.
                            desiredWidth = Math.Max(baseImageSize.Width, baseImageSize.Height);   // Width or Height, whatever the larger.
                        }

                        // Only a picture can reach zero or less here, and then no image is read
                        // and the case is logged.
                        if (desiredWidth > 0)
                        {
                            // Get the image, create the thumbnail, save the thumbnail to the object's thumbnail field.

                            byte[] imgBytes = mediaService.GetImageBytes(mediaFile, mediaType, desiredWidth,
                                                                        out double thumbnailWidth, out double thumbnailHeight, out bool hadErrors);

                            // A null or empty result leaves the model's existing thumbnail
                            // untouched; ToArray stores a separate copy of the bytes.
                            if (imgBytes != null && imgBytes.Length > 0)
                            {
                                mediaLinkVM.Media.THUMBNAIL = imgBytes.ToArray();
                                imgBytes = null;    // Free it up
                            }

                            if (hadErrors == false)
                            {
                                int thumbWidth = MediaService.CalcThumbnailWidth(new Size((int)(thumbnailHeight), (int)(thumbnailWidth)), Math.Min(400, desiredWidth), out int thumbHeight);
                            }
                        }
                        else
                            LogUtil.Log("Image processing had errors   {0}", mediaFile);

                    }

                    // RptLinkedMedia copies the THUMBNAIL reference at construction, so the row
                    // must be built before the model's field is cleared; clearing it afterwards
                    // keeps the generated bytes out of the shared view model.
                    MediaLinks.Add(new RptLinkedMedia(mediaLinkVM, dataService));
                    mediaLinkVM.Media.THUMBNAIL = null;
                }
            }


            if (showSources)
            {
                // A minimal list item holding only the repository ID at level 0 is built just to
                // request the repository's sources.
                ReposListItemModel reposItem = new ReposListItemModel()
                {
                    ID = reposDataModelVM.REPOSITORYID,
                    REPOSITORYID = reposDataModelVM.REPOSITORYID,
                    Level = 0
                };

                List<SourceListItemModel> sourceList = dataService.GetSourcesByRepository(reposItem);

                if (sourceList != null)
                {
                    foreach (SourceListItemModel item in sourceList)
                    {
                        // Each listed source is then loaded in full with its own call, in
                        // repository editor context.
                        SOURCEVM sourceVM = dataService.GetSource(item.SOURCEID, null, EEditorContext.Repository);

                        Sources.Add(new RptSource(sourceVM, dataService, srcSvc));
                    }
                }
            }


            if (showTasks)
            {
                // Each task panel row is copied into a report task, as for the other record roots.
                List<TaskPanelRecord> outList = dataService.GetTaskPanelData(REPOSITORYID, EEditorContext.Repository, EResearchTargetType.Unspecified);

                // A null result adds no tasks; rows go through the panel-record constructor, so
                // their source and repository names are empty.
                if (outList != null)
                {
                    foreach (TaskPanelRecord taskPanel in outList)
                    {
                        RptResearchTask rptTask = new RptResearchTask(new TaskPanelRecordVM(taskPanel), dataService);
                        Tasks.Add(rptTask);
                    }
                }
            }


            if (showExternalLinks)
            {
                // REPOSITORYID is the inherited value already set by the base constructor; the
                // returned list is enumerated without a null check, so the call must return a
                // list, possibly empty.
                List<ExtFileListItemModel> extFileItems = dataService.GetReportExtFileListItems(this.REPOSITORYID, 5L);

                foreach (ExtFileListItemModel item in extFileItems)
                {
                    ExtLinks.Add(new RptExternalFile(item, dataService));
                }
            }
        }

        #endregion
    }
}
