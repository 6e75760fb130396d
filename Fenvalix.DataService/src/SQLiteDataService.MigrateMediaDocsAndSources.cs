/*
 * Migrates version 3 photo and map records, their media links and their source records into
 * version 4 documents, media links and sources. ProcessSources turns each v3 source dictionary
 * into a SOURCEVM, fills its field content from per-template descriptors and records the new ID in
 * XRefSources. ProcessMediaDocs reads XRefSources to attach sources, fills XRefMediaDocs with new
 * document IDs keyed to v3 PhotoFileIDs, and adds person and business subject links.
 * ProcessMediaLinks then reads XRefMediaDocs, XRefMedia and XRefPhotoIDMedia to insert
 * OWNERMEDIALINK rows, so the cross-reference dictionaries must be filled in that order before it
 * runs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using OWNERMEDIALINK = Fenvalix.DataAccess.OWNERMEDIALINK;
using TEMPLATE = Fenvalix.DataAccess.TEMPLATE;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Creates one v4 document for each v3 media record whose DocumentTypeID is above 126,
        /// copies its fields and subject links, saves it and records the new document ID against
        /// the v3 PhotoFileID in XRefMediaDocs. It reads XRefSources, XRefPeople and
        /// XRefBusinesses, so those must already be filled. If either descriptor template is
        /// unknown, the whole pass is abandoned before any document is created. Types above 126
        /// other than 127 and 129 still get a saved document, but without ProcessCommonDoc content
        /// or subject links.
        /// </summary>
        void ProcessMediaDocs(V3Migration v3Data)
        {
            // These template codes are used only to load the photo and map field descriptor sets;
            // the document's own template comes from GetTemplateCode below.
            const long photoTemplateCode = 50922030588982680L;
            const long mapTemplateCode = 50922030588526043L;
            // The v3 DocumentTypeIDs that choose which descriptor set is applied to a record's
            // fields and subject links.
            const int photoDocType = 127;
            const int mapDocType = 129;

            int recordCount = 0;
            int mediaDocCount = 0;
            // Threshold for yielding to the UI: each time XRefMediaDocs grows past it, it rises by
            // 200 and DBUtils.DoEvents runs.
            int count = 200;
            List<v3Media> mediaRecords = v3Data.Media;

            // Set progress bar
            BeginConversionTask("Processing Photo/Map Documents...", mediaRecords.Count);

            DocumentDataModelVM doc;
            List<CommonFieldModel> photoDescriptors, mapDescriptors;
            IEnumerable<CommonFieldModel> fieldDescs = _SQLiteDataAccess.GetTemplateV3FieldsInfoDescriptors(photoTemplateCode);
            // A null result means the template is unknown and the migration stops here, while an
            // empty list is only logged and records are still converted with no descriptors to
            // fill.
            if (fieldDescs != null)
            {
                photoDescriptors = fieldDescs.ToList();
                if (photoDescriptors.Count == 0)
                {
                    ConversionLogMessage($"Empty set of descriptors for templatecode {photoTemplateCode}.", ELogPriority.Information, true);
                }
            }
            else
            {
                ConversionLogMessage($"Version 3 has unidentified templatecode {photoTemplateCode}.", ELogPriority.Error, true);
                return;
            }

            fieldDescs = _SQLiteDataAccess.GetTemplateV3FieldsInfoDescriptors(mapTemplateCode);
            if (fieldDescs != null)
            {
                mapDescriptors = fieldDescs.ToList();
                if (mapDescriptors.Count == 0)
                {
                    ConversionLogMessage($"Empty set of descriptors for templatecode {mapTemplateCode}.", ELogPriority.Information, true);
                }
            }
            else
            {
                ConversionLogMessage($"Version 3 has unidentified templatecode {mapTemplateCode}.", ELogPriority.Error, true);
                return;
            }

            /*------------------------------------------------------------------------------------------*/
            //  Add primary media records
            /*------------------------------------------------------------------------------------------*/

            foreach (v3Media media in mediaRecords)
            {
                long v3_photoFileID = media.PhotoFileID;
                // Only document types above 126 become media documents; every other record just
                // advances the progress counter below.
                if (media.DocumentTypeID > 126)
                {
                    mediaDocCount++;
                    // Get the v4 Media Template code that corresponds to the v3 template.
                    long templateCode = GetTemplateCode(media.DocumentTypeID.ToString());

                    // Get new document w/model
                    doc = CreateNewDocument(templateCode);

                    // Set document identity property
                    doc.DocumentID = -1L;

                    // Start copying fields
                    // Source
                    doc.SOURCEID = null;
                    // A SourceID of zero or less means no source, so SOURCEID stays null; a
                    // positive ID missing from XRefSources is logged and the document is still
                    // saved without a source.
                    if (media.SourceID > 0)
                    {
                        if (XRefSources.ContainsKey(media.SourceID))
                        {
                            doc.SOURCEID = XRefSources[media.SourceID];
                            // The cast is safe here because SOURCEID was just assigned from
                            // XRefSources.
                            doc.SOURCE = GetSource((long)doc.SOURCEID);
                        }
                        else
                        { // This will be a true database integrity issue in v4
                            LogUtil.Log($"Version 3 source {media.SourceID} missing in v3 photo/map {v3_photoFileID}.", ELogPriority.Information);
                            ConversionLogMessage($"Source missing in version 3 database for version 3 document ID {v3_photoFileID}.", ELogPriority.Information, true);
                        }
                    }

                    // Record metadata
                    doc.CREATEDBYID = V4ResearcherID(media.UpdatedBy);
                    // The v3 record carries a single update user and date, so both the created and
                    // the updated stamps are taken from them.
                    doc.CREATEDDATE = V4UpdateDate(media.UpdateDate);
                    doc.UPDATEDBYID = V4ResearcherID(media.UpdatedBy);
                    doc.UPDATEDDATE = V4UpdateDate(media.UpdateDate);

                    // Keys are v3 field names that ProcessCommonDoc matches against the
                    // descriptors; the boolean checkboxes are stored as the strings "1" and "0".
                    var props = new Dictionary<string, string>
                    {
                        { "PhotoFile", media.PhotoFile },
                        { "MonthID", media.Month },
                        { "Day", media.Day },
                        { "Year", media.Year },
                        { "EventID", media.EventType },
                        { "SubjectID", media.Subject },
                        { "MediaFilePath", media.File },
                        { "Description", media.Description },
                        { "OriginalChk", media.OriginalChk ? "1" : "0" },
                        { "CopyChk", media.CopyChk ? "1" : "0" },
                        { "NegChk", media.NegChk ? "1" : "0" },
                        { "DigitizedChk", media.DigitizedChk ? "1" : "0" },
                        { "SlideChk", media.SlideChk ? "1" : "0" },
                        { "Size", media.Size }
                    };
                    // Only the two known types receive field content, each with its own descriptor
                    // set.
                    if (media.DocumentTypeID == photoDocType)
                    {
                        ProcessCommonDoc(props, doc, photoDescriptors);
                    }
                    else if (media.DocumentTypeID == mapDocType)
                    {
                        ProcessCommonDoc(props, doc, mapDescriptors);
                    }

                    /*---    Add people subject links  ---*/
                    List<Dictionary<string, string>> useThis = v3Data.GetDetailsForMediaDoc(v3_photoFileID,
                        media.DocumentTypeID, "People");
                    // The same index counter is used for people and then business links, so link
                    // positions run on without restarting. With two linked people at 0 and 1, the
                    // first business link gets index 2. The counter advances only when a link is
                    // actually processed.
                    int index = -1;
                    foreach (Dictionary<string, string> record in useThis)
                    {
                        long v3_personid = 0;
                        // A missing PersonID leaves 0 and the row is skipped; a present but
                        // non-numeric value makes long.Parse throw, ending the whole pass.
                        if (record.ContainsKey("PersonID")) { v3_personid = long.Parse(record["PersonID"]); }

                        if (v3_personid > 0)
                        {
                            if (XRefPeople.ContainsKey(v3_personid))
                            {
                                if (media.DocumentTypeID == photoDocType)
                                {
                                    index++;
                                    ProcessDocSubjLink(record, index, XRefPeople[v3_personid], doc,
                                        ESubjectType.Person, photoDescriptors);
                                }
                                else if (media.DocumentTypeID == mapDocType)
                                {
                                    index++;
                                    ProcessDocSubjLink(record, index, XRefPeople[v3_personid], doc,
                                        ESubjectType.Person, mapDescriptors);
                                }
                            }
                            else
                            {   // This should never happen
                                ConversionLogMessage(
                                    $"A person has no subject record (Fenvalix ID {v3_personid}) (linked to Photo/Map Document {media.PhotoFileID}).",
                                    ELogPriority.Information, true);
                            }
                        }
                    }
                    useThis.Clear();

                    /*---    Add business subject links  ---*/
                    if (XRefBusinesses.Count > 0)
                    {
                        // Business details are stored under the next type number, so a photo (127)
                        // reads its business rows with 128 and a map (129) reads them with 130.
                        long linkDocType = media.DocumentTypeID + 1; // It is always true in v3 DB structure
                        useThis = v3Data.GetDetailsForMediaDoc(v3_photoFileID, linkDocType, "Business");
                        foreach (Dictionary<string, string> record in useThis)
                        {
                            long v3_businessid = 0;
                            // Parsing follows the same rules as PersonID: a missing key skips the
                            // row and a non-numeric value throws.
                            if (record.ContainsKey("BusinessID")) { v3_businessid = long.Parse(record["BusinessID"]); }

                            if (v3_businessid > 0)
                            {
                                if (XRefBusinesses.ContainsKey(v3_businessid))
                                {
                                    if (media.DocumentTypeID == photoDocType)
                                    {
                                        index++;
                                        ProcessDocSubjLink(record, index, XRefBusinesses[v3_businessid], doc,
                                            ESubjectType.Business, photoDescriptors);
                                    }
                                    else if (media.DocumentTypeID == mapDocType)
                                    {
                                        index++;
                                        ProcessDocSubjLink(record, index, XRefBusinesses[v3_businessid], doc,
                                            ESubjectType.Business, mapDescriptors);
                                    }
                                }
                                else
                                {   // This should never happen
                                    ConversionLogMessage(
                                        $"A business has no subject record (Fenvalix ID {v3_businessid}) (linked to Photo/Map Document {media.PhotoFileID}).",
                                        ELogPriority.Information, true);
                                }
                            }
                        }
                        useThis.Clear();
                    }

                    // Save the new document
                    DataContentLib.SaveDocumentModel(doc, true);

                    // Save the cross-reference
                    XRefMediaDocs.Add(doc.DocumentID, v3_photoFileID);
                }
                // This check runs for every media record, including skipped ones, but the
                // threshold only moves as documents are added. For example, after the 201st
                // document count becomes 400.
                if (XRefMediaDocs.Count > count)
                {
                    count += 200;
                    DBUtils.DoEvents();
                }
                // recordCount drives the progress bar over every media record, while mediaDocCount
                // counts only the documents created for the summary message.
                ++recordCount;
                EndRowConversion(recordCount);
            }
            EndConversionTask();
            ConversionLogMessage($"Conversion of {mediaDocCount} Photo/Map Documents completed.", ELogPriority.Information, true);
            // Clears the current-document state that CreateNewDocument and SaveDocumentModel work
            // through, so the last migrated document is not left as current.
            ClearCurrentDocument();
        }

        /// <summary>
        /// Adds the v3 media_Documents Copied From Path records to corresponding v4 Media Documents and adds
        /// full size primary media records to v3 linked media
        /// </summary>
        void ProcessMediaLinks(V3Migration v3Data)
        {
            int recordCount = 0;
            List<v3Media> mediaRecords = v3Data.Media;
            List<v3DocPhotoLink> mediaLinks = v3Data.DocPhotoLinks;

            // The progress total is the media record count, but the loops below run over the links
            // and XRefMediaDocs.
            BeginConversionTask("Processing Document - People/Businesss links...", mediaRecords.Count);
            // Any exception, including a missing key in XRefPhotoIDMedia in the second loop, stops
            // all remaining links, is logged and shown to the user, and is not rethrown. The task
            // is still ended afterwards.
            try
            {
                /*------------------------------------------------------------------------------------------*/
                //  Add media links
                /*------------------------------------------------------------------------------------------*/
                foreach (v3DocPhotoLink link in mediaLinks)
                {
                    // RefType is cast straight to ERefType. Values with no case below leave
                    // mediaID at -1, so no row is inserted for them.
                    ERefType linkType = (ERefType)link.RefType;
                    long attachID = -1L;
                    long mediaID = -1L;
                    short useViewer;
                    string path;
                    // When the photo is unknown, the link is still inserted if XRefMedia maps the
                    // PhotoFileID, but with an empty path and the internal viewer.
                    if (!XRefPhotoIDMedia.ContainsKey(link.PhotoFileID))
                    {
                        LogUtil.Log($"Processing Media Links: PhotoFileID {link.PhotoFileID.ToString()} missing in Version 3 database.", ELogPriority.Information);
                        path = "";
                        useViewer = 0;
                    }
                    else
                    {
                        // XRefPhotoIDMedia holds positions in the Media list, not IDs, so it must
                        // have been built from this same list in the same order.
                        path = mediaRecords[XRefPhotoIDMedia[link.PhotoFileID]].File;
                        // Audio, video and text use the internal viewer (0), and every other media
                        // type uses an external viewer (1).
                        switch (MediaService().DetermineMediaType(path))
                        {
                            case EMediaType.Audio:
                            case EMediaType.Video:
                            case EMediaType.Text:
                                useViewer = 0;
                                break;

                            case EMediaType.Picture:
                            case EMediaType.MUSIC:
                            case EMediaType.MSOFFICE:
                            case EMediaType.PDF:
                            case EMediaType.Other:
                                useViewer = 1;
                                break;
                            default:
                                useViewer = 1;
                                break;
                        }
                    }
                    // Each case resolves the v3 owner through its own cross-reference. The media
                    // ID is looked up only when the owner exists, so a positive mediaID always
                    // comes with a valid attachID.
                    switch (linkType)
                    {
                        case ERefType.Document:
                            if (XRefDocuments.ContainsKey(link.RefID))
                            {
                                attachID = XRefDocuments[link.RefID];
                                if (XRefMedia.ContainsKey(link.PhotoFileID))
                                {
                                    mediaID = XRefMedia[link.PhotoFileID];
                                }
                            }
                            break;

                        case ERefType.Source:
                            if (XRefSources.ContainsKey(link.RefID))
                            {
                                attachID = XRefSources[link.RefID];
                                if (XRefMedia.ContainsKey(link.PhotoFileID))
                                {
                                    mediaID = XRefMedia[link.PhotoFileID];
                                }
                            }
                            break;

                        case ERefType.Repository:
                            if (XRefRepositories.ContainsKey(link.RefID))
                            {
                                attachID = XRefRepositories[link.RefID];
                                if (XRefMedia.ContainsKey(link.PhotoFileID))
                                {
                                    mediaID = XRefMedia[link.PhotoFileID];
                                }
                            }
                            break;

                        case ERefType.None:
                            break;
                    }
                    // Rows are written only when both the owner and the media were found. A link
                    // to an unmigrated owner or unmigrated media is dropped without a log entry.
                    if (mediaID >= 0)
                    {
                        OWNERMEDIALINK ownermedialink = new OWNERMEDIALINK
                        {
                            ATTACHID = attachID,
                            MEDIAID = mediaID,
                            SEQUENCENO = 0,
                            DESCRIPTION = link.Description,
                            ATTACHTYPE = (int)linkType,
                            USEEXTERNALVIEWER = useViewer,
                            CREATEDBYID = V4ResearcherID(link.UpdatedBy),
                            CREATEDDATE = V4UpdateDate(link.UpdateDate),
                            UPDATEDBYID = V4ResearcherID(link.UpdatedBy),
                            UPDATEDDATE = V4UpdateDate(link.UpdateDate)
                        };
                        // The link keeps the v3 description and user/date stamps, with SEQUENCENO
                        // fixed at 0.
                        _SQLiteDataAccess.InsertRecord(ownermedialink);
                    }
                }

                /*------------------------------------------------------------------------------------------*/
                //  Add Media Document Copied From Path records
                /*------------------------------------------------------------------------------------------*/
                foreach (KeyValuePair<long, long> mediaDoc in XRefMediaDocs)
                {
                    long mediaID = -1L;
                    short useViewer;
                    if (XRefMedia.ContainsKey(mediaDoc.Value))
                    {
                        mediaID = XRefMedia[mediaDoc.Value];
                    }
                    else
                    {
                        continue;
                    }

                    // The indexer throws if the PhotoFileID is absent from XRefPhotoIDMedia, and
                    // the catch below then ends this loop.
                    string path = mediaRecords[XRefPhotoIDMedia[mediaDoc.Value]].File;
                    EMediaType docMediaType = MediaService().DetermineMediaType(path);
                    switch (docMediaType)
                    {
                        case EMediaType.Audio:
                        case EMediaType.Video:
                        case EMediaType.Text:
                            useViewer = 0;
                            break;

                        case EMediaType.Picture:
                        case EMediaType.MUSIC:
                        case EMediaType.MSOFFICE:
                        case EMediaType.PDF:
                        case EMediaType.Other:
                            useViewer = 1;
                            break;
                        default:
                            useViewer = 1;
                            break;
                    }

                    // ATTACHTYPE 1 ties the media to the media document itself. Media documents
                    // with no mapped media were skipped above, so MEDIAID is always set here.
                    OWNERMEDIALINK ownermedialink = new OWNERMEDIALINK
                    {
                        ATTACHID = mediaDoc.Key,
                        MEDIAID = mediaID,
                        DESCRIPTION = "",
                        SEQUENCENO = 0,
                        ATTACHTYPE = 1,
                        USEEXTERNALVIEWER = useViewer,
                        CREATEDBYID = null,
                        CREATEDDATE = null,
                        UPDATEDBYID = GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    _SQLiteDataAccess.InsertRecord(ownermedialink);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DialogService().ShowExceptionMessage("The new media link could not be added to the database.",
                    "Contact Fenvalix support.", ex.Message, true);
            }
            EndConversionTask();
            ConversionLogMessage($"Conversion of {recordCount} Photo/Map Links completed.", ELogPriority.Information, true);
        }

        /// <summary>
        /// Returns the v4 media ID recorded in XRefMediaLinked for a file path, or null for a null
        /// or empty path or one that has not been recorded.
        /// </summary>
        long? GetPrimaryMediaID(string filepath)
        {
            if (!string.IsNullOrEmpty(filepath) && XRefMediaLinked.ContainsKey(filepath))
            {
                return XRefMediaLinked[filepath];
            }
            return null;
        }

        /// <summary>
        /// Maps v3 source document types 95 to 102 to the v4 source template constants. An empty
        /// string or any other number gives 0, and a non-numeric string makes long.Parse throw.
        /// </summary>
        long GetSrcTemplCode(string v3DocumentTypeID)
        {
            long temp = 0L;
            if (!string.IsNullOrEmpty(v3DocumentTypeID))
            {
                long v3code = long.Parse(v3DocumentTypeID);
                switch (v3code)
                {
                    case 95:
                        temp = Constants.SOURCE_TEMPLATE_BOOK;
                        break;

                    case 96:
                        temp = Constants.SOURCE_TEMPLATE_CERTIFICATE;
                        break;

                    case 97:
                        temp = Constants.SOURCE_TEMPLATE_DOCUMENT;
                        break;

                    case 98:
                        temp = Constants.SOURCE_TEMPLATE_IMAGE;
                        break;

                    case 99:
                        temp = Constants.SOURCE_TEMPLATE_JOURNAL;
                        break;

                    case 100:
                        temp = Constants.SOURCE_TEMPLATE_NEWSPAPER;
                        break;

                    case 101:
                        temp = Constants.SOURCE_TEMPLATE_REGISTER;
                        break;

                    case 102:
                        temp = Constants.SOURCE_TEMPLATE_WEBSITE;
                        break;

                    default:
                        break;
                }
            }
            return temp;
        }

        /// <summary>
        /// Creates one v4 source for each v3 source dictionary, fills its template fields and
        /// access date, saves it and records v3 SourceID against the new SOURCEID in XRefSources.
        /// Exceptions are not caught here, so a bad parse, an unknown repository, a duplicate ID or
        /// a template without descriptors stops the rest of the pass.
        /// </summary>
        void ProcessSources(V3Migration v3Data)
        {
            List<Dictionary<string, string>> v3Sources = v3Data.Sources;
            int count = 500;

            // Recreated on every call, so access dates from an earlier run are discarded; it
            // collects v3 SourceID to yyyymmdd for website sources.
            AccessDatesDict = new Dictionary<long, long>();
            ConversionLogMessage($"Found {v3Sources.Count} sources in version 3 database.", ELogPriority.Information, true);
            BeginConversionTask("Processing source (citation data) records...", v3Sources.Count);

            // Starting from null forces the descriptors to be loaded for the first source, and
            // they are reloaded only when the template code changes between consecutive sources.
            long? cachedSrcTmplCode = null;
            List<CiteFieldModel> descriptors = new List<CiteFieldModel>();
            // Maps each descriptor's v3 source field name to its index in descriptors, so v3 keys
            // can be matched to field descriptors.
            var dict2 = new Dictionary<string, int>();

            /*------------------------------------------------------------------------------------------*/
            //  Add source records
            /*------------------------------------------------------------------------------------------*/
            foreach (Dictionary<string, string> dict in v3Sources)
            {
                int accessMonth = 0;
                int accessDay = 0;
                int accessYear = 0;
                string lastAccess = "";
                // DocumentTypeID and SourceID must be present in every row, because indexing a
                // missing key throws.
                string v3DocumentTypeID = dict["DocumentTypeID"];
                long v3SourceID = long.Parse(dict["SourceID"]);
                long? repositoryID = null;
                if (dict.ContainsKey("IDAR"))
                {
                    // An empty IDAR means no repository. A non-empty one must parse and must exist
                    // in XRefRepositories, otherwise the indexer throws.
                    string strID = dict["IDAR"];
                    long v3_IDAR = 0;
                    if (!string.IsNullOrEmpty(strID))
                    {
                        v3_IDAR = long.Parse(strID);
                        repositoryID = XRefRepositories[v3_IDAR];
                    }
                }
                string v3_updatedBy = "";
                if (dict.ContainsKey("UpdatedBy"))
                {
                    v3_updatedBy = dict["UpdatedBy"];
                }
                string title = "";
                string label = "";
                string bulk = "";
                string note = "";
                if (dict.ContainsKey("SourceTitle"))
                {
                    title = dict["SourceTitle"];
                }
                if (dict.ContainsKey("SourceLabel"))
                {
                    label = dict["SourceLabel"];
                }
                if (dict.ContainsKey("BulkCapture"))
                {
                    bulk = dict["BulkCapture"];
                }
                if (dict.ContainsKey("SrcNote"))
                {
                    note = dict["SrcNote"];
                }
                DateTime? update = null;
                if (dict.ContainsKey("UpdateDate"))
                {
                    // The cast assumes TextToObject returns a DateTime for this text.
                    update = (DateTime)DataContentLib.TextToObject(dict["UpdateDate"], EInfoValueType.DateTime);
                }
                // An unmapped document type passes 0 as the template code.
                SOURCEVM source = DataContentLib.CreateNewSource(GetSrcTemplCode(v3DocumentTypeID));
                source.V3SourceID = v3SourceID;         // Used for linking sources
                source.SOURCETITLE = title;
                source.SOURCELABEL = label;
                source.REPOSITORYID = repositoryID;
                source.URL = String.Empty;
                source.QUICKURL = String.Empty;
                source.BULKCAPTURE = bulk;
                source.DETAILOVERRIDE = string.Empty;
                source.REMARKS = note;

                source.CREATEDBYID = V4ResearcherID(v3_updatedBy);
                // Rows without UpdateDate are stamped with the current UTC time instead.
                source.CREATEDDATE = V4UpdateDate(update ?? DateTime.Now.ToUniversalTime());
                source.UPDATEDBYID = V4ResearcherID(v3_updatedBy);
                source.UPDATEDDATE = V4UpdateDate(update ?? DateTime.Now.ToUniversalTime());

                // Need to handle content now
                if (source.SOURCETEMPLATECODE != cachedSrcTmplCode)
                {
                    // GetValueOrDefault passes 0 when the source has no template code.
                    descriptors = _SQLiteDataAccess.GetTemplateV3CiteFieldDescriptors(source.SOURCETEMPLATECODE.GetValueOrDefault()).ToList();
                    cachedSrcTmplCode = source.SOURCETEMPLATECODE;
                    if (descriptors.Count == 0)
                    {
                        // A template with no cite descriptors aborts the whole pass, since there
                        // is no catch in this method.
                        throw new Exception("Invalid Source Template Code");
                    }
                    dict2.Clear();
                    for (int n = 0; n < descriptors.Count; n++)
                    {
                        if (!string.IsNullOrEmpty(descriptors[n].SRCFLDNAME))
                        {
                            // Descriptors without a field name are left out; a field name that
                            // appears twice makes Add throw.
                            dict2.Add(descriptors[n].SRCFLDNAME, n);
                        }
                    }
                }

                // Every key in the v3 row is tried against the template fields, including the ones
                // already read above unless the skip list below excludes them.
                foreach (var pair in dict)
                {
                    string key = pair.Key;
                    string value = pair.Value;
                    int j;

                    // For certificate sources the repository ID is turned into that repository's
                    // name and re-keyed as ArticleAuthorID, so it passes the skip list and lands
                    // in the author field. If several repositories match, the last one wins. If
                    // none match, the key stays IDAR and is skipped.
                    if (cachedSrcTmplCode == Constants.SOURCE_TEMPLATE_CERTIFICATE)
                    {
                        if (key == "IDAR")
                        {
                            // Test for conversion error
                            if (int.TryParse(value, out int intVal))
                            {
                                foreach (var item in v3Data.Repositories.Where(x => x.RepositoryID == intVal))
                                {
                                    key = "ArticleAuthorID";
                                    value = item.RepositoryName;
                                }
                            }
                        }
                    }

                    // These keys were handled above or are not copied into field content.
                    if (key == "SourceID" || key == "BulkCapture" || key == "SrcNote" || key == "UpdateDate"
                        || key == "UpdatedBy" || key == "ItemTypeID" || key == "DocumentTypeID" || key == "IDAR" ||
                        key == "FilingRef")
                    {
                        continue;
                    }
                    // A download date starting with 2001-01-01 is treated as unset and not copied.
                    if (key == "DownloadDate" && value.StartsWith("2001-01-01")) //"2001-01-01 00:00:00"
                    {
                        continue;
                    }
                    // The date parts are captured for the access date but, with no continue, still
                    // flow on to field matching below.
                    if (key == "PublMonthInt")
                    {
                        if (int.TryParse(value, out int intVal))
                        {
                            accessMonth = intVal;
                        }
                        else
                        {
                            // A non-numeric month defaults to 1 and, unlike the day and year, adds
                            // no remark.
                            accessMonth = 1;
                        }
                    }
                    else if (key == "PublDay")
                    {
                        if (int.TryParse(value, out int intVal))
                        {
                            accessDay = intVal;
                        }
                        else
                        {
                            // A non-numeric day defaults to 1, and any non-empty original text is
                            // kept for the remarks.
                            accessDay = 1;
                            if (!string.IsNullOrEmpty(value))
                            {
                                lastAccess += "V3 last access day: " + value;
                                ConversionLogMessage($"Last Access Date in {title} was not a valid date.  See Remarks of the source.",
                                    ELogPriority.Information, true);
                            }
                        }
                    }
                    else if (key == "Year")
                    {
                        if (int.TryParse(value, out int intVal))
                        {
                            accessYear = intVal;
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(value))
                            {
                                lastAccess += "V3 last access year: " + value;
                                ConversionLogMessage($"Last Access Date in {title} was not a valid date.  See Remarks of the source.",
                                    ELogPriority.Information, true);
                            }
                            // A non-numeric year becomes 0, which blocks the access date below.
                            accessYear = 0;
                        }
                    }
                    // key and value are in the dict and key is in the right template
                    j = -1;
                    if (dict2.ContainsKey(key))
                    {
                        j = dict2[key];
                    }
                    if (j >= 0)
                    {
                        // Every content record whose descriptor code matches is updated.
                        // Lookup-typed fields go through UpdateLookupIndex instead of taking the
                        // raw text.
                        foreach (SOURCEFIELDCONTENTVM sourceContent in source.SourceContentRecs)
                        {
                            if (sourceContent.FIELDDESCCODE == descriptors[j].FIELDDESCCODE)
                            {
                                if (sourceContent.VALUETYPE == EInfoValueType.OWNERTYPE)
                                {
                                    DataContentLib.UpdateLookupIndex(value, sourceContent);
                                }
                                else
                                {
                                    sourceContent.FIELDVALUE = value;
                                }
                                // The sort value is recomputed only when the field value actually
                                // changed.
                                if (sourceContent.FIELDVALUEIsChanged)
                                {
                                    ESortType useType = sourceContent.SORTTYPE;
                                    sourceContent.SORTVALUE = DataContentLib.GetSortValue(sourceContent.FIELDVALUE, useType);
                                }
                            }
                        }
                    }
                    else if (key == "PublisherID" && dict2.ContainsKey("ArticleAuthorID"))
                    {
                        j = dict2["ArticleAuthorID"];
                        foreach (SOURCEFIELDCONTENTVM sourceContent in source.SourceContentRecs)
                        {
                            if (sourceContent.FIELDDESCCODE == descriptors[j].FIELDDESCCODE &&
                                string.IsNullOrEmpty(sourceContent.FIELDVALUE))
                            {
                                if (sourceContent.VALUETYPE == EInfoValueType.OWNERTYPE)
                                {
                                    DataContentLib.UpdateLookupIndex(value, sourceContent);
                                }
                                else
                                {
                                    sourceContent.FIELDVALUE = value;
                                }
                                if (sourceContent.FIELDVALUEIsChanged)
                                {
                                    ESortType useType = sourceContent.SORTTYPE;
                                    sourceContent.SORTVALUE = DataContentLib.GetSortValue(sourceContent.FIELDVALUE, useType);
                                }
                            }
                        }
                    }
                }

                // Only website sources with all three parts positive get an access date. For
                // example, year 2015, month 3 and day 7 give 2015*10000 + 3*100 + 7 = 20150307. A
                // valid date on any other template is dropped and ACCESSDATE is set to null.
                if (accessYear > 0 && accessMonth > 0 && accessDay > 0 && source.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE)
                {
                    int lastAccess_ = accessYear * 10000 + accessMonth * 100 + accessDay;
                    // Add throws if the same v3 SourceID appears twice.
                    AccessDatesDict.Add(v3SourceID, lastAccess_);
                    source.ACCESSDATE = lastAccess_;
                }
                else
                {
                    source.ACCESSDATE = null;
                }
                // Invalid v3 day or year text is appended to the remarks, on a new line when
                // remarks already exist.
                if (!string.IsNullOrEmpty(lastAccess))
                {
                    if (!string.IsNullOrEmpty(source.REMARKS))
                    {
                        source.REMARKS += Environment.NewLine;
                    }
                    source.REMARKS += lastAccess;
                }
                int accessIndex = -1;
                if (dict2.ContainsKey("ACCESSDATE"))
                {
                    accessIndex = dict2["ACCESSDATE"];
                }
                if (accessIndex >= 0)
                {
                    foreach (SOURCEFIELDCONTENTVM sourceContent in source.SourceContentRecs)
                    {
                        if (sourceContent.FIELDDESCCODE == descriptors[accessIndex].FIELDDESCCODE)
                        {
                            // Nullable ToString gives an empty string when ACCESSDATE is null, so
                            // the field is cleared rather than left with an old value.
                            sourceContent.FIELDVALUE = source.ACCESSDATE.ToString();
                        }
                    }
                }
                // Save and pick up the record ID for cross referencing purposes
                DataContentLib.SaveCurrentSource(source);
                // Add throws on a duplicate v3 SourceID, which stops the pass.
                XRefSources.Add(v3SourceID, source.SOURCEID);
                // The UI gets a chance to run after each further 500 sources, for example at 501,
                // then 1001.
                if (XRefSources.Count > count)
                {
                    count += 500;
                    DBUtils.DoEvents();
                }
                // Progress is reported by the number of sources migrated so far.
                EndRowConversion(XRefSources.Count);
            }
            EndConversionTask();
            ConversionLogMessage($"Conversion of {XRefSources.Count} sources completed.", ELogPriority.Information, true);
        }

        /// <summary>
        /// Resolves a v3 document type to the code of the first v4 template tied to that v3 code.
        /// An empty or non-numeric string, or a type with no template, returns 0.
        /// </summary>
        long GetTemplateCode(string v3DocumentTypeID)
        {
            long temp = 0L;
            if (!string.IsNullOrEmpty(v3DocumentTypeID) && long.TryParse(v3DocumentTypeID, out long v3code))
            {
                long doctypeid = v3code;
                // Types 124 and 125 are looked up as 122 and 123, so they resolve to the same
                // templates as those types.
                if (doctypeid == 124) { doctypeid = 122; }            // Photo
                if (doctypeid == 125) { doctypeid = 123; }          // Map
                TEMPLATE or = _SQLiteDataAccess.GetTemplateByC3Code(doctypeid).FirstOrDefault();
                if (or != null)
                {
                    return or.TEMPLATECODE;
                }
            }
            return temp;
        }
    }
}
