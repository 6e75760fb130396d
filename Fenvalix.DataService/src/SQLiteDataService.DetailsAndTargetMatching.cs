/*
 * Builds the label and value rows that detail panes show for sources, repositories, projects,
 * research objectives and tasks, and holds helpers that set up template conversion libraries and
 * map source fields onto target fields. Each details method fetches one record through
 * GetDataAccess and returns DetailSummaryModel rows in display order. It falls back to a fixed
 * header text when the record is missing or its title is empty; the project link variant nests
 * task rows as Children of objective rows. The mapping helpers share the class's mappable, mapped
 * and unmapped collections: a mapping links a target MappedFieldModel to its source and flags
 * both, and the unmapped lists are later rebuilt from those IsMapped flags. SetupConversionLibs
 * clears and then recreates the TemplateLib and DataContentLib pairs, building each DataContentLib
 * over an already created TemplateLib.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Dapper;
using DevExpress.Export;
using DevExpress.XtraReports.UI;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Dynamic;
using System.Linq;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        #region Verbose mode methods

        /// <summary>
        /// Returns the display rows for one source, and its label through headerText; a missing
        /// record yields an empty collection and "Source not found." The four lookup ids are
        /// resolved to display text before any rows are built, so the Creator or Author and
        /// Publisher rows still appear, with empty text, when their lookup finds nothing.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetSourceDetails(long sourceID, out string headerText)
        {
            SOURCE dbsource = GetDataAccess().GetRecord<SOURCE>(sourceID);
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            if (dbsource == null)
            {
                headerText = "Source not found.";
                return details;
            }

            string publisher = "";
            string author = "";
            string mediatype = "";
            string websiteowner = "";
            // A null or non-positive id counts as no value, so no lookup query is issued and the
            // text stays empty. Ids are matched on the LISTVALUEID column, and only the first
            // returned row's VALUE is used.
            long nID = dbsource.PUBLISHERID.HasValue ? dbsource.PUBLISHERID.Value : 0;
            if (nID > 0)
            {
                var vec = GetDataAccess().GetFilteredRecords<LISTVALUELOOKUP>(nID, "LISTVALUEID");
                LISTVALUELOOKUP row = vec.FirstOrDefault();
                if (row != null)
                    publisher = row.VALUE;
            }
            nID = dbsource.SOURCEAUTHORID.HasValue ? dbsource.SOURCEAUTHORID.Value : 0;
            if (nID > 0)
            {
                var vec = GetDataAccess().GetFilteredRecords<LISTVALUELOOKUP>(nID, "LISTVALUEID");
                LISTVALUELOOKUP row = vec.FirstOrDefault();
                if (row != null)
                    author = row.VALUE;
            }
            nID = dbsource.MEDIATYPEID.HasValue ? dbsource.MEDIATYPEID.Value : 0;
            if (nID > 0)
            {
                var vec = GetDataAccess().GetFilteredRecords<LISTVALUELOOKUP>(nID, "LISTVALUEID");
                LISTVALUELOOKUP row = vec.FirstOrDefault();
                if (row != null)
                    mediatype = row.VALUE;
            }
            nID = dbsource.WEBSITEOWNERID.HasValue ? dbsource.WEBSITEOWNERID.Value : 0;
            if (nID > 0)
            {
                var vec = GetDataAccess().GetFilteredRecords<LISTVALUELOOKUP>(nID, "LISTVALUEID");
                LISTVALUELOOKUP row = vec.FirstOrDefault();
                if (row != null)
                    websiteowner = row.VALUE;
            }

            // build the data
            headerText = dbsource.SOURCELABEL;
            // An empty or null label falls back to a fixed text so the header is never blank; each
            // details method below follows the same pattern.
            if (string.IsNullOrEmpty(headerText))
                headerText = "Source unlabeled.";
            details.Add(new DetailSummaryModel() { FieldName = "Title", Content = dbsource.SOURCETITLE });
            // Article Title, Collection Name and Website Owner rows are added only when a website
            // owner value was resolved above. For a source with no website owner the list holds
            // five rows: Title, Creator or Author, Publisher and the two date rows.
            if (!string.IsNullOrEmpty(websiteowner))
                details.Add(new DetailSummaryModel() { FieldName = "Article Title", Content = dbsource.ARTICLETITLE });
            if (!string.IsNullOrEmpty(websiteowner))
                details.Add(new DetailSummaryModel() { FieldName = "Collection Name", Content = dbsource.COLLECTIONNAME });
            details.Add(new DetailSummaryModel() { FieldName = "Creator or Author", Content = author });
            if (!string.IsNullOrEmpty(websiteowner))
                details.Add(new DetailSummaryModel() { FieldName = "Website Owner", Content = websiteowner });
            details.Add(new DetailSummaryModel() { FieldName = "Publisher", Content = publisher });
            details.Add(new DetailSummaryModel() 
            { 
                FieldName = "Last Access Date", 
                Content = Fenvalix.Common.DateTimeUtils.DateStringFromLong(dbsource.ACCESSDATE, true)
            }); 
            // The update time goes through DateTimeString while the access date above uses
            // DateStringFromLong, so the two date rows are formatted by different helpers.
            details.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(dbsource.UPDATEDDATE) });

            return details;
        }

        public ObservableCollection<DetailSummaryModel> GetSourceLinkDetails(long sourceID)
        {
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();

            // build the data
            return details;
        }
        /// <summary>
        /// Same shape as GetSourceDetails but with no lookups: seven fixed rows copied straight
        /// from the repository record, with empty address parts kept as rows rather than skipped.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetRepositoryDetails(long repositoryID, out string headerText)
        {
            REPOSITORY dbrepository = GetDataAccess().GetRecord<REPOSITORY>(repositoryID);
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            if (dbrepository == null)
            {
                headerText = "Repository not found.";
                return details;
            }

            // build the data
            headerText = dbrepository.REPOSITORYNAME;
            if (string.IsNullOrEmpty(headerText))
                headerText = "Repository unnamed.";
            details.Add(new DetailSummaryModel() { FieldName = "Address", Content = dbrepository.ADDRESS1 });
            details.Add(new DetailSummaryModel() { FieldName = "Address (line 2)", Content = dbrepository.ADDRESS2 });
            details.Add(new DetailSummaryModel() { FieldName = "City", Content = dbrepository.CITY });
            details.Add(new DetailSummaryModel() { FieldName = "State", Content = dbrepository.STATE });
            details.Add(new DetailSummaryModel() { FieldName = "Country", Content = dbrepository.COUNTRY });
            details.Add(new DetailSummaryModel() { FieldName = "Home Page URL", Content = dbrepository.HOMEPAGEURL });
            details.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(dbrepository.UPDATEDDATE) });

            return details;
        }

        public ObservableCollection<DetailSummaryModel> GetRepositoryLinkDetails(long subjectID)
        {
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();

            // build the data
            return details;
        }

        /// <summary>
        /// Five fixed rows taken from the project record; a missing project returns no rows and the
        /// "Project not found." header.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetProjectDetails(long projectID, out string headerText)
        {
            PROJECT dbProject = GetDataAccess().GetRecord<PROJECT>(projectID);
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            if (dbProject == null)
            {
                headerText = "Project not found.";
                return details;
            }

            // build the data
            headerText = dbProject.TITLE;
            if (string.IsNullOrEmpty(headerText))
                headerText = "Project untitled.";
            details.Add(new DetailSummaryModel() { FieldName = "Purpose", Content = dbProject.PURPOSE });
            details.Add(new DetailSummaryModel() { FieldName = "Description", Content = dbProject.DESCRIPTION });
            details.Add(new DetailSummaryModel() { FieldName = "Status Note", Content = dbProject.STATUSNOTE });
            details.Add(new DetailSummaryModel() { FieldName = "Alternate ID", Content = dbProject.ALTERNATEID });
            details.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(dbProject.UPDATEDDATE) });

            return details;
        }

        /// <summary>
        /// Builds a two-level tree: one "Research Objective" row per objective of the project,
        /// whose Children hold one row per task of that objective, labelled by the task's
        /// TaskTypeStr. Each objective issues its own task query, so N objectives cost N+1
        /// data-access calls. A project without objectives yields an empty collection.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetProjectLinkDetails(long projectID)
        {
            List<RESEARCHOBJECTIVE> objectiveList = GetDataAccess().GetResearchObjectivesForProject(projectID);

            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            foreach (RESEARCHOBJECTIVE dbObj in objectiveList)
            {
                List<RESEARCHTASK> taskList = GetDataAccess().GetTasksForResearchObjective(dbObj.RESEARCHOBJECTIVEID);
                ObservableCollection<DetailSummaryModel> taskData = new ObservableCollection<DetailSummaryModel>();
                foreach (RESEARCHTASK dbTask in taskList)
                {
                    string taskStr;
                    // Task text is "Title [TaskId]", or "Title [TaskId / AlternateId]" when an
                    // alternate id is set; a title Census search with TASKID 12 and ALTERNATEID
                    // A-3 gives "Census search [12 / A-3]".
                    if (string.IsNullOrEmpty(dbTask.ALTERNATEID))
                        taskStr = string.Format("{0} [{1}]", dbTask.TITLE, dbTask.TASKID);
                    else
                        taskStr = string.Format("{0} [{1} / {2}]", dbTask.TITLE, dbTask.TASKID, dbTask.ALTERNATEID);
                    taskData.Add(new DetailSummaryModel() { FieldName = dbTask.TaskTypeStr, Content = taskStr });
                }
                string information;
                // Objectives use the same bracket format, with RESEARCHOBJECTIVEID as the number.
                if (string.IsNullOrEmpty(dbObj.ALTERNATEID))
                    information = string.Format("{0} [{1}]", dbObj.TITLE, dbObj.RESEARCHOBJECTIVEID);
                else
                    information = string.Format("{0} [{1} / {2}]", dbObj.TITLE, dbObj.RESEARCHOBJECTIVEID, dbObj.ALTERNATEID);

                details.Add(new DetailSummaryModel() { FieldName = "Research Objective", Content = information, Children = taskData });
            }

            return details;
        }

        /// <summary>
        /// Seven rows for one objective, beginning with the title of the project it belongs to.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetObjectiveDetails(long objectiveID, out string headerText)
        {
            RESEARCHOBJECTIVE dbObj = GetDataAccess().GetRecord<RESEARCHOBJECTIVE>(objectiveID);
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            if (dbObj == null)
            {
                headerText = "Objective not found.";
                return details;
            }

            // build the data
            headerText = dbObj.TITLE;
            if (string.IsNullOrEmpty(headerText))
                headerText = "Objective untitled.";

            // A null PROJECTID becomes 0 through GetValueOrDefault before the lookup; if no
            // project comes back, the null-conditional leaves the Project row's content null
            // instead of throwing.
            PROJECT dbProject = GetDataAccess().GetRecord<PROJECT>(dbObj.PROJECTID.GetValueOrDefault());
            details.Add(new DetailSummaryModel() { FieldName = "Project", Content = dbProject?.TITLE });
            details.Add(new DetailSummaryModel() { FieldName = "Hypothesis", Content = dbObj.HYPOTHESIS });
            details.Add(new DetailSummaryModel() { FieldName = "Objective", Content = dbObj.OBJECTIVE });
            details.Add(new DetailSummaryModel() { FieldName = "Conclusion", Content = dbObj.CONCLUSION });
            details.Add(new DetailSummaryModel() { FieldName = "Status Note", Content = dbObj.STATUSNOTE });
            details.Add(new DetailSummaryModel() { FieldName = "Alternate ID", Content = dbObj.ALTERNATEID });
            details.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(dbObj.UPDATEDDATE) });

            return details;
        }

        /// <summary>
        /// Flat variant of the task rows built in GetProjectLinkDetails: one row per task, named by
        /// TaskTypeStr and formatted the same way, with no parent objective row.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetObjectiveLinkDetails(long objectiveID)
        {
            List<RESEARCHTASK> taskList = GetDataAccess().GetTasksForResearchObjective(objectiveID);

            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            foreach (RESEARCHTASK dbTask in taskList)
            {
                string taskStr;
                if (string.IsNullOrEmpty(dbTask.ALTERNATEID))
                    taskStr = string.Format("{0} [{1}]", dbTask.TITLE, dbTask.TASKID);
                else
                    taskStr = string.Format("{0} [{1} / {2}]", dbTask.TITLE, dbTask.TASKID, dbTask.ALTERNATEID);
                 details.Add(new DetailSummaryModel() { FieldName = dbTask.TaskTypeStr, Content = taskStr });
            }

            return details;
        }

        /// <summary>
        /// Eight rows for one task, placing it under its project and objective before its own
        /// dates, results and notes.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetTaskDetails(long taskID, out string headerText)
        {
            RESEARCHTASK dbTask = GetDataAccess().GetRecord<RESEARCHTASK>(taskID);
            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            if (dbTask == null)
            {
                headerText = "Task not found.";
                return details;
            }

            // build the data
            headerText = dbTask.TITLE;
            if (string.IsNullOrEmpty(headerText))
                headerText = "Task untitled.";
            // The parent chain runs task to objective to project, with null ids passed as 0. When
            // the objective is not found the project query is skipped, and both the Project and
            // Objective rows carry null content.
            RESEARCHOBJECTIVE dbObj = GetDataAccess().GetRecord<RESEARCHOBJECTIVE>(dbTask.RESEARCHOBJECTIVEID.GetValueOrDefault());
            PROJECT dbProject = dbObj == null ? null : GetDataAccess().GetRecord<PROJECT>(dbObj.PROJECTID.GetValueOrDefault());
            details.Add(new DetailSummaryModel() { FieldName = "Project", Content = dbProject?.TITLE });
            details.Add(new DetailSummaryModel() { FieldName = "Objective", Content = dbObj?.TITLE });
            // Start and completion dates come from the record's preformatted string properties
            // rather than from DateTimeUtils.
            details.Add(new DetailSummaryModel() { FieldName = "Start Date", Content = dbTask.StartDateStr });
            details.Add(new DetailSummaryModel() { FieldName = "Completion Date", Content = dbTask.CompletionDateStr });
            details.Add(new DetailSummaryModel() { FieldName = "Results", Content = dbTask.RESULTS });
            details.Add(new DetailSummaryModel() { FieldName = "Status Note", Content = dbTask.STATUSNOTE });
            details.Add(new DetailSummaryModel() { FieldName = "Alternate ID", Content = dbTask.ALTERNATEID });
            details.Add(new DetailSummaryModel() { FieldName = "Last Updated", Content = Fenvalix.Common.DateTimeUtils.DateTimeString(dbTask.UPDATEDDATE) });

            return details;
        }

        /// <summary>
        /// Lists one "Information Found" row per search result linked to the task, as supplied by
        /// DataContentLib.
        /// </summary>
        public ObservableCollection<DetailSummaryModel> GetTaskLinkDetails(long taskID)
        {
            // Each raw result returned for the task is wrapped in a SEARCHRESULTLINKVM before
            // being placed in a ChangeTrackingCollection.
            ChangeTrackingCollection<SEARCHRESULTLINKVM> resultLinkCollection =
                    new ChangeTrackingCollection<SEARCHRESULTLINKVM>(DataContentLib.GetSearchResultsByTask(taskID)
                    .Select(r =>
                    {
                        return new SEARCHRESULTLINKVM(r);
                    })); // fully-resolved collection of all Query Links for this Task

            ObservableCollection<DetailSummaryModel> details = new ObservableCollection<DetailSummaryModel>();
            foreach (SEARCHRESULTLINKVM resultLink in resultLinkCollection)
            {
                // FillResultInfoForDocument is called on each link before its YEAR, TEMPLATETITLE
                // and EventType are read for the row text.
                DataContentLib.FillResultInfoForDocument(resultLink);
                string information;
                // The event type is appended in brackets only when it adds something: it is
                // dropped when empty or already contained in the template title. YEAR 1880,
                // TEMPLATETITLE "Census" and EventType "Census" give "1880 Census", while
                // EventType "Residence" gives "1880 Census; [Residence]". The Contains check is
                // case-sensitive.
                if (string.IsNullOrEmpty(resultLink.EventType) || 
                    resultLink.TEMPLATETITLE.Contains(resultLink.EventType))
                    information = string.Format("{0} {1}", resultLink.YEAR, resultLink.TEMPLATETITLE);
                else
                    information = string.Format("{0} {1}; [{2}]", resultLink.YEAR, resultLink.TEMPLATETITLE, resultLink.EventType);
                details.Add(new DetailSummaryModel()
                {
                    FieldName = "Information Found",
                    Content = information
                });
            }

            return details;
        }

        #endregion

        #region Mapping

        /// <summary>
        /// Discards any existing libraries through CleanupConversionLibs and then creates new ones,
        /// so after the cleanup every null check below passes and each library is freshly
        /// constructed. The navigation class is set to ClassExternal here, which gives the second
        /// DataContentLib its own second TemplateLib rather than sharing the first. Returns whether
        /// the second pair exists.
        /// </summary>
        public bool SetupConversionLibs()
        {
            CleanupConversionLibs();

            Fenvalix.Common.ENavigation_Class navClass = Fenvalix.Common.ENavigation_Class.ClassExternal;
            if (TemplateLib1 == null)
                TemplateLib1 = new TemplateLib(this);
            if (TemplateLib2 == null)
            {
                if (navClass == Fenvalix.Common.ENavigation_Class.ClassExternal)
                    TemplateLib2 = new TemplateLib(this);
            }
            // Content libraries are created after the template libraries because each one takes a
            // TemplateLib in its constructor.
            if (DataContentLib1 == null)
                DataContentLib1 = new DataContentLib(this, TemplateLib1);
            if (DataContentLib2 == null)
            {
                if (navClass == Fenvalix.Common.ENavigation_Class.ClassExternal)
                    DataContentLib2 = new DataContentLib(this, TemplateLib2);
                else
                    DataContentLib2 = new DataContentLib(this, TemplateLib1);
            }

            return (DataContentLib2 != null && TemplateLib2 != null);
        }

        /// <summary>
        /// Releases all four libraries: each TemplateLib clears its layouts and template, and each
        /// DataContentLib clears its current document, before its field is set to null. Every step
        /// is guarded by a null check, so a second call does nothing.
        /// </summary>
        public void CleanupConversionLibs()
        {
            if (TemplateLib1 != null)
            {
                TemplateLib1.ClearLayouts(true, true, true);
                TemplateLib1.ClearTemplate();
                TemplateLib1 = null;
            }
            if (TemplateLib2 != null)
            {
                TemplateLib2.ClearLayouts(true, true, true);
                TemplateLib2.ClearTemplate();
                TemplateLib2 = null;
            }
            if (DataContentLib1 != null)
            {
                DataContentLib1.ClearCurrentDocument();
                DataContentLib1 = null;
            }
            if (DataContentLib2 != null)
            {
                DataContentLib2.ClearCurrentDocument();
                DataContentLib2 = null;
            }
        }
        /// <summary>
        /// Appends the template's fields to the caller's list without clearing it, so calling it
        /// twice on the same list adds every field twice. All common-layout fields are taken. For
        /// the details layout, a repeating field present on pages 0, 1 and 2 is added once, while a
        /// non-repeating field on page 3 is still added. The method returns true whenever it
        /// returns.
        /// </summary>
        private bool BuildFieldCollection(List<Fenvalix.Models.FieldModel> fieldCollection, TemplateLib tempLib)
        {
            FieldPagesSetModelVM detailsPageSet;

            // process the Common Layout fields
            FieldSetModelVM commonFieldSet = tempLib.GetCommonLayout();
            foreach (FieldModelVM field in commonFieldSet.Fields)
                fieldCollection.Add(field.Model);

            // process the fields of the details layout; repeating fields are taken only from page zero
            detailsPageSet = tempLib.GetDetailsLayout();
            // A template without a details layout contributes only its common fields.
            if (detailsPageSet != null)
            {
                foreach (var page in detailsPageSet.Pages)
                {
                    foreach (var field in page.Fields)
                    {
                        if (page.Page == 0 || !field.IsRepeatingField)
                            fieldCollection.Add(field.Model);
                    }
                }
            }

            return true;
        }
        /// <summary>
        /// Replaces the unmapped list for one subject type with a fresh collection of the mappable
        /// fields whose IsMapped is false. The old instance is not modified, so anything still
        /// holding it keeps the earlier contents. Event and Document have no such list and change
        /// nothing, as does any value not listed.
        /// </summary>
        private void RebuildUnmappedList(Fenvalix.Common.ESubjectType subjType)
        {
            switch (subjType)
            {
                case Fenvalix.Common.ESubjectType.Person:
                    this._UnmappedPersonFieldsCollection = new ObservableCollection<MappedFieldModel>(_MappablePersonFieldsCollection.Where(u => !u.IsMapped).ToList());
                    break;
                case Fenvalix.Common.ESubjectType.Business:
                    this._UnmappedBusFieldsCollection = new ObservableCollection<MappedFieldModel>(_MappableBusFieldsCollection.Where(u => !u.IsMapped).ToList());
                    break;
                case Fenvalix.Common.ESubjectType.Building:
                    this._UnmappedBldgFieldsCollection = new ObservableCollection<MappedFieldModel>(_MappableBldgFieldsCollection.Where(u => !u.IsMapped).ToList());
                    break;
                case Fenvalix.Common.ESubjectType.Ship:
                    this._UnmappedShipFieldsCollection = new ObservableCollection<MappedFieldModel>(_MappableShipFieldsCollection.Where(u => !u.IsMapped).ToList());
                    break;
                case Fenvalix.Common.ESubjectType.Artifact:
                    this._UnmappedArtifactFieldsCollection = new ObservableCollection<MappedFieldModel>(_MappableArtifactFieldsCollection.Where(u => !u.IsMapped).ToList());
                    break;
                case Fenvalix.Common.ESubjectType.Event:
                case Fenvalix.Common.ESubjectType.Document:
                    break;
            }
        }
        /// <summary>
        /// Common-field counterpart of RebuildUnmappedList, rebuilt the same way from the IsMapped
        /// flags.
        /// </summary>
        private void RebuildCommonUnmappedList()
        {
            this._CommonUnmappedFieldsCollection = new ObservableCollection<MappedFieldModel>(_CommonMappableFieldsCollection.Where(u => !u.IsMapped).ToList());
        }
        /// <summary>
        /// Records a mapping on both sides, as the rebuild methods need: the target remembers its
        /// source model and copies its text, and the source is flagged so it drops out of the
        /// unmapped lists on the next rebuild. To free a source, ClearSrcTargetMapping has to be
        /// called on its target.
        /// </summary>
        private void SetSrcTargetMapping(MappedFieldModel srcitem, MappedFieldModel targetitem)
        {
            targetitem.IsMapped = true;
            targetitem.SrcMappingModel = srcitem;
            targetitem.SrcText = srcitem.SrcText;

            srcitem.IsMapped = true;
        }
        /// <summary>
        /// Undoes SetSrcTargetMapping from the target side. The linked source, if any, is flagged
        /// unmapped again so a later rebuild returns it to the unmapped list, and the target loses
        /// its link and shows empty text.
        /// </summary>
        private void ClearSrcTargetMapping(MappedFieldModel targetitem)
        {
            if (targetitem.SrcMappingModel != null)
                targetitem.SrcMappingModel.IsMapped = false;
            targetitem.IsMapped = false;
            targetitem.SrcMappingModel = null;
            targetitem.SrcText = "";
        }
        /// <summary>
        /// Looks for the single person target field matching an info type and role, and returns
        /// true only for exactly one match, with idx at its index. With several matches idx ends at
        /// the last one and the result is false; with none idx stays -1. ROLECODE is compared as a
        /// nullable, so a null role matches only a null role.
        /// </summary>
        private bool FindPersonMatchingTargetField(long infoTypeCode, long subjectType, long? roleCode, out int idx)
        {
            idx = -1;
            int foundCount = 0;
            for (int i = 0; i < _MappedPersonFieldsCollection.Count; i++)
            {
                // Subject type counts only when both the candidate's and the caller's are
                // positive. Given rows (info 5, subject 0, role null) and (info 5, subject 2, role
                // null), a search for info 5, subject 2, role null matches both, the first because
                // its subject type is 0. The result is false with idx 1.
                if (_MappedPersonFieldsCollection[i].SUBJECTTYPE > 0 && subjectType > 0)
                {
                    if (_MappedPersonFieldsCollection[i].INFOTYPECODE == infoTypeCode &&
                        _MappedPersonFieldsCollection[i].SUBJECTTYPE == subjectType &&
                        _MappedPersonFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
                else
                {
                    if (_MappedPersonFieldsCollection[i].INFOTYPECODE == infoTypeCode && _MappedPersonFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
            }

            return (foundCount == 1);
        }
        /// <summary>
        /// Same matching rules as FindPersonMatchingTargetField, applied to the business mapped
        /// fields.
        /// </summary>
        private bool FindBusMatchingTargetField(long infoTypeCode, long subjectType, long? roleCode, out int idx)
        {
            idx = -1;
            int foundCount = 0;
            for (int i = 0; i < _MappedBusFieldsCollection.Count; i++)
            {
                if (_MappedBusFieldsCollection[i].SUBJECTTYPE > 0 && subjectType > 0)
                {
                    if (_MappedBusFieldsCollection[i].INFOTYPECODE == infoTypeCode &&
                        _MappedBusFieldsCollection[i].SUBJECTTYPE == subjectType &&
                        _MappedBusFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
                else
                {
                    if (_MappedBusFieldsCollection[i].INFOTYPECODE == infoTypeCode && _MappedBusFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
            }

            return (foundCount == 1);
        }
        /// <summary>
        /// Same matching rules as FindPersonMatchingTargetField, applied to the building mapped
        /// fields.
        /// </summary>
        private bool FindBldgMatchingTargetField(long infoTypeCode, long subjectType, long? roleCode, out int idx)
        {
            idx = -1;
            int foundCount = 0;
            for (int i = 0; i < _MappedBldgFieldsCollection.Count; i++)
            {
                if (_MappedBldgFieldsCollection[i].SUBJECTTYPE > 0 && subjectType > 0)
                {
                    if (_MappedBldgFieldsCollection[i].INFOTYPECODE == infoTypeCode &&
                        _MappedBldgFieldsCollection[i].SUBJECTTYPE == subjectType &&
                        _MappedBldgFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
                else
                {
                    if (_MappedBldgFieldsCollection[i].INFOTYPECODE == infoTypeCode && _MappedBldgFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
            }

            return (foundCount == 1);
        }
        /// <summary>
        /// Same matching rules as FindPersonMatchingTargetField, applied to the ship mapped fields.
        /// </summary>
        private bool FindShipMatchingTargetField(long infoTypeCode, long subjectType, long? roleCode, out int idx)
        {
            idx = -1;
            int foundCount = 0;
            for (int i = 0; i < _MappedShipFieldsCollection.Count; i++)
            {
                if (_MappedShipFieldsCollection[i].SUBJECTTYPE > 0 && subjectType > 0)
                {
                    if (_MappedShipFieldsCollection[i].INFOTYPECODE == infoTypeCode &&
                        _MappedShipFieldsCollection[i].SUBJECTTYPE == subjectType &&
                        _MappedShipFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
                else
                {
                    if (_MappedShipFieldsCollection[i].INFOTYPECODE == infoTypeCode && _MappedShipFieldsCollection[i].ROLECODE == roleCode)
                    {
                        idx = i;
                        foundCount++;
                    }
                }
            }

            return (foundCount == 1);
        }

        #endregion
    }
}
