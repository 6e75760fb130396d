/*
 * Stores and loads two kinds of links: links between research objectives and their targets, and
 * search-result links that tie documents to tasks. Each save decides between insert and update
 * from the record's id, and after an insert the generated id is written back into the view-model.
 * SaveResearchTargetLinks applies a change-tracking collection's removals, additions and edits,
 * then accepts them, and SaveSubjectTasks runs it for every task's objective. FillTargetLinkText
 * and FillResultInfoForDocument add display data looked up by subject or by document. Save
 * failures and search-result delete failures are logged and shown in a dialog rather than
 * rethrown, and target-link changes raise HadTaskChanges on the shared _currentResearchObjective
 * when one is set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Windows;
using DevExpress.Mvvm;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        #region *** Research Target Links ***

        /// <summary>
        /// Copies the view-model into a data-access record. It inserts when the link has no real id
        /// yet, and updates only when the view-model reports IsChanged, so an unchanged link that
        /// already exists makes no database call at all. A null DETAILNOTES is stored as an empty
        /// string in both paths.
        /// </summary>
        public void SaveResearchTarget (RESEARCHTARGETLINKVM researchTargetLinkVM)
        {
            // Zero and negative ids both count as unsaved. For example, RESEARCHTARGETID -1 takes
            // the insert path, while 42 with IsChanged false does nothing.
            if (researchTargetLinkVM.RESEARCHTARGETID <= 0)
            {
                try
                {
                    var record = new Fenvalix.DataAccess.RESEARCHTARGETLINK
                    {
                        RESEARCHOBJECTIVEID = researchTargetLinkVM.RESEARCHOBJECTIVEID,
                        TARGETID = researchTargetLinkVM.TARGETID,
                        TARGETTYPE = (long)researchTargetLinkVM.TARGETTYPE,
                        DETAILNOTES = researchTargetLinkVM.DETAILNOTES ?? String.Empty
                    };
                    // Writing the returned key back into the view-model means a second save of the
                    // same object goes to the update branch instead of inserting a duplicate. If
                    // InsertRecord throws, the id keeps its old non-positive value.
                    researchTargetLinkVM.RESEARCHTARGETID = DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.RESEARCHTARGETLINK>(record);
                }
                catch (Exception ex)
                {
                    // The exception is logged, shown to the user, and then swallowed, so callers
                    // such as SaveResearchTargetLinks carry on with their remaining items.
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The new research target link could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
                if (_currentResearchObjective != null)
                    _currentResearchObjective.HadTaskChanges = true;
            }
            else if (researchTargetLinkVM.IsChanged)
            {
                try
                {
                    // Unlike the insert record, this one carries RESEARCHTARGETID so that
                    // UpdateRecord can find the row. Every other column is overwritten from the
                    // view-model, not just the properties that changed.
                    var record = new Fenvalix.DataAccess.RESEARCHTARGETLINK
                    {
                        RESEARCHTARGETID = researchTargetLinkVM.RESEARCHTARGETID,
                        RESEARCHOBJECTIVEID = researchTargetLinkVM.RESEARCHOBJECTIVEID,
                        TARGETID = researchTargetLinkVM.TARGETID,
                        TARGETTYPE = (long)researchTargetLinkVM.TARGETTYPE,
                        DETAILNOTES = researchTargetLinkVM.DETAILNOTES ?? String.Empty
                    };
                    DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.RESEARCHTARGETLINK>(record);
                    // Here the flag is inside the try, so it is raised only when UpdateRecord
                    // returns without throwing.
                    if (_currentResearchObjective != null)
                        _currentResearchObjective.HadTaskChanges = true;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The modified research target link is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }


        /// <summary>
        /// Deletes every link in the collection, not only its RemovedItems, and raises the
        /// objective flag once per item. An empty collection leaves the flag untouched, and the
        /// collection's own change tracking is not reset here.
        /// </summary>
        public void DeleteResearchTargets (ChangeTrackingCollection<RESEARCHTARGETLINKVM> targetLinks)
        {
            foreach (var target in targetLinks)
            {
                DeleteResearchTarget(target);
                if (_currentResearchObjective != null)
                    _currentResearchObjective.HadTaskChanges = true;
            }
        }

        /// <summary>
        /// A null view-model is skipped. A null RESEARCHTARGETID is passed as 0, so the delete call
        /// is still made for a link that was never inserted.
        /// </summary>
        public void DeleteResearchTarget (RESEARCHTARGETLINKVM researchTargetVM)
        {
            if (researchTargetVM != null)
            {
                DataSvc.GetDataAccess().DeleteRecord<Fenvalix.Models.RESEARCHTARGETLINK>(researchTargetVM.RESEARCHTARGETID ?? 0);
            }
        }


        /// <summary>
        /// Hands the target id and type straight to the data layer with no range check. Unlike the
        /// other changes in this region, it does not raise HadTaskChanges on the current objective.
        /// </summary>
        public void DeleteAllResearchLinksToTarget (long targetID, long TargetType)
        {
            DataSvc.GetDataAccess().DeleteResearchLinksToTarget(targetID, TargetType);
        }

        #endregion


        #region *** Research Objective Targets ***

        /// <summary>
        /// An objective id of zero or below returns a new empty list without querying. Each row is
        /// mapped to a model, and the long TARGETTYPE column is cast back to EResearchTargetType.
        /// </summary>
        public List<Fenvalix.Models.RESEARCHTARGETLINK> GetResearchTargetModelsByObjective(long objectiveID)
        {
            if (objectiveID > 0)
            {
                var models = new List<Fenvalix.Models.RESEARCHTARGETLINK>();
                var result = DataSvc.GetDataAccess().GetResearchTargetLinksByObj(objectiveID);
                foreach (Fenvalix.DataAccess.RESEARCHTARGETLINK row in result)
                {
                    // The display fields start as empty strings rather than null, so they are safe
                    // to bind until FillTargetLinkText fills them with subject details.
                    models.Add(new Fenvalix.Models.RESEARCHTARGETLINK
                    {
                        RESEARCHTARGETID = row.RESEARCHTARGETID,
                        RESEARCHOBJECTIVEID = row.RESEARCHOBJECTIVEID,
                        TARGETID = row.TARGETID,
                        TARGETTYPE = (EResearchTargetType)row.TARGETTYPE,
                        LinkTitle = "",
                        LinkAltID = "",
                        AltField2 = "",
                        AltField1 = "",
                        ToolTipText = "",
                        DETAILNOTES = row.DETAILNOTES ?? String.Empty
                    });
                }
                return models;
            }
            return new List<Fenvalix.Models.RESEARCHTARGETLINK>();
        }

        /// <summary>
        /// Declared as IEnumerable&lt;dynamic&gt; but always returns a list of RESEARCHTARGETLINK
        /// models. An id of zero or below gives an empty list without a query.
        /// </summary>
        public IEnumerable<dynamic> GetResearchTargetModelsByTarget (long targetID, EResearchTargetType targetType)
        {
            if (targetID > 0)
            {
                var models = new List<Fenvalix.Models.RESEARCHTARGETLINK>();
                var result = DataSvc.GetDataAccess().GetResearchTargetLinksByTarget(targetID, targetType);
                // Rows are read as dynamic, so each property name below is resolved at run time; a
                // name the row lacks fails only when this loop reaches it. DETAILNOTES is not
                // copied in this mapping.
                foreach (dynamic row in result)
                {
                    models.Add(new Fenvalix.Models.RESEARCHTARGETLINK
                    {
                        RESEARCHTARGETID = row.RESEARCHTARGETID,
                        RESEARCHOBJECTIVEID = row.RESEARCHOBJECTIVEID,
                        TARGETID = row.TARGETID,
                        TARGETTYPE = (EResearchTargetType)row.TARGETTYPE,
                        LinkTitle = "",
                        LinkAltID = "",
                        AltField1 = "",
                        AltField2 = "",
                        ToolTipText = ""
                    });
                }
                return models;
            }
            return new List<Fenvalix.Models.RESEARCHTARGETLINK>();
        }


        /// <summary>
        /// Loads the subject whose id is TARGETID, asking for the ESubjectType that matches the
        /// link's target type. It sets LinkTitle from BuildFullName, and builds ToolTipText as the
        /// title followed by one line per detail that has data. Target types without a case leave
        /// the model unchanged.
        /// </summary>
        public void FillTargetLinkText (Fenvalix.Models.RESEARCHTARGETLINK modelLink)
        {
            // The subject and the builder are declared once and assigned separately in each case.
            SUBJECTVM subject;
            System.Text.StringBuilder tooltipText;

            switch (modelLink.TARGETTYPE)
            {
                case EResearchTargetType.Person:
                    subject = DataSvc.GetSubject(modelLink.TARGETID, (int)ESubjectType.Person);
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Person);
                    // Other surnames go after two spaces in square brackets. For example, a title
                    // "Ann Lee" with OTHERSURNAMES "Smith" becomes "Ann Lee  [Smith]", and the
                    // tooltip then starts with that text.
                    if (!String.IsNullOrEmpty(subject.OTHERSURNAMES))
                        modelLink.LinkTitle += "  [" + subject.OTHERSURNAMES + "]";

                    tooltipText = new System.Text.StringBuilder(modelLink.LinkTitle);
                    // An event line is added when its date or its location is non-empty. A date is
                    // followed by " - " and the location when both exist, and a location alone is
                    // used when there is no date. With EVENT1DATE "1850" and EVENT1LOCATION "York"
                    // the line reads "b. 1850 - York"; with only the location it reads "b. York";
                    // with neither, no line is added.
                    if ((!String.IsNullOrEmpty(subject.EVENT1DATE)) || (!String.IsNullOrEmpty(subject.EVENT1LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("b. ");
                        if (!String.IsNullOrEmpty(subject.EVENT1DATE)) {
                            tooltipText.Append(subject.EVENT1DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT1LOCATION))
                                tooltipText.Append(" - " + subject.EVENT1LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT1LOCATION);
                        }
                    }
                    // The second and third events follow the same date-or-location pattern, each
                    // with its own prefix.
                    if ((!String.IsNullOrEmpty(subject.EVENT2DATE)) || (!String.IsNullOrEmpty(subject.EVENT2LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("m. ");
                        if (!String.IsNullOrEmpty(subject.EVENT2DATE)) {
                            tooltipText.Append(subject.EVENT2DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT2LOCATION))
                                tooltipText.Append(" - " + subject.EVENT2LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT2LOCATION);
                        }
                    }
                    if ((!String.IsNullOrEmpty(subject.EVENT3DATE)) || (!String.IsNullOrEmpty(subject.EVENT3LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("d. ");
                        if (!String.IsNullOrEmpty(subject.EVENT3DATE)) {
                            tooltipText.Append(subject.EVENT3DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT3LOCATION))
                                tooltipText.Append(" - " + subject.EVENT3LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT3LOCATION);
                        }
                    }
                    // These values are copied as they are, so a null on the subject stays null on
                    // the model.
                    modelLink.LinkAltID = subject.ALTERNATEID;
                    modelLink.AltField1 = subject.ALTFIELD1;
                    modelLink.AltField2 = subject.ALTFIELD2;
                    modelLink.ToolTipText = tooltipText.ToString();
                    break;

                // For organizations, Name2 gets its own Owner line. The second event shows only
                // its date, so EVENT2LOCATION is not used here.
                case EResearchTargetType.Organization:
                    subject = DataSvc.GetSubject(modelLink.TARGETID, (int)ESubjectType.Organization);
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Organization);
                    tooltipText = new System.Text.StringBuilder(modelLink.LinkTitle);
                    // The Owner line is skipped when Name2 is null or empty.
                    if (!String.IsNullOrEmpty(subject.Name2))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append(string.Format("Owner: {0}", subject.Name2));
                    }

                    if ((!String.IsNullOrEmpty(subject.EVENT1DATE)) || (!String.IsNullOrEmpty(subject.EVENT1LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Opened: ");
                        if (!String.IsNullOrEmpty(subject.EVENT1DATE)) {
                            tooltipText.Append(subject.EVENT1DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT1LOCATION))
                                tooltipText.Append(" - " + subject.EVENT1LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT1LOCATION);
                        }
                    }
                    // The Closed line needs EVENT2DATE; a location with no date adds nothing.
                    if (!String.IsNullOrEmpty(subject.EVENT2DATE))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Closed: ");
                        tooltipText.Append(subject.EVENT2DATE);
                    }
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Organization);
                    modelLink.LinkAltID = subject.ALTERNATEID;
                    modelLink.AltField1 = subject.ALTFIELD1;
                    modelLink.AltField2 = subject.ALTFIELD2;
                    modelLink.ToolTipText = tooltipText.ToString();
                    break;

                // Facilities get no extra name lines, only a Built line from the first event and a
                // date-only Destroyed line from the second.
                case EResearchTargetType.Facility:
                    subject = DataSvc.GetSubject(modelLink.TARGETID, (int)ESubjectType.Facility);
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Facility);
                    tooltipText = new System.Text.StringBuilder(modelLink.LinkTitle);
                    if ((!String.IsNullOrEmpty(subject.EVENT1DATE)) || (!String.IsNullOrEmpty(subject.EVENT1LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Built: ");
                        if (!String.IsNullOrEmpty(subject.EVENT1DATE)) {
                            tooltipText.Append(subject.EVENT1DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT1LOCATION))
                                tooltipText.Append(" - " + subject.EVENT1LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT1LOCATION);
                        }
                    }
                    if (!String.IsNullOrEmpty(subject.EVENT2DATE))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Destroyed: ");
                        tooltipText.Append(subject.EVENT2DATE);
                    }
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Facility);
                    modelLink.LinkAltID = subject.ALTERNATEID;
                    modelLink.AltField1 = subject.ALTFIELD1;
                    modelLink.AltField2 = subject.ALTFIELD2;
                    modelLink.ToolTipText = tooltipText.ToString();
                    break;

                // For ships, Name2 is shown as the country of registration, followed by a First
                // voyage line for the first event and a date-only Closed line for the second.
                case EResearchTargetType.Ship:
                    subject = DataSvc.GetSubject(modelLink.TARGETID, (int)ESubjectType.Ship);
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Ship);
                    tooltipText = new System.Text.StringBuilder(modelLink.LinkTitle);
                    if (!String.IsNullOrEmpty(subject.Name2))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append(string.Format("Country of Registration: {0}", subject.Name2));
                    }
                    if ((!String.IsNullOrEmpty(subject.EVENT1DATE)) || (!String.IsNullOrEmpty(subject.EVENT1LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("First voyage: ");
                        if (!String.IsNullOrEmpty(subject.EVENT1DATE)) {
                            tooltipText.Append(subject.EVENT1DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT1LOCATION))
                                tooltipText.Append(" - " + subject.EVENT1LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT1LOCATION);
                        }
                    }
                    if (!String.IsNullOrEmpty(subject.EVENT2DATE))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Closed: ");
                        tooltipText.Append(subject.EVENT2DATE);
                    }
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Ship);
                    modelLink.LinkAltID = subject.ALTERNATEID;
                    modelLink.AltField1 = subject.ALTFIELD1;
                    modelLink.AltField2 = subject.ALTFIELD2;
                    modelLink.ToolTipText = tooltipText.ToString();
                    break;

                // For artifacts, Name2, Name3 and Name4 each get their own line when non-empty.
                // For example, Name2 "Smith" and Name4 "Museum" with Name3 empty add "Maker:
                // Smith" and "Current Owner: Museum", and no Original Owner line.
                case EResearchTargetType.Artifact:
                    subject = DataSvc.GetSubject(modelLink.TARGETID, (int)ESubjectType.Artifact);
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Artifact);
                    tooltipText = new System.Text.StringBuilder(modelLink.LinkTitle);
                    if (!String.IsNullOrEmpty(subject.Name2))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append(string.Format("Maker: {0}", subject.Name2));
                    }
                    if (!String.IsNullOrEmpty(subject.Name3))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append(string.Format("Original Owner: {0}", subject.Name3));
                    }
                    if (!String.IsNullOrEmpty(subject.Name4))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append(string.Format("Current Owner: {0}", subject.Name4));
                    }
                    if ((!String.IsNullOrEmpty(subject.EVENT1DATE)) || (!String.IsNullOrEmpty(subject.EVENT1LOCATION)))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Made: ");
                        if (!String.IsNullOrEmpty(subject.EVENT1DATE)) {
                            tooltipText.Append(subject.EVENT1DATE);
                            if (!String.IsNullOrEmpty(subject.EVENT1LOCATION))
                                tooltipText.Append(" - " + subject.EVENT1LOCATION);
                        }
                        else {
                            tooltipText.Append(subject.EVENT1LOCATION);
                        }
                    }
                    // As with the other non-person types, only the second event's date is shown,
                    // under the label "Lost/Disposed: ".
                    if (!String.IsNullOrEmpty(subject.EVENT2DATE))
                    {
                        tooltipText.Append(Environment.NewLine);
                        tooltipText.Append("Lost/Disposed: ");
                        tooltipText.Append(subject.EVENT2DATE);
                    }
                    modelLink.LinkTitle = DataSvc.BuildFullName(subject.Name1, subject.Name2, subject.Name3, subject.Name4, ESubjectType.Artifact);
                    modelLink.LinkAltID = subject.ALTERNATEID;
                    modelLink.AltField1 = subject.ALTFIELD1;
                    modelLink.AltField2 = subject.ALTFIELD2;
                    modelLink.ToolTipText = tooltipText.ToString();
                    break;
            }
        }


        /// <summary>
        /// A null collection is a no-op. Each task's Objective is dereferenced without a null
        /// check, so every task in the collection must have one.
        /// </summary>
        private void SaveSubjectTasks (ChangeTrackingCollection<TaskPanelRecordVM>? tasks)
        {
            if (tasks != null)
            {
                foreach (TaskPanelRecordVM task in tasks)
                {
                    SaveResearchTargetLinks(task.Objective.ResearchTargets);
                }
            }
        }


        /// <summary>
        /// Applies the tracked changes in a fixed order: removals are deleted, additions are
        /// inserted, and modifications are updated. AcceptChanges then clears the tracking, so
        /// calling this again does not repeat the same work.
        /// </summary>
        public void SaveResearchTargetLinks (ChangeTrackingCollection<RESEARCHTARGETLINKVM> targetLinks)
        {
            foreach (var removedTargetLink in targetLinks.RemovedItems)
            {
                DeleteResearchTarget(removedTargetLink);
            }
            // Added items usually carry a non-positive id, so SaveResearchTarget sends them down
            // its insert path and writes the new keys back before AcceptChanges runs.
            foreach (var newTargetLink in targetLinks.AddedItems)
            {
                SaveResearchTarget(newTargetLink);
            }
            // Modified items reach the database only if their IsChanged flag is still set, because
            // SaveResearchTarget checks it.
            foreach (var changedTargetLink in targetLinks.ModifiedItems)
            {
                SaveResearchTarget(changedTargetLink);
            }
            // This runs even when an individual save or delete reported an error, because those
            // methods show the problem and do not throw.
            targetLinks.AcceptChanges();
        }

        #endregion


        #region *** Search Results ***


        /// <summary>
        /// An id of -1 marks the result as unsaved, so SaveSearchResult will insert it. taskID
        /// defaults to -1 when the task is not known yet.
        /// </summary>
        public Fenvalix.Models.SEARCHRESULTLINK NewSearchResult (long taskID = -1)
        {
            return new Fenvalix.Models.SEARCHRESULTLINK() { SEARCHRESULTID = -1, DOCUMENTID = null, TASKID = taskID };
        }

        /// <summary>
        /// A task id of zero or below returns an empty list and skips the database query.
        /// </summary>
        public List<Fenvalix.Models.SEARCHRESULTLINK> GetSearchResultsByTask (long taskID)
        {
            if (taskID > 0)
            {
                return GetDataAccess().GetSearchResultsForTask(taskID);
            }
            return new List<Fenvalix.Models.SEARCHRESULTLINK>();
        }

        public void DeleteSearchResult (long searchResultId)
        {
            try
            {
                GetDataAccess().DeleteRecord<Fenvalix.DataAccess.SEARCHRESULTLINK>(searchResultId);
                // Notify any listeners that the task and document lists need a refresh
                Messenger.Default.Send("REFRESH THE TASKS LIST");
                // Both messages are sent only after DeleteRecord returns without throwing; a
                // failed delete goes to the catch block and sends neither.
                Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The search result being deleted is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        /// <summary>
        /// Unlike SaveResearchTarget, only a negative id means a new record here, so id 0 goes to
        /// the update branch. An update runs only when one of the three per-property change flags
        /// is set.
        /// </summary>
        public void SaveSearchResult (SEARCHRESULTLINKVM searchResultVM)
        {
            if (searchResultVM.SEARCHRESULTID < 0)
            {
                try
                {
                    var record = new Fenvalix.DataAccess.SEARCHRESULTLINK
                    {
                        DocumentID = searchResultVM.DOCUMENTID,
                        TASKID = searchResultVM.TASKID,
                    };
                    // The generated key replaces the -1 placeholder, so a later save of the same
                    // view-model updates that row instead of inserting again.
                    searchResultVM.SEARCHRESULTID = GetDataAccess().InsertRecord<Fenvalix.DataAccess.SEARCHRESULTLINK>(record);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The new search result could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
            else if ((searchResultVM.DOCUMENTIDIsChanged) || (searchResultVM.TASKIDIsChanged) || (searchResultVM.SEARCHRESULTIDIsChanged))
            {
                try
                {
                    // The update writes the document and task ids together with the existing key,
                    // whichever of the three flags triggered it.
                    var record = new Fenvalix.DataAccess.SEARCHRESULTLINK
                    {
                        SEARCHRESULTID = searchResultVM.SEARCHRESULTID,
                        DocumentID = searchResultVM.DOCUMENTID,
                        TASKID = searchResultVM.TASKID,
                    };
                    GetDataAccess().UpdateRecord<Fenvalix.DataAccess.SEARCHRESULTLINK>(record);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The modified search result is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }


        /// <summary>
        /// Does nothing unless DOCUMENTID is set and positive. It loads the document's summary info
        /// and copies it onto the view-model for display and sorting.
        /// </summary>
        public void FillResultInfoForDocument (SEARCHRESULTLINKVM resultLink)
        {
            if ((resultLink.DOCUMENTID !=null) && (resultLink.DOCUMENTID > 0))
            {
                var info = GetDataAccess().GetDocResultInfo((long)resultLink.DOCUMENTID);
                // Keep the place summary current for sorting
                var save = resultLink.IsChanged;
                if (info != null)
                    resultLink.PLACESUMMARY = info.PLACESUMMARY;
                // This still runs when info is null, which simply keeps a clean link clean.
                if(save == false)
                {
                    resultLink.AcceptChanges();
                }
                // These properties are set after AcceptChanges, so whether they mark the link as
                // changed depends on the view-model, not on the step above.
                if (info != null)
                {
                    resultLink.AdminDiv1 = info.AdminDiv1;
                    resultLink.AdminDiv2 = info.AdminDiv2;
                    resultLink.AdminDiv3 = info.AdminDiv3;
                    resultLink.AdminDiv4 = info.AdminDiv4;
                    resultLink.AdminDiv5 = info.AdminDiv5;
                    resultLink.ALTERNATEID = info.ALTERNATEID;
                    resultLink.Country = info.Country;
                    resultLink.CREATEDDATE = info.CREATEDDATE;
                    resultLink.CreatedDateStr = info.CreatedDateStr;
                    resultLink.UPDATEDDATE = info.UPDATEDDATE;
                    resultLink.UpdatedDateStr = info.UpdatedDateStr;
                    resultLink.CreatedBy = info.CreatedBy;
                    resultLink.UpdatedBy = info.UpdatedBy;
                    resultLink.TEMPLATECODE = info.TEMPLATECODE;
                    resultLink.TEMPLATETITLE = info.TEMPLATETITLE;
                    resultLink.SourceLabel = info.SourceLabel;
                    resultLink.SourceTitle = info.SourceTitle;
                    resultLink.RepositoryName = info.RepositoryName;
                    resultLink.DESCRIPTION = info.DESCRIPTION;
                    resultLink.YEAR = info.YEAR;
                    resultLink.SORTDATE = info.SORTDATE;
                    resultLink.REMARKS = info.REMARKS;

                    resultLink.ALTERNATEID = info.ALTERNATEID;
                    resultLink.EventType = info.EventType;
                    resultLink.Country = info.Country;
                    resultLink.USERRATING = info.USERRATING;
                    resultLink.AUTHORED = info.AUTHORED;
                    resultLink.ORIGINALITY = info.ORIGINALITY;
                    resultLink.SUBJECT = info.SUBJECT;
                    resultLink.INFORMANT = info.INFORMANT;
                    resultLink.RECIPIENT = info.RECIPIENT;
                    resultLink.FILEPATH = info.FILEPATH;
                    resultLink.ACCESSDATE = info.ACCESSDATE;
                    resultLink.AccessDateStr = info.AccessDateStr;
                    resultLink.THUMBNAIL = info.THUMBNAIL;
                    resultLink.FILENAME = info.FILENAME;
                    resultLink.URL = info.URL;
                }
            }
        }

        #endregion
    }
}
