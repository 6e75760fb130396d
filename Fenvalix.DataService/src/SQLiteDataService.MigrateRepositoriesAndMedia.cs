/*
 * Converts version 3 building documents, repositories, research documents and media rows into the
 * current data model, saving each record and filling the XRef dictionaries that map version 3 IDs
 * to new IDs. The document conversions read XRefSources, XRefPeople, XRefBusinesses, XRefBuildings
 * and XRefBuildingSubjects, so a row whose IDs are absent from those maps fails; both document
 * methods add to the shared XRefDocuments map. Each method brackets its rows with
 * BeginConversionTask, one EndRowConversion per completed row and EndConversionTask, then writes a
 * summary through ConversionLogMessage. The two document methods catch errors per row, log them,
 * show a dialog and go on with the next row, while ProcessRepositories and ProcessMedia have no
 * per-row handling.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using MEDIA = Fenvalix.Models.MEDIA;
using REPOSITORY = Fenvalix.Models.REPOSITORY;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Turns each version 3 building document row into a saved document linked to its people,
        /// businesses and building subject, with the building's history fields written as detail
        /// rows. doc, tCode and templateFields live outside the loop, so the template descriptor
        /// list is fetched once and reused while consecutive documents share a template code.
        /// </summary>
        private void ProcessBuildingDocs(V3Migration v3Data)
        {
            List<Dictionary<string, string>> bldgDocs = v3Data.BuildingDocs;
            ConversionLogMessage($"Found {bldgDocs.Count} Building Documents in version 3 database.", ELogPriority.Information, true);
            BeginConversionTask("Generating Building documents...", bldgDocs.Count);
            DocumentDataModelVM doc = null;
            long? tCode = null;
            List<CommonFieldModel> templateFields = new List<CommonFieldModel>();
            // Declared outside the try so the catch can name the failing document; if parsing
            // DocumentID itself fails, the message shows the previous row's ID, or 0 for the first
            // row.
            long v3DocIdForNullCheck = 0;
            // Rows are handled in list order, and because the try sits inside the loop a failure
            // in one row does not stop the next.
            foreach (Dictionary<string, string> dict in bldgDocs)
            {
                try
                {
                    // Rows without a DocumentTypeID are skipped with no log entry and no progress
                    // tick.
                    if (!dict.ContainsKey("DocumentTypeID"))
                        continue;

                    // long.Parse throws on a non-numeric value, and the indexer throws when
                    // DocumentID is absent; either way the catch reports the row and the loop
                    // continues.
                    long v3TemplateCode = long.Parse(dict["DocumentTypeID"]);
                    v3DocIdForNullCheck = long.Parse(dict["DocumentID"]);
                    // Stays null when TitleID is absent or empty, so no source is linked to the
                    // document.
                    long? v3SourceID = null;
                    if (dict.ContainsKey("TitleID"))
                    {
                        string val = dict["TitleID"];
                        if (!string.IsNullOrEmpty(val))
                        {
                            v3SourceID = long.Parse(val);
                        }
                    }
                    // Stays empty when UpdatedBy is absent, and V4ResearcherID then receives the
                    // empty key.
                    string userKey = "";
                    if (dict.ContainsKey("UpdatedBy"))
                    {
                        userKey = dict["UpdatedBy"];
                    }
                    long v4TemplateCode = 84516937103300577L;
                    DateTime? updateDate = null;
                    if (dict.ContainsKey("UpdateDate"))
                    {
                        // The cast unboxes whatever TextToObject returns; a null or non-DateTime
                        // result throws and sends the row to the catch.
                        updateDate = (DateTime)DataContentLib.TextToObject(dict["UpdateDate"], EInfoValueType.DateTime);
                    }
                    if (v4TemplateCode > 0)
                    {
                        doc = CreateNewDocument(v4TemplateCode);
                        doc.DocumentID = -1;
                        doc.V3DocID = v3DocIdForNullCheck;
                        doc.SOURCEID = null;
                        // Only positive version 3 source IDs are looked up; zero or negative IDs
                        // leave SOURCEID null without a message, while a positive ID missing from
                        // XRefSources is logged twice, once to the general log and once as a
                        // conversion warning.
                        if (v3SourceID != null)
                        {
                            if (v3SourceID > 0)
                            {
                                if (XRefSources.ContainsKey((long)v3SourceID))
                                {
                                    doc.SOURCEID = XRefSources[(long)v3SourceID];
                                    doc.SOURCE = GetSource((long)doc.SOURCEID, null, EEditorContext.DocumentEditor);
                                }
                                else
                                {
                                    LogUtil.Log($"Version 3 source {v3SourceID} missing in v3 document {v3DocIdForNullCheck}.", ELogPriority.Information);
                                    ConversionLogMessage($"Source missing in version 3 database for version 3 document ID {v3DocIdForNullCheck}.", ELogPriority.Warning, true);
                                    doc.SOURCEID = null;
                                }
                            }
                        }
                        doc.CREATEDBYID = V4ResearcherID(userKey);
                        // When the row has no UpdateDate, the current UTC time is used, so created
                        // and updated dates are both derived from the same input.
                        doc.CREATEDDATE = V4UpdateDate(updateDate != null ? (DateTime)updateDate : DateTime.Now.ToUniversalTime());
                        doc.UPDATEDBYID = V4ResearcherID(userKey);
                        doc.UPDATEDDATE = V4UpdateDate(updateDate != null ? (DateTime)updateDate : DateTime.Now.ToUniversalTime());
                        // Descriptors are queried only when the template code differs from the
                        // cached tCode. A null result means the template is unknown and the row is
                        // skipped without a progress tick; tCode is not updated in that case, so
                        // the next row with the same code queries again.
                        if (doc.TEMPLATECODE != tCode)
                        {
                            IEnumerable<CommonFieldModel> fields = null;
                            fields = _SQLiteDataAccess.GetTemplateV3FieldsInfoDescriptors((long)doc.TEMPLATECODE);
                            if (fields != null)
                            {
                                tCode = doc.TEMPLATECODE;
                                templateFields = fields.ToList();
                                if (templateFields.Count == 0)
                                {
                                    ConversionLogMessage($"Empty set of descriptors for templatecode {doc.TEMPLATECODE}.", ELogPriority.Warning, true);
                                    // This continue skips the rest of the row, including
                                    // EndRowConversion, so the document is not saved and no
                                    // progress tick is recorded. The cache is cleared, so later
                                    // documents with the same template code are skipped too.
                                    tCode = null;
                                    continue;
                                }
                            }
                            else
                            {
                                ConversionLogMessage($"Version 3 has unidentified templatecode {doc.TEMPLATECODE}.", ELogPriority.Warning, true);
                                continue;
                            }
                        }
                        // save the doc's fields from v3 document...

                        ProcessCommonDoc(dict, doc, templateFields);

                        // process match for People fk

                        List<Dictionary<string, string>> docDetails = v3Data.GetDetailsForDoc(v3DocIdForNullCheck, v3TemplateCode, "People", (long)doc.TEMPLATECODE);
                        // Counts every subject link added to this document, starting at -1 so the
                        // first link gets 0; people and businesses share the counter and the
                        // building details take the next value. Example: two people and one
                        // business give indices 0, 1 and 2, and the building details use 3.
                        int index = -1;
                        foreach (Dictionary<string, string> dictSubject in docDetails)
                        {
                            long v3SubjectId = 0;
                            // A detail row without PersonID, or with a value of zero or less, is
                            // ignored and does not advance index.
                            if (dictSubject.ContainsKey("PersonID"))
                            {
                                v3SubjectId = long.Parse(dictSubject["PersonID"]);
                            }
                            if (v3SubjectId > 0)
                            {
                                index++;
                                // The XRefPeople indexer throws KeyNotFoundException when the
                                // person was not converted, which abandons the whole document
                                // through the catch.
                                ProcessDocSubjLink(dictSubject, index, XRefPeople[v3SubjectId], doc, ESubjectType.Person, templateFields);
                            }
                        }
                        // Emptied before the variable is reassigned to the business rows.
                        docDetails.Clear();
                        // process match for Businesses fk
                        if (XRefBusinesses.Count > 0)
                        {
                            // Business rows are queried only when at least one business was
                            // converted; otherwise the lookup is skipped entirely.
                            docDetails = v3Data.GetDetailsForDoc(v3DocIdForNullCheck, v3TemplateCode, "Business", (long)doc.TEMPLATECODE);
                            foreach (Dictionary<string, string> dictSubject in docDetails)
                            {
                                long v3SubjectId = 0;
                                // BusinessID takes precedence; BusinessLinkedID is read only when
                                // the BusinessID key is absent, not when its value is zero.
                                if (dictSubject.ContainsKey("BusinessID"))
                                {
                                    v3SubjectId = long.Parse(dictSubject["BusinessID"]);
                                }
                                else if (dictSubject.ContainsKey("BusinessLinkedID"))
                                {
                                    v3SubjectId = long.Parse(dictSubject["BusinessLinkedID"]);
                                }
                                if (v3SubjectId > 0)
                                {
                                    index++;
                                    // A business missing from XRefBusinesses throws here just as a
                                    // missing person does above.
                                    ProcessDocSubjLink(dictSubject, index, XRefBusinesses[v3SubjectId], doc, ESubjectType.Business, templateFields);
                                }
                            }
                            docDetails.Clear();
                        }
                        // process building information as property table...
                        Dictionary<string, string> buildingInfo = new Dictionary<string, string>();
                        // XRefBuildings maps the version 3 document ID to a position in
                        // v3Data.Buildings rather than to an ID; a document with no entry throws
                        // and is reported by the catch.
                        int bIndex = XRefBuildings[v3DocIdForNullCheck];
                        v3BldgHistory v3BldgInfo = v3Data.Buildings[bIndex].BldgHistory;

                        long v3BuildingId = v3Data.Buildings[bIndex].BuildingID;
                        // Each history field becomes a labelled entry; the labels are distinct
                        // literals, so Add cannot collide, and values are passed as read,
                        // including null or empty strings.
                        buildingInfo.Add("Current Function", v3BldgInfo.CurrentFunction);
                        buildingInfo.Add("Historic Function", v3BldgInfo.HistoricFunction);
                        buildingInfo.Add("Ownership", v3BldgInfo.Ownership);
                        buildingInfo.Add("Foundation", v3BldgInfo.Foundation);
                        buildingInfo.Add("Walls", v3BldgInfo.Walls);
                        buildingInfo.Add("Description", v3BldgInfo.Description);
                        buildingInfo.Add("Other Buildings/Features", v3BldgInfo.OtherBuildingFeatures);
                        buildingInfo.Add("Roof", v3BldgInfo.Roof);
                        buildingInfo.Add("Other", v3BldgInfo.Other);
                        buildingInfo.Add("History", v3BldgInfo.History);
                        buildingInfo.Add("Maps", v3BldgInfo.Maps);
                        buildingInfo.Add("Title Search", v3BldgInfo.TitleSearch);
                        buildingInfo.Add("Original Owner", v3BldgInfo.OriginalOwner);
                        buildingInfo.Add("Historical Significance", v3BldgInfo.HistoricalSignificance);
                        buildingInfo.Add("Significance Statement", v3BldgInfo.SignificanceStatement);
                        buildingInfo.Add("BuildingName", v3Data.Buildings[bIndex].BuildingName);

                        // The building link is appended at the end of DocSubjects, so the current
                        // count is the position it will occupy.
                        int linkIndex = doc.DocSubjects.Count;
                        // XRefBuildingSubjects is keyed by BuildingID, unlike XRefBuildings, which
                        // is keyed by document ID.
                        long v4BldgID = XRefBuildingSubjects[v3BuildingId];
                        doc.DocSubjects.Add(DataContentLib.NewSubjDocument(linkIndex, (int)ESubjectType.Building, doc));
                        doc.DocSubjects[linkIndex].SUBJDOCLINK.SUBJECTID = v4BldgID;
                        // the subject itself also needs the building's subject ID
                        doc.DocSubjects[linkIndex].Subject.SUBJECTID = v4BldgID;
                        // Called after the SUBJECTID assignment, so the accepted state of the
                        // subject includes the building's ID.
                        doc.DocSubjects[linkIndex].Subject.AcceptChanges();
                        // Moves past the last person or business link so the building details get
                        // their own index.
                        index++;
                        // Writes the building history entries as details of the building link,
                        // using the same descriptor list as the rest of the document.
                        BuildDynDetails(buildingInfo, index, doc, ESubjectType.Building, templateFields);
                        // The document is saved before its cross-reference entry is added, so the
                        // DocumentID recorded in XRefDocuments is read after the save.
                        DataContentLib.SaveDocumentModel(doc, false);
                        // Building documents are keyed by their version 3 document ID, as research
                        // documents are. If a key repeats, Add throws after the
                        // document has already been saved, so the document is kept but reported as
                        // an error.
                        XRefDocuments.Add(v3DocIdForNullCheck, doc.DocumentID);
                    }
                    else
                    {
                        ConversionLogMessage($"Invalid document type for document {v3DocIdForNullCheck}.", ELogPriority.Warning, true);
                    }
                    // Receives XRefBuildings.Count on every row, a value that does not change
                    // during this loop, whereas the research conversion passes the growing
                    // XRefDocuments count.
                    EndRowConversion(XRefBuildings.Count);
                }
                catch (Exception ex)
                {
                    // Each failing row logs an error, writes the exception and shows a dialog
                    // before the loop moves on, so many bad rows produce one dialog each.
                    ConversionLogMessage($"Error while converting version 3 document {v3DocIdForNullCheck}. [{ex.Message}]", ELogPriority.Error, true);
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("An error occurred while upgrading your Fenvalix database file.", "Contact Fenvalix support.", ex.Message, true, null);
                }
            }
            // Runs once after all rows, whether or not any of them failed.
            EndConversionTask();
            // XRefDocuments is shared with ProcessResearchDocs, so this count covers every
            // document added to it so far, not only building documents.
            ConversionLogMessage($"Conversion of {XRefDocuments.Count} documents completed.", ELogPriority.Information, true);
            ClearCurrentDocument();
        }

        /// <summary>
        /// Copies every version 3 repository into a new REPOSITORY record, saves it and maps the
        /// version 3 RepositoryID to the REPOSITORYID read from the record after the save. There is
        /// no per-row catch, so an exception from a save or a repeated RepositoryID ends the whole
        /// method.
        /// </summary>
        private void ProcessRepositories(V3Migration v3Data)
        {
            List<v3Repository> repositories = v3Data.Repositories;
            BeginConversionTask("Processing repository records...", repositories.Count);
            foreach (v3Repository v3Repos in repositories)
            {
                long v3Id = v3Repos.RepositoryID;
                // REPOSITORYID starts at -1; the created and updated fields use the current
                // researcher and the current UTC time rather than any version 3 audit data, and
                // the media link and task lists start empty.
                REPOSITORY r = new REPOSITORY()
                {
                    REPOSITORYID = -1,
                    REPOSITORYNAME = v3Repos.RepositoryName,
                    ADDRESS1 = v3Repos.Address1,
                    ADDRESS2 = v3Repos.Address2,
                    CITY = v3Repos.City,
                    STATE = v3Repos.State,
                    POSTALCODE = v3Repos.PostalCode,
                    COUNTRY = v3Repos.Country,
                    PHONE1 = v3Repos.Phone1,
                    PHONE2 = v3Repos.Phone2,
                    EMAIL = v3Repos.Email,
                    HOMEPAGEURL = v3Repos.HomePageURL,
                    ADDRNOTES = v3Repos.AddrNotes,
                    CREATEDBYID = GetCurrentResearcher().RESEARCHERID,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(),
                    UPDATEDBYID = GetCurrentResearcher().RESEARCHERID,
                    UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                    ReposMediaLinks = new List<MediaLinkModel>(),
                    Tasks = new List<TaskPanelRecord>()
                };
                DataContentLib.SaveRepository(new REPOSITORYVM(r));
                // Dictionary.Add throws ArgumentException if two version 3 repositories share an
                // ID.
                XRefRepositories.Add(v3Id, r.REPOSITORYID);
                // The argument grows by one per row, matching the number of repositories converted
                // so far.
                EndRowConversion(XRefRepositories.Count);
            }
            EndConversionTask();
            ConversionLogMessage($"Conversion of {XRefRepositories.Count} repositories completed.", ELogPriority.Information, true);
        }
        /// <summary>
        /// Converts research document rows the same way ProcessBuildingDocs converts building rows,
        /// then pairs each saved document with one research objective, one task and one search
        /// result. The Search Objective, Description, ED and SD values are taken from the row
        /// before ProcessCommonDoc sees it and are written into the objective and task instead.
        /// </summary>
        private void ProcessResearchDocs(V3Migration v3Data)
        {
            List<Dictionary<string, string>> rDocs = v3Data.ResearchDocs;
            ConversionLogMessage($"Found {rDocs.Count} research documents in version 3 database.", ELogPriority.Information, true);
            BeginConversionTask("Processing document records...", rDocs.Count);
            DocumentDataModelVM doc = null;
            long? tCode = null;
            List<CommonFieldModel> templateFields = new List<CommonFieldModel>();
            long v3DocIdForNullCheck = 0;

            PROJECTVM migrationProject = null;
            // The migration project is set up and titled only when there are rows; it is saved
            // once after the loop.
            if (rDocs.Count > 0)
            {
                migrationProject = DataContentLib.SetupCurrentResearchProject(null);
                migrationProject.TITLE = "Fenvalix 3 Research Items";
            }

            // As in the building conversion, each row has its own try, so one failure does not
            // stop the rest.
            foreach (Dictionary<string, string> dict in rDocs)
            {
                try
                {
                    if (!dict.ContainsKey("DocumentTypeID"))
                        continue;

                    string v3Code = dict["DocumentTypeID"];
                    v3Code = "11";
                    long v3TemplateCode = long.Parse(v3Code);
                    v3DocIdForNullCheck = long.Parse(dict["DocumentID"]);

                    // set research objective / task pair fields...
                    string searchObjective = String.Empty;
                    string comments = String.Empty;
                    string eventDate = String.Empty;
                    string subjectDate = String.Empty;
                    long templateCode;

                    if (dict.ContainsKey("Search Objective"))
                    {
                        searchObjective = dict["Search Objective"];
                    }
                    if (dict.ContainsKey("Description"))
                    {
                        comments = dict["Description"];
                    }
                    // Description is blanked after its text is copied into comments, so
                    // ProcessCommonDoc receives an empty Description; when the key was absent,
                    // this assignment adds it with an empty value.
                    dict["Description"] = "";
                    if (dict.ContainsKey("ED"))
                    {
                        eventDate = dict["ED"];
                    }
                    if (dict.ContainsKey("SD"))
                    {
                        subjectDate = dict["SD"];
                    }
                    string v3ReposIdString = "";
                    if (dict.ContainsKey("RepositoryID"))
                    {
                        v3ReposIdString = dict["RepositoryID"];
                    }
                    if (!string.IsNullOrEmpty(v3ReposIdString))
                    {
                        long val = long.Parse(v3ReposIdString);
                    }

                    // Roll# is copied under the PersonalFileID key; if the row already has
                    // PersonalFileID, Add throws and the row is reported as an error.
                    if (dict.ContainsKey("Roll#"))
                    {
                        dict.Add("PersonalFileID", dict["Roll#"]);
                    }

                    // Stays null when TitleID is absent or empty, as in the building conversion.
                    long? v3SourceID = null;
                    if (dict.ContainsKey("TitleID"))
                    {
                        string val = dict["TitleID"];
                        if (!string.IsNullOrEmpty(val))
                        {
                            v3SourceID = long.Parse(val);
                        }
                    }
                    string userKey = "";
                    if (dict.ContainsKey("UpdatedBy"))
                    {
                        userKey = dict["UpdatedBy"];
                    }
                    
                    // A template code of zero or less from GetTemplateCode leads to the invalid
                    // document type warning below.
                    templateCode = GetTemplateCode(v3Code);
                    DateTime? updateDate = null;
                    if (dict.ContainsKey("UpdateDate"))
                    {
                        updateDate = (DateTime)DataContentLib.TextToObject(dict["UpdateDate"], EInfoValueType.DateTime);
                    }
                    if (templateCode > 0)
                    {
                        doc = CreateNewDocument(templateCode);
                        doc.DocumentID = -1;
                        doc.SOURCEID = null;
                        doc.V3DocID = v3DocIdForNullCheck;
                        if (v3SourceID != null)
                        {
                            if (v3SourceID > 0)
                            {
                                if (XRefSources.ContainsKey((long)v3SourceID))
                                {
                                    doc.SOURCEID = XRefSources[(long)v3SourceID];
                                    doc.SOURCE = GetSource((long)doc.SOURCEID, null, EEditorContext.DocumentEditor);
                                }
                                else
                                {
                                    LogUtil.Log($"Version 3 source {v3SourceID} missing in v3 document {v3DocIdForNullCheck}.", ELogPriority.Information);
                                    ConversionLogMessage($"Source missing in version 3 database for version 3 document ID {v3DocIdForNullCheck}.", ELogPriority.Warning, true);
                                    doc.SOURCEID = null;
                                }
                            }
                        }
                        doc.CREATEDBYID = V4ResearcherID(userKey);
                        doc.CREATEDDATE = V4UpdateDate(updateDate != null ? (DateTime)updateDate : DateTime.Now.ToUniversalTime());
                        doc.UPDATEDBYID = V4ResearcherID(userKey);
                        doc.UPDATEDDATE = V4UpdateDate(updateDate != null ? (DateTime)updateDate : DateTime.Now.ToUniversalTime());
                        if (doc.TEMPLATECODE != tCode)
                        {
                            IEnumerable<CommonFieldModel> fields = null;
                            fields = _SQLiteDataAccess.GetTemplateV3FieldsInfoDescriptors((long)doc.TEMPLATECODE);
                            if (fields != null)
                            {
                                tCode = doc.TEMPLATECODE;
                                templateFields = fields.ToList();
                                if (templateFields.Count == 0)
                                {
                                    ConversionLogMessage($"Empty set of descriptors for templatecode {doc.TEMPLATECODE}.", ELogPriority.Warning, true);
                                    tCode = null;
                                    // As in the building conversion, this skips the save and the
                                    // progress tick for the row.
                                    continue;
                                }
                            }
                            else
                            {
                                ConversionLogMessage($"Version 3 has unidentified templatecode {doc.TEMPLATECODE}.", ELogPriority.Warning, true);
                                continue;
                            }
                        }
                        // save the doc's fields from v3 document...

                        ProcessCommonDoc(dict, doc, templateFields);

                        // process match for People fk

                        List<Dictionary<string, string>> docDetails = v3Data.GetDetailsForDoc(v3DocIdForNullCheck, v3TemplateCode, "People", (long)doc.TEMPLATECODE);
                        int index = -1;
                        foreach (Dictionary<string, string> dictSubject in docDetails)
                        {
                            long v3SubjectId = 0;
                            if (dictSubject.ContainsKey("PersonID"))
                            {
                                v3SubjectId = long.Parse(dictSubject["PersonID"]);
                            }
                            if (v3SubjectId > 0)
                            {
                                index++;
                                ProcessDocSubjLink(dictSubject, index, XRefPeople[v3SubjectId], doc, ESubjectType.Person, templateFields);
                            }
                        }
                        docDetails.Clear();
                        // process match for Businesses fk
                        if (XRefBusinesses.Count > 0)
                        {
                            docDetails = v3Data.GetDetailsForDoc(v3DocIdForNullCheck, v3TemplateCode, "Business", (long)doc.TEMPLATECODE);
                            foreach (Dictionary<string, string> dictSubject in docDetails)
                            {
                                long v3SubjectId = 0;
                                if (dictSubject.ContainsKey("BusinessID"))
                                {
                                    v3SubjectId = long.Parse(dictSubject["BusinessID"]);
                                }
                                else if (dictSubject.ContainsKey("BusinessLinkedID"))
                                {
                                    v3SubjectId = long.Parse(dictSubject["BusinessLinkedID"]);
                                }
                                if (v3SubjectId > 0)
                                {
                                    index++;
                                    ProcessDocSubjLink(dictSubject, index, XRefBusinesses[v3SubjectId], doc, ESubjectType.Business, templateFields);
                                }
                            }
                            docDetails.Clear();
                        }

                        // Saved before the cross-reference entry and the research objective are
                        // added, so if Add throws on a repeated document ID, the document stays
                        // saved but the row gets no objective, task or search result.
                        DataContentLib.SaveDocumentModel(doc, false);
                        // Like building documents, research documents are keyed by their own
                        // version 3 document ID.
                        XRefDocuments.Add(v3DocIdForNullCheck, doc.DocumentID);

                        // add research objective / tasks (1 to 1 transition from 3.x)

                        RESEARCHOBJECTIVEVM researchObjective = DataContentLib.AddResearchObjective(null);
                        // The objective text comes from Search Objective, its title from SD and
                        // its conclusion from the original Description.
                        researchObjective.OBJECTIVE = searchObjective;
                        researchObjective.TITLE = subjectDate;
                        researchObjective.CONCLUSION = comments;

                        // The task is added under the objective; its researcher is the document's
                        // updater, its title is SD, its description is ED and its results repeat
                        // the Description text.
                        RESEARCHTASKVM researchTask = DataContentLib.AddResearchTask(researchObjective);
                        researchTask.RESEARCHERID = doc.UPDATEDBYID;
                        researchTask.TITLE = subjectDate;
                        researchTask.DESCRIPTION = eventDate;
                        researchTask.TASKTYPE = 0;  // using a default task type here.
                        researchTask.RESULTS = comments;

                        // The search result is added under the task and links the document only
                        // when the save left a positive ID; an ID of -1 or 0 is stored as null.
                        SEARCHRESULTLINKVM searchResult = DataContentLib.AddSearchResult(researchTask);
                        if (doc.DocumentID <= 0)
                        { searchResult.DOCUMENTID = null; }
                        else
                        { searchResult.DOCUMENTID = doc.DocumentID; }
                        
                    }
                    else
                    {
                        ConversionLogMessage($"Invalid document type for document {v3DocIdForNullCheck}.", ELogPriority.Warning, true);
                    }
                    // Passes the number of XRefDocuments entries so far, which rises only when a
                    // document was added.
                    EndRowConversion(XRefDocuments.Count);
                }
                catch (Exception ex)
                {
                    ConversionLogMessage($"Error while converting version 3 document {v3DocIdForNullCheck}. [{ex.Message}]", ELogPriority.Error, true);
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("An error occurred while upgrading your Fenvalix database file.", "Contact Fenvalix support.", ex.Message, true, null);
                }
            }
            
            // save the migration project
            if (migrationProject != null)
            {
                // Saved once for the whole run, after all rows, including when some of them
                // failed.
                DataContentLib.SaveCurrentResearchProject(false);
            }

            EndConversionTask();
            ConversionLogMessage($"Conversion of {XRefDocuments.Count} documents completed.", ELogPriority.Information, true);
            ClearCurrentDocument();
        }
        /// <summary>
        /// Turns version 3 media rows into MEDIA records, reusing any record GetMediaByPath finds
        /// for the same path, and fills three maps: XRefMedia from PhotoFileID to media ID,
        /// XRefPhotoIDMedia from PhotoFileID to the row's position in the list, and XRefMediaLinked
        /// from file path to the first media ID seen for it. There is no per-row catch, so a
        /// repeated PhotoFileID throws out of the method.
        /// </summary>
        private void ProcessMedia(V3Migration v3Data)
        {
            List<v3Media> mediaFiles = v3Data.Media;
            // Threshold for the next DoEvents call; it starts at 500 and grows by 200 each time it
            // is passed, so DoEvents runs once the map holds 501 entries, then 701, 901 and so on.
            int changeTrackingFixup = 500;
            // Limits the blank-path dialog to its first occurrence; every blank record is still
            // written to the conversion log.
            bool OneTimeMessage = true;
            BeginConversionTask("Processing media records...", mediaFiles.Count);
            // Starts at -1 and is incremented at the top of each pass, so the first row gets
            // position 0.
            int i = -1;
            foreach (v3Media v3File in mediaFiles)
            {
                long v3MediaID = v3File.PhotoFileID;

                i++;

                string title;
                // Title priority is Subject if present, otherwise the whole File value when it
                // starts with http in any letter case, otherwise the file name part of the path,
                // otherwise empty. Example: no Subject and File C:\Photos\house.jpg give the title
                // house.jpg.
                if (!string.IsNullOrEmpty(v3File.Subject))
                {
                    title = v3File.Subject;
                }
                else if (!string.IsNullOrEmpty(v3File.File))
                {
                    if (v3File.File.ToLower().StartsWith("http"))
                    {
                        title = v3File.File.ToString();
                    }
                    else
                    {
                        // If GetFileName throws, the error is logged and shown in a dialog, and
                        // the title falls back to empty while the row continues.
                        try
                        {
                            title = Path.GetFileName(v3File.File);
                        }
                        catch (Exception e)
                        {
                            LogUtil.LogException(e);
                            ConversionLogMessage($"Media file path contains invalid characters." + Environment.NewLine +
                                     $"File Path: {v3File.File}  [{e.Message}]", ELogPriority.Error, true);
                            _dialogService.ShowErrorMessage("Media file path contains invalid characters." + Environment.NewLine + "File Path: " + v3File.File, 
                                                                "Invalid Characters in File Path", null);
                            title = "";
                        }
                    }
                }
                else
                {
                    title = "";
                }

                string filePath = v3File.File;
                // A null or empty path is logged with whatever subject, file name and description
                // the row has, and then set to an empty string for the lookup and the maps.
                if (string.IsNullOrEmpty(filePath))
                {
                    StringBuilder messageFragment = new StringBuilder();
                    messageFragment.AppendLine("Media record with blank file path.");

                    // The subject line is added only when both a positive SubjectID and a subject
                    // name are present.
                    if (v3File.SubjectID > 0 && !string.IsNullOrEmpty(v3File.Subject))
                    {
                        messageFragment.AppendLine("Subject: " + v3File.Subject + "[" + v3File.SubjectID + "]");
                    }
                    if (!string.IsNullOrEmpty(v3File.PhotoFile))
                    {
                        messageFragment.AppendLine("File Name: " + v3File.PhotoFile);
                    }
                    if (!string.IsNullOrEmpty(v3File.Description))
                    {
                        messageFragment.AppendLine("Description: " + v3File.Description);
                    }
                    ConversionLogMessage(messageFragment.ToString(), ELogPriority.Error, true);

                    if (OneTimeMessage)
                    {
                        string msg = "One or more media items you are saving have blank file paths." + Environment.NewLine +
                                     "These will be listed in the log window for you to review as the conversion progresses." + Environment.NewLine +
                                     "Use the Media Location Tool under the Home tab to correctly locate linked media items " + Environment.NewLine +
                                     "following the end of this file conversion.";
                        _dialogService.ShowErrorMessage(msg, "No File Path provided for media item", null);
                        OneTimeMessage = false;
                    }
                    filePath = "";
                }

                // look up media file ...
                MEDIAVM vm;
                // When GetMediaByPath returns a record, it is wrapped without being saved, and the
                // row maps to that record's ID.
                MEDIA m = GetMediaByPath(filePath);
                if (m == null)
                {
                    // Thumbnail data and audit values come from the version 3 row; tags, maker,
                    // filing reference and view settings start empty.
                    m = new MEDIA()
                    {
                        MEDIAID = -1,
                        FILEPATH = filePath,
                        MEDIATYPE = v3File.MediaType,
                        THUMBNAIL = v3File.Thumbnail,
                        THUMBHEIGHT = v3File.ThumbnailHeight,
                        THUMBWIDTH = v3File.ThumbnailWidth,
                        TAGS = "",
                        TITLE = title,
                        MADEBY = "",
                        FILINGREF = "",
                        VIEWSETTINGS = "",
                        CREATEDBYID = V4ResearcherID(v3File.UpdatedBy),
                        CREATEDDATE = V4UpdateDate(v3File.UpdateDate),
                        UPDATEDBYID = V4ResearcherID(v3File.UpdatedBy),
                        UPDATEDDATE = V4UpdateDate(v3File.UpdateDate)
                    };
                    vm = new MEDIAVM(m);
                    DataContentLib.SaveMedia(vm, false);
                }
                else
                {
                    vm = new MEDIAVM(m);
                }
                // Add throws ArgumentException on a repeated PhotoFileID, and nothing in this
                // method catches it.
                XRefMedia.Add(v3MediaID, vm.MEDIAID);
                XRefPhotoIDMedia.Add(v3MediaID, i);
                // Compared with XRefPhotoIDMedia.Count, so entries already in that map before this
                // call also count toward the threshold.
                if (XRefPhotoIDMedia.Count > changeTrackingFixup)
                {
                    changeTrackingFixup += 200;
                    DBUtils.DoEvents();
                }
                // write out list of media, map linkset.photoFile only if unique... repeating linkset.photoFiles become "duplicates", details
                // just handled in lookup. 
                if (!XRefMediaLinked.ContainsKey(filePath))
                {
                    // Every blank-path row shares the single empty-string key, so only the first
                    // of them is recorded here.
                    XRefMediaLinked.Add(filePath, vm.MEDIAID);
                }
                // Passes the growing XRefMedia count as each row finishes.
                EndRowConversion(XRefMedia.Count);
            }
            EndConversionTask();
            ConversionLogMessage($"Conversion of {XRefMedia.Count} media completed.", ELogPriority.Information, true);
        }
    }
}
