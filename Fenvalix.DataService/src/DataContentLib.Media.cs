using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Windows;
using MEDIA = Fenvalix.DataAccess.MEDIA;
using OWNERMEDIALINK = Fenvalix.DataAccess.OWNERMEDIALINK;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Contains the logic to orchestrate the interaction between the presentation layer (where one might find wrapper classes for the UI) and the data layer (the entity objects in the database) when the core data types are involved.
    /// </summary>
    public partial class DataContentLib
    {
        #region Prepping and Adding Media
        /// <summary>
        /// This method accomplishes the transfer of a media item (a file, document, photo, video) from the local file system to the Fenvalix repository.  At the time of transfer it extracts as much metadata as possible while accessing the file.  Then it saves all the information to the database.
        /// </summary>
        /// <param name="mediaLinks">List of media links that will contain the new media item</param>
        /// <param name="recordID">The ID of the object that owns the list of media items.  Typically this is a document, source, labmaterial, or repository record.</param>
        /// <param name="hosttype">The type of object that owns the list of media items.  Typically this is a document, source, labmaterial, or repository record but for certain media attachments it could be something else.  For example when we attach a PDF of a legal brief to a case record.</param>
        /// <param name="filePath">The directory path and file name or url to attach</param>
        /// <param name="mediaId">
        /// Specify -1 to create a new Media record or the mediaID of an existing Media record.  
        /// The database is searched for an existing media record that matches the file path provided.
        /// In either case of an existing record that you want to reuse, the new link will use the metadata values stored on the existing record where they are present.
        /// If you need to create a new media item for content that is different from the existing media specify a null or -1 here.
        /// </param>
        /// <param name="copyMsg">A message object created by the Message Factory class.  Indicates a copy action.  Some properties of the message may or may not be populated depending on the implementation of the message factory used to prepare it.  This method will make sane determinations according to what is provide in the message.</param>
        /// <returns>Boolean to indicate whether the media link object was added to the collection or not</returns>
        /// <example>
        /// The function is designed for these use cases:
        ///   Examine a file to determine its type and gather all available metadata.  (Conventional Photo / Video / Document / Other type files are supported)
        ///   Allow the media (the physical file in the file system) to be linked to more than one place in the software.
        ///   Allow the link between the media and other items in the software to set up a sequence so that the file is one of many related files (example: one source document with many photographs or source pages).
        /// </example>
        internal bool AddNewMediaLink(ChangeTrackingCollection<MediaLinkModelVM> mediaLinks, long? recordID, EMediaOwnerType hosttype, string filePath, long? mediaId, AddNewMediaFileMessage copyMsg = null)
        {
            // The media type picks the default viewer: Html, Image, Text and Wave open in the
            // built-in viewer, every other type, including ones added later, falls to the system
            // viewer. The thumbnail step further down can still force the system viewer when only
            // an icon is produced.
            var fileType = DataSvc.MediaService().DetermineMediaType(filePath);
            bool useSystemViewer;
            switch (fileType)
            {
                case EMediaType.Html:
                case EMediaType.Picture:
                case EMediaType.Text:
                case EMediaType.Audio:
                    useSystemViewer = false;
                    break;
                case EMediaType.Video:
                case EMediaType.Text_Transcript:
                case EMediaType.Text_OCR:
                case EMediaType.Document:
                    useSystemViewer = true;
                    break;
                default:
                    useSystemViewer = true;
                    break;
            }
            byte[] thumbnail = null;
            double thumbheight = 100;
            double thumbwidth = 100;

            long? createdById = DataSvc.GetCurrentResearcher().RESEARCHERID;
            DateTime? createddate = DateTime.Now.ToUniversalTime();
            long? updatedById = DataSvc.GetCurrentResearcher().RESEARCHERID;
            DateTime? updatedDate = DateTime.Now.ToUniversalTime();
            // A null mediaId becomes -2, distinct from the caller's -1, so it can be told apart
            // before being normalised to -1 at the end of the method.
            long mediaId_internal = mediaId ?? -2;

            // Create objects populated with the available metadata
            string title = (copyMsg != null) ? copyMsg.Title : string.Empty;
            string tags = (copyMsg != null) ? copyMsg.Tags : string.Empty;

            string author = string.Empty;
            string dateTaken = String.Empty;
            string subject = String.Empty;
            string comment = String.Empty;
            string pixelData = String.Empty;
            string viewSettings = String.Empty;
            string fileRef = (copyMsg != null) ? copyMsg.FileRef : string.Empty;

            // Reset the temporary title, so that we will get the files that are just named "No filepath or URL for this item." handled by other properties as though blank.
            if (filePath != null && !String.IsNullOrEmpty(filePath) && string.Compare(title, "No filepath or URL for this item.", true) == 0)
                title = string.Empty;

            // Web links skip the path check and the embedded metadata read, so their title, author
            // and tags come only from the copy message or an existing media record.
            if (fileType != EMediaType.URL)
            {
                FileMetaData fileMetaDataTags;
                // A non-empty path that fails the legitimacy check stops the add with an error
                // dialog. An empty path passes through and is still read for metadata.
                if (!string.IsNullOrEmpty(filePath) && !PathEx.IsFilePathLegitimate(filePath, out string pathMessage, out string pathTitle, out Exception pathError))
                {
                    DataSvc.DialogService().ShowErrorMessage(pathMessage, pathTitle, null);
                    return false;
                }
                // Get any available metadata the file may have embedded inside (for certain files that support this feature)
                fileMetaDataTags = DataSvc.MediaService().ReadMetaData(filePath);

                // Embedded metadata wins over the copy message's title and tags, but only where
                // the file supplies a non-empty value.
                if (fileMetaDataTags != null)
                {
                    if (!string.IsNullOrEmpty(fileMetaDataTags.Title))
                        title = fileMetaDataTags.Title;
                    if (!string.IsNullOrEmpty(fileMetaDataTags.Author))
                        author = fileMetaDataTags.Author;
                    if (!string.IsNullOrEmpty(fileMetaDataTags.DateTaken))
                        dateTaken = fileMetaDataTags.DateTaken;
                    if (!string.IsNullOrEmpty(fileMetaDataTags.Keywords))
                        tags = fileMetaDataTags.Keywords;
                    if (!String.IsNullOrEmpty(fileMetaDataTags.Comment))
                        comment = fileMetaDataTags.Comment;
                    if (!String.IsNullOrEmpty(fileMetaDataTags.Subject))
                        subject = fileMetaDataTags.Subject;
                    // The size line is built whenever metadata is returned, even if width, height
                    // or Dpi are empty or zero, so it always reaches the description in that case.
                    pixelData = string.Format("{0} pixels wide x {1} pixels high ({2}) Dpi", fileMetaDataTags.PixelWidth, fileMetaDataTags.PixelHeight, fileMetaDataTags.Dpi);
                }
            }
            // if the title is empty that will cause problems
            if (string.IsNullOrEmpty(title))
            {
                // For files the title falls back to the file name. If that is empty, for example a
                // path ending in a separator, the whole path is used.
                if (fileType != EMediaType.URL)
                    title = Path.GetFileName(filePath);
                if (string.IsNullOrEmpty(title) && !string.IsNullOrEmpty(filePath))
                    title = filePath;
                if (fileType == EMediaType.URL && !string.IsNullOrEmpty(title))
                {
                    // Get the website address, using the URL structure
                    title = title.Replace("//", @"><");
                    int indexOfWebsite = title.IndexOf("/");

                    if (indexOfWebsite <= 0 || indexOfWebsite > title.Length)
                        indexOfWebsite = title.Length;

                    int indexWebsiteStart = title.IndexOf(@"><");
                    if (indexWebsiteStart == -1)
                        indexWebsiteStart = 0;
                    else
                        indexWebsiteStart += 2;

                    // The substring needs a length, not an end index, so the slash position is
                    // made relative to the host start.
                    if (indexOfWebsite > indexWebsiteStart)
                    {
                        indexOfWebsite -= indexWebsiteStart;
                    }

                    title = title.Substring(indexWebsiteStart, indexOfWebsite);
                }
            }

            if (!string.IsNullOrEmpty(filePath))
            {
                // Reuse a stored media record with this path. Its non-empty title, tags, author
                // and filing reference, and its type, thumbnail, view settings and audit fields,
                // replace what was gathered above, so the same file keeps the same details
                // wherever it is linked.
                List<MEDIA> mediaSummaries = DataSvc.GetDataAccess().GetMediaByName(filePath, mediaId_internal).ToList();

                var vm = mediaSummaries.FirstOrDefault();
                if (vm != null)
                {
                    // A match with a null MEDIAID becomes 0, which the later checks treat as an
                    // existing record.
                    mediaId_internal = vm.MEDIAID ?? 0;
                    title = string.IsNullOrEmpty(vm.TITLE) ? title : vm.TITLE;
                    tags = string.IsNullOrEmpty(vm.TAGS) ? tags : vm.TAGS;
                    author = string.IsNullOrEmpty(vm.MADEBY) ? author : vm.MADEBY;
                    fileRef = string.IsNullOrEmpty(vm.FILINGREF) ? fileRef : vm.FILINGREF;
                    fileType = (EMediaType)vm.MEDIATYPE;
                    thumbnail = vm.THUMBNAIL;
                    thumbheight = vm.THUMBHEIGHT;
                    thumbwidth = vm.THUMBWIDTH;
                    viewSettings = vm.VIEWSETTINGS;
                    createdById = vm.CREATEDBYID == null ? DataSvc.GetCurrentResearcher().RESEARCHERID : vm.CREATEDBYID;
                    createddate = vm.CREATEDDATE == null ? DateTime.Now.ToUniversalTime() : vm.CREATEDDATE;
                    updatedById = vm.UPDATEDBYID == null ? DataSvc.GetCurrentResearcher().RESEARCHERID : vm.UPDATEDBYID;
                    updatedDate = vm.UPDATEDDATE == null ? DateTime.Now.ToUniversalTime() : vm.UPDATEDDATE;
                }
            }
            var mediaLinkMdl = new StringBuilder();
            // A description in the copy message is used as is. Otherwise the description is built
            // from the embedded details, one labelled block per non-empty value, with a new line
            // between blocks only after the first one.
            if (copyMsg != null && !string.IsNullOrEmpty(copyMsg.Description))
            {
                mediaLinkMdl = mediaLinkMdl.Append(copyMsg.Description);
            }
            else
            {
                //Add the subject line to the description and format it for display
                if (!string.IsNullOrEmpty(subject))
                {
                    mediaLinkMdl.Append("Subject:" + Environment.NewLine);
                    mediaLinkMdl.Append(subject);
                }
                //Add the Comment to the description and format it for display

                if (!string.IsNullOrEmpty(comment))
                {
                    if (mediaLinkMdl.Length > 0)
                    {
                        mediaLinkMdl.Append(Environment.NewLine);
                    }
                    mediaLinkMdl.Append("Comment:" + Environment.NewLine);
                    mediaLinkMdl.Append(comment);
                }

                //Add the Author name to the description and format it for display
                if (!string.IsNullOrEmpty(author))
                {
                    if (mediaLinkMdl.Length > 0)
                    {
                        mediaLinkMdl.Append(Environment.NewLine);
                    }
                    mediaLinkMdl.Append("Made by:  " + author);
                }

                //Add the date taken to the description and format it for display
                if (!string.IsNullOrEmpty(dateTaken))
                {
                    if (mediaLinkMdl.Length > 0)
                    {
                        mediaLinkMdl.Append(Environment.NewLine);
                    }
                    mediaLinkMdl.Append("Date Taken:  " + dateTaken);
                }


                //Add the pixel data to the description and format it for display
                if (!string.IsNullOrEmpty(pixelData))
                {
                    if (mediaLinkMdl.Length > 0)
                    {
                        mediaLinkMdl.Append(Environment.NewLine);
                    }
                    mediaLinkMdl.Append("Size:  " + pixelData);
                }
            }

            MediaLinkModel ownerMediaLink = new MediaLinkModel
            {
                MediaLink = new Fenvalix.Models.OWNERMEDIALINK
                {
                    LINKID = -2, /* we want to create a new link here, later on the save-back methods will assert the actual link ID from the database.*/
                    ATTACHID = -1, // A null would make the object not be added into its collection on the document.
                    SEQUENCENO = mediaLinks.Count,
                    ATTACHTYPE = (int)hosttype,
                    MEDIAID = mediaId_internal,
                    DESCRIPTION = mediaLinkMdl.ToString(),
                    USESYSTEMVIEWER = useSystemViewer,

                    CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                },
                Media = new Fenvalix.Models.MEDIA
                {
                    MEDIAID = mediaId_internal,
                    FILEPATH = filePath,
                    MEDIATYPE = (int)fileType,
                    TITLE = title,
                    TAGS = tags,
                    MADEBY = author,
                    FILINGREF = fileRef,
                    VIEWSETTINGS = viewSettings,
                    THUMBNAIL = thumbnail,
                    THUMBHEIGHT = thumbheight,
                    THUMBWIDTH = thumbwidth,
                    CREATEDBYID = createdById,
                    CREATEDDATE = createddate,
                    UPDATEDBYID = updatedById,
                    UPDATEDDATE = updatedDate
                },
                IsPrimary = false
            };

            // The comparison uses an upper-cased copy of the path. The stored FILEPATH keeps its
            // original case.
            if (filePath != null && !string.IsNullOrEmpty(filePath))
            {
                filePath = filePath.ToUpper();
                // Any path starting with http or www gets the full path as its title when the
                // title is still empty, whatever type was detected.
                if (filePath.StartsWith("HTTP") || filePath.StartsWith("WWW"))
                {
                    if (string.IsNullOrEmpty(ownerMediaLink.Media.TITLE))
                        ownerMediaLink.Media.TITLE = ownerMediaLink.Media.FILEPATH;
                }
            }

            // Assign the link to the record object that is hosting it
            ownerMediaLink.MediaLink.ATTACHID = recordID;
            // If there is no associated thumbnail, make one we can use going forward
            double thumbHeight = 0.0;
            double thumbWidth = 0.0;
            bool isIconOnly = false;
            // A reused media record keeps its stored thumbnail. Only media without one get a new
            // thumbnail, and an icon-only result switches this link to the system viewer.
            if (ownerMediaLink.Media.THUMBNAIL == null)
            {
                ownerMediaLink.Media.THUMBNAIL = DataSvc.MediaService().CreateThumbnailBytes(ownerMediaLink.Media.FILEPATH, (EMediaType)ownerMediaLink.Media.MEDIATYPE, out thumbHeight, out thumbWidth, out isIconOnly);
                ownerMediaLink.Media.THUMBHEIGHT = thumbHeight;
                ownerMediaLink.Media.THUMBWIDTH = thumbWidth;
                if (isIconOnly) ownerMediaLink.MediaLink.USESYSTEMVIEWER = true;
            }
            string msg;
            // Duplicates are refused for documents, sources and repositories. The path must not
            // already be in the collection, and it must not be in the removed items, because the
            // pending delete would run at save time after the re-add and could take the shared
            // media with it. Comparison is exact and case-sensitive. Other owner types are never
            // checked, so duplicates are allowed there.
            switch (hosttype)
            {
                case EMediaOwnerType.DOCUMENT:
                    msg = "This file is already linked to this document.";
                    foreach (MediaLinkModelVM item in mediaLinks)
                    {
                        if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                        {
                            DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                            return false;
                        }
                    }
                    msg = "This file was just removed.  The document must be saved before the file can be added back.";
                    if (mediaLinks.RemovedItems != null)
                    {
                        foreach (MediaLinkModelVM item in mediaLinks.RemovedItems)
                        {
                            if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                            {
                                DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                                return false;
                            }
                        }
                    }
                    break;
                case EMediaOwnerType.SOURCE:
                    msg = "This file is already linked to this source.";
                    foreach (MediaLinkModelVM item in mediaLinks)
                    {
                        if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                        {
                            DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                            return false;
                        }
                    }
                    msg = "This file was just removed.  The source must be saved before the file can be added back.";
                    if (mediaLinks.RemovedItems != null)
                    {
                        foreach (MediaLinkModelVM item in mediaLinks.RemovedItems)
                        {
                            if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                            {
                                DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                                return false;
                            }
                        }
                    }
                    break;
                case EMediaOwnerType.REPOSITORY:
                    msg = "This file is already linked to this repository.";
                    foreach (MediaLinkModelVM item in mediaLinks)
                    {
                        if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                        {
                            DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                            return false;
                        }
                    }
                    msg = "This file was just removed.  The repository must be saved before the file can be added back.";
                    if (mediaLinks.RemovedItems != null)
                    {
                        foreach (MediaLinkModelVM item in mediaLinks.RemovedItems)
                        {
                            if (item.Media.FILEPATH == ownerMediaLink.Media.FILEPATH)
                            {
                                DataSvc.DialogService().ShowWarningMessage(msg, "Media File Not Added", null);
                                return false;
                            }
                        }
                    }
                    break;
                default:
                    msg = "This file is already connected.";
                    break;
            }
            var newVM = new MediaLinkModelVM(ownerMediaLink)
            {
                DateTaken = dateTaken,
                Size = pixelData,
                Subject = subject,
            };
            // The -2 marker means no stored record was found, so it becomes -1 to ask for a new
            // media record on save. The link always starts as new (-1) and points at the same
            // media ID.
            if (newVM.Media.MEDIAID == -2) newVM.Media.MEDIAID = -1;
            newVM.MediaLink.LINKID = -1;
            newVM.MediaLink.MEDIAID = newVM.Media.MEDIAID;
            mediaLinks.Add(newVM);
            return true;
        }
        #endregion
        #region Saving Media related Object data
        /// <summary>
        /// Commit the changes to a media item to the database
        /// </summary>
        /// <param name="mediaVM">The media item as it appears in the user interface</param>
        internal void SaveMedia(MEDIAVM mediaVM, bool showWarning = true)
        {
            // A blank path is saved as an empty string, not null, after an optional warning that
            // names the item by title.
            if (string.IsNullOrEmpty(mediaVM.FILEPATH))
            {
                if (showWarning)
                {
                    // This condition has proven uncommon enough that we can inform the user which media item was discovered with a blank file path
                    string gripe = "Warning: A media item you are saving has a blank file path. (" + mediaVM.TITLE + ")";
                    DataSvc.DialogService().ShowWarningMessage(gripe, "No file specified for media item", null);
                }
                mediaVM.FILEPATH = "";
            }
            // Expand the portable prefix on the stored file path into the media folder
            var origPath = DataSvc.GetDataAccess().GetMediaPath();
            // Paths stored with a leading "..." are made relative to the media folder, e.g.
            // "...\photos\a.jpg" is rebuilt from the media folder and "\photos\a.jpg". Nothing
            // happens when no media folder is set.
            if (!String.IsNullOrEmpty(origPath) && !String.IsNullOrEmpty(mediaVM.FILEPATH) && mediaVM.FILEPATH.StartsWith("..."))
                mediaVM.FILEPATH = TextUtils.BuildFilePath(origPath, mediaVM.FILEPATH.Substring(3));

            // The 1) method is that when the user has changed an URI or file path we might need to assign a new media record because the changed media
            //        could be linked to multiple records and we do not want that linkage to be damaged.
            //
            // The 2) method is that we check the database for another non-deleted media record with this very name.

            if (mediaVM.MEDIAID >= 0)
            {
                // A changed path on media used by more than one link gets a new record, so the
                // other links keep the old file.
                if (mediaVM.FILEPATHIsChanged && DataSvc.GetDataAccess().GetMediaUseByID(mediaVM.MEDIAID).Count > 1)
                    mediaVM.MEDIAID = -1; // What we are doing here is saying to definitely create a new media record, because the user has probably meant the edit for only one location the media is used.
            }
            else
            {
                // New media first try to reuse a record matching the path as first loaded, then
                // one matching the current path. Only when neither exists is a new record
                // inserted.
                var existingRecord1 = DataSvc.GetDataAccess().GetMediaByName(mediaVM.FILEPATHOriginalValue, -1).FirstOrDefault();
                if (existingRecord1 != null)
                    mediaVM.MEDIAID = existingRecord1.MEDIAID.GetValueOrDefault();
                else
                {
                    var existingRecord2 = DataSvc.GetDataAccess().GetMediaByName(mediaVM.FILEPATH, -1).FirstOrDefault();
                    if (existingRecord2 != null)
                        mediaVM.MEDIAID = existingRecord2.MEDIAID.GetValueOrDefault();
                }
            }

            // If the insert fails, the error is logged and shown and MEDIAID stays negative, so a
            // link saved afterwards refers to a negative media ID.
            if (mediaVM.MEDIAID < 0)
            {
                try
                {
                    var newMedia = new MEDIA
                    {
                        FILEPATH = mediaVM.FILEPATH,
                        MEDIATYPE = mediaVM.MEDIATYPE,
                        TITLE = mediaVM.TITLE ?? string.Empty,
                        TAGS = mediaVM.TAGS ?? string.Empty,
                        MADEBY = mediaVM.MADEBY ?? string.Empty,
                        FILINGREF = mediaVM.FILINGREF ?? string.Empty,
                        THUMBNAIL = mediaVM.THUMBNAIL,
                        THUMBHEIGHT = (int)mediaVM.THUMBHEIGHT,
                        THUMBWIDTH = (int)mediaVM.THUMBWIDTH,
                        VIEWSETTINGS = mediaVM.VIEWSETTINGS ?? string.Empty,
                        CREATEDBYID = mediaVM.CREATEDBYID != null ? mediaVM.CREATEDBYID : DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = mediaVM.CREATEDDATE != null ? mediaVM.CREATEDDATE : DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = mediaVM.UPDATEDBYID != null ? mediaVM.UPDATEDBYID : DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = mediaVM.UPDATEDDATE != null ? mediaVM.UPDATEDDATE : DateTime.Now.ToUniversalTime()
                    };
                    mediaVM.MEDIAID = DataSvc.GetDataAccess().InsertRecord(newMedia);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The new media item could not be added to the database.", "Contact Fenvalix support.", err.Message, true, null);
                }
            }
            else if (mediaVM.IsChanged)
            {
                try
                {
                    // An update keeps the original creator and creation date and stamps the
                    // current researcher and time as the updater.
                    var newMedia = new MEDIA
                    {
                        MEDIAID = mediaVM.MEDIAID,
                        FILEPATH = mediaVM.FILEPATH,
                        MEDIATYPE = mediaVM.MEDIATYPE,
                        TITLE = mediaVM.TITLE ?? string.Empty,
                        TAGS = mediaVM.TAGS ?? string.Empty,
                        MADEBY = mediaVM.MADEBY,
                        FILINGREF = mediaVM.FILINGREF,
                        THUMBNAIL = mediaVM.THUMBNAIL,
                        THUMBHEIGHT = (int)mediaVM.THUMBHEIGHT,
                        THUMBWIDTH = (int)mediaVM.THUMBWIDTH,
                        VIEWSETTINGS = mediaVM.VIEWSETTINGS ?? string.Empty,
                        CREATEDBYID = mediaVM.CREATEDBYID,
                        CREATEDDATE = mediaVM.CREATEDDATE,
                        UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord(newMedia);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The modified media item is missing from the database.", "Contact Fenvalix support.  Database may be corrupt.", err.Message, true, null);
                }
            }
        }
        /// <summary>
        /// Commit the changes to a media link item to the database
        /// </summary>
        /// <param name="mediaLink">The media link item as it appears in the user interface</param>
        internal void SaveMediaLink(OWNERMEDIALINKVM mediaLink)
        {
            // A negative LINKID marks a link not yet in the database. The insert writes the new ID
            // back so a second save updates instead of inserting again.
            if (mediaLink.LINKID < 0)
            {
                try
                {
                    var newLink = new OWNERMEDIALINK
                    {
                        ATTACHID = mediaLink.ATTACHID,
                        MEDIAID = mediaLink.MEDIAID,
                        SEQUENCENO = mediaLink.SEQUENCENO,
                        ATTACHTYPE = mediaLink.ATTACHTYPE,
                        DESCRIPTION = mediaLink.DESCRIPTION ?? string.Empty,
                        USEEXTERNALVIEWER = (short)((mediaLink.USESYSTEMVIEWER != null && mediaLink.USESYSTEMVIEWER == true) ? 1 : 0),
                        CREATEDBYID = mediaLink.CREATEDBYID != null ? mediaLink.CREATEDBYID : DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = mediaLink.CREATEDDATE != null ? mediaLink.CREATEDDATE : DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = mediaLink.UPDATEDBYID != null ? mediaLink.UPDATEDBYID : DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = mediaLink.UPDATEDDATE != null ? mediaLink.UPDATEDDATE : DateTime.Now.ToUniversalTime()
                    };
                    mediaLink.LINKID = DataSvc.GetDataAccess().InsertRecord(newLink);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The new media link could not be added to the database.", "Contact Fenvalix support.", err.Message, true, null);
                }
            }
            else if (mediaLink.IsChanged)
            {
                try
                {
                    var newLink = new OWNERMEDIALINK
                    {
                        LINKID = mediaLink.LINKID,
                        ATTACHID = mediaLink.ATTACHID,
                        MEDIAID = mediaLink.MEDIAID,
                        SEQUENCENO = mediaLink.SEQUENCENO,
                        ATTACHTYPE = mediaLink.ATTACHTYPE,
                        DESCRIPTION = mediaLink.DESCRIPTION ?? string.Empty,
                        USEEXTERNALVIEWER = (short)((mediaLink.USESYSTEMVIEWER != null && mediaLink.USESYSTEMVIEWER == true) ? 1 : 0),
                        CREATEDBYID = mediaLink.CREATEDBYID,
                        CREATEDDATE = mediaLink.CREATEDDATE,
                        UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    DataSvc.GetDataAccess().UpdateRecord(newLink);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage("The modified media link is missing from the database.", "Contact Fenvalix support.", err.Message, true, null);
                }
            }
        }
        /// <summary>
        /// Save a single mediaLinkVM to the database (by way of creating or updating Media (and saving relevant data in Media) then creating or updating OwnerMedia
        /// as banks of logic that differ depending on the value of items in the passed VM.
        /// </summary>
        /// <param name="mediaLink">The MediaLink item from the properties grid from which to extract and save data.  Either the media wrapper (which contains ID, path, and type info)
        /// or the MediaLink wrapper (which contains linking descriptions and other metadata about hte relationship only; while ID is mostly used to assure the relationship does not
        /// already exist) may need to be changed. It is assumed that copy has already been performed, and that any new paths or other changed elements have been saved.</param>
        internal void SaveMediaLinkModel(MediaLinkModelVM mediaLink)
        {
            // Unchanged links that already point at stored media are skipped entirely.
            if (mediaLink.IsChanged == true || mediaLink.MediaLink.MEDIAID < 0)
            {
                // Validate the media exists, because MEDIA ID can become corrupted (set to -1) during media edits/cancels or when creating a new media record so we can switch copy rules but the user wants to then "use existing".
                if (mediaLink.Media != null && mediaLink.Media.MEDIAID > 0 && DataSvc.GetDataAccess().GetRecord<MEDIA>(mediaLink.Media.MEDIAID) == null )
                {
                    DataSvc.DialogService().ShowErrorMessage("Media record cannot be linked at this time. Exit the editor and then try again.", "Media Linking Failure", null);
                    return;
                }
                if (mediaLink.Media.IsChanged == true || mediaLink.Media.MEDIAID < 0)
                    SaveMedia(mediaLink.Media);

                // Copied even when the media was not saved, so the link matches the media wrapper.
                mediaLink.MediaLink.MEDIAID = mediaLink.Media.MEDIAID;
                if (mediaLink.MediaLink.IsChanged == true)
                    SaveMediaLink(mediaLink.MediaLink);
            }
        }
        #endregion
        #region Saving Owner and Media Link ID updates
        /// <summary>
        /// During creation of a new item in the database (so that the item can be used as an owner of the source and media in question)
        /// we need to update the wrappers for the source and media, which are getting added before the new item is fetched.
        /// </summary>
        /// <param name="MediaLinksVM"></param>
        internal void SaveMediaChanges(ChangeTrackingCollection<MediaLinkModelVM> MediaLinksVM)
        {
            // Saves media only, so the media IDs exist before the owner's links are written. The
            // links themselves are saved later by SaveMediaLinks.
            foreach (var mediaLink in MediaLinksVM.AddedItems)
            {
                if (mediaLink.Media.IsChanged)
                {
                    SaveMedia(mediaLink.Media);
                    mediaLink.Media.AcceptChanges();
                    mediaLink.MediaLink.MEDIAID = mediaLink.Media.MEDIAID;
                }
            }
            foreach (var mediaLink in MediaLinksVM.ModifiedItems)
            {
                // Modified items that were later removed from the collection are skipped.
                if (MediaLinksVM.Contains(mediaLink))
                {
                    if (mediaLink.Media.IsChanged)
                    {
                        SaveMedia(mediaLink.Media);
                        mediaLink.Media.AcceptChanges();
                        mediaLink.MediaLink.MEDIAID = mediaLink.Media.MEDIAID;
                    }
                }
            }
        }
        /// <summary>
        /// During creation of a new item in the database (so that the item can be used as an owner of media links)
        /// we need to update the wrappers for the media links, which are getting added before the new item is fetched.
        /// </summary>
        /// <param name="attachID"></param>
        /// <param name="MediaLinksVM"></param>
        internal void UpdateMediaLinkAttachIDs(long attachID, ChangeTrackingCollection<MediaLinkModelVM> MediaLinksVM)
        {
            // Any link with a null or negative ATTACHID is pointed at the newly created owner.
            // Links that already have an owner are left alone.
            foreach (var mediaLink in MediaLinksVM)
            {
                if (mediaLink.MediaLink.ATTACHID == null || mediaLink.MediaLink.ATTACHID < 0)
                    mediaLink.MediaLink.ATTACHID = attachID;
            }
        }
        /// <summary>
        /// Removals run first so a media record freed by a removed link is deleted before additions
        /// and changes are saved. Media still used elsewhere are kept. AcceptChanges at the end
        /// clears the added, removed and modified lists.
        /// </summary>
        internal void SaveMediaLinks(ChangeTrackingCollection<MediaLinkModelVM> MediaLinksVM)
        {
            // performing removals first, then additions, then changes
            foreach (var mediaLink in MediaLinksVM.RemovedItems)
            {
                // A removed link that was never saved has nothing to delete, but its media may
                // still be orphaned and is deleted if no link uses it.
                if (mediaLink.MediaLink.LINKID > -1)
                {
                    DeleteMediaLink(mediaLink.MediaLink);
                    // DeleteMediaLink may already have deleted this media, and in that case this
                    // check finds no use and calls DeleteMedia a second time.
                    if(MediaInUse(mediaLink.Media.MEDIAID).Count == 0)
                        DeleteMedia(mediaLink.Media.MEDIAID);
                }
                else if (mediaLink.Media.MEDIAID > -1 && MediaInUse(mediaLink.Media.MEDIAID).Count == 0)
                    DeleteMedia(mediaLink.Media.MEDIAID);
            }
            foreach (var mediaLink in MediaLinksVM.AddedItems)
            {
                SaveMediaLinkModel(mediaLink);
            }
            foreach (var mediaLink in MediaLinksVM.ModifiedItems)
            {
                if (MediaLinksVM.Contains(mediaLink)) SaveMediaLinkModel(mediaLink);
            }
            MediaLinksVM.AcceptChanges();
        }
        private void DeleteMediaLink(OWNERMEDIALINKVM ownerlink)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteRecord<OWNERMEDIALINK>(ownerlink.LINKID);
                // If this delete has orphaned the related media record, delete the media record from the database also
                if (ownerlink.MEDIAID != null && ownerlink.MEDIAID > 0)
                {
                    List<MediaLinkModel> usingMedia = DataSvc.GetDataAccess().GetMediaInUse(ownerlink.MEDIAID.GetValueOrDefault());
                    // A null result from the use lookup leaves the media in place.
                    if (usingMedia != null && usingMedia.Count == 0)
                        DeleteMedia(ownerlink.MEDIAID.GetValueOrDefault());
                }
            }
            catch (Exception err)
            {
                LogUtil.LogException(err);
                DataSvc.DialogService().ShowExceptionMessage("The media link to be deleted is missing from the database.", "Contact Fenvalix support.", err.Message, true, null);
            }
        }
        private List<MediaLinkModel> MediaInUse(long mediaID)
        {
            return  DataSvc.GetDataAccess().GetMediaInUse(mediaID);
        }
        private void DeleteMedia(long mediaID)
        {
            // Negative IDs are unsaved media and are ignored.
            if (mediaID >= 0)
            {
                try
                {
                    DataSvc.GetDataAccess().DeleteRecord<MEDIA>(mediaID);
                }
                catch (Exception err)
                {
                    LogUtil.LogException(err);
                    DataSvc.DialogService().ShowExceptionMessage(string.Format("The media item ({0}) to be deleted is missing from the database.", mediaID.ToString()), "Contact Fenvalix support.", err, true, null);
                }
            }
        }
        /// <summary>
        /// put the primary media data file record back on the properties view of the Document.  
        /// </summary>
        /// <param name="document"></param>
        internal void UpdateFilePath(DocumentDataModelVM document)
        {
            // Only documents made from these templates take their file path from the media links.
            // If there is no primary media then the first media should be selected for that spot
            document.FILEPATH = "";
            if (document.MediaLinks.Count > 0)
            {
                long? templateCode = document.TEMPLATECODE;
                // Only documents with these template codes take their path from the media links.
                if (templateCode == Constants.IMAGES_GROUP || templateCode == Constants.PHOTO_TEMPLATE || templateCode == Constants.MAP_TEMPLATE || templateCode == Constants.AUDIO_TEMPLATE || templateCode == Constants.VIDEO_TEMPLATE)
                {
                    // Take the primary item, otherwise take the first item in the list
                    if (document.PRIMARYMEDIAID != null && document.PRIMARYMEDIAID > 0)
                    {
                        foreach (var item in document.MediaLinks)
                        {
                            if (item.Media.MEDIAID == document.PRIMARYMEDIAID)
                            {
                                document.FILEPATH = item.Media.FILEPATH;
                                return;
                            }
                        }
                    }
                    // Falls back to the first link when there is no primary media or no link
                    // matches it.
                    document.FILEPATH = document.MediaLinks[0].Media.FILEPATH;
                }
            }
        }
        #endregion
        /// <summary>
        /// Table codes 1 to 4 select the lookup table. Any other code, or an ID with no record,
        /// returns an empty string.
        /// </summary>
        private string GetName(long nameid, int table)
        {
            // Switch on the table code, and get the name from the appropriate table
            switch (table)
            {
                case 1:
                    var record1 = DataSvc.GetDataAccess().GetRecord<NAME1LOOKUP>(nameid);
                    if (record1 != null)
                    {
                        return record1.NAMETEXT;
                    }
                    break;
                case 2:
                    var record2 = DataSvc.GetDataAccess().GetRecord<NAME2LOOKUP>(nameid);
                    if (record2 != null)
                    {
                        return record2.NAMETEXT;
                    }
                    break;
                case 3:
                    var record3 = DataSvc.GetDataAccess().GetRecord<NAME3LOOKUP>(nameid);
                    if (record3 != null)
                    {
                        return record3.NAMETEXT;
                    }
                    break;
                case 4:
                    var record4 = DataSvc.GetDataAccess().GetRecord<NAME4LOOKUP>(nameid);
                    if (record4 != null)
                    {
                        return record4.NAMETEXT;
                    }
                    break;

                default:
                    return string.Empty;

            }
            return string.Empty;
        }
    }
}
