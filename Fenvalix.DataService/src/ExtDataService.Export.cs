/*
 * Walks a project's research tree to decide which linked records join the per-type transfer sets,
 * runs a staged merge of those sets into the current database, and writes subject, repository and
 * source records out to an external file. The Expand methods read checkbox nodes in rules.RuleSet
 * and call AddObject on the objective, subject, task, repository, source and document transfer
 * sets, moving downward from project to objective to task. The merge method runs the Do...Import
 * steps in a fixed order inside four transactions and advances a 0–100 progress value. The export
 * loops go through each set's XferDict and pass every new or changed entry to an XferOut method.
 * That method fills a CPerson, CRepository or CSource and calls ExtDBAccess. A -99 result from the
 * repository or source writer means the user declined the media copy choice, and it stops the
 * loop.
 */
using DevExpress.Mvvm;
using DevExpress.XtraReports.UI;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Adds every objective of the project to _objectiveTransfers. For each objective it then
        /// follows the first two sub-rules under RuleSet[0]: the first pulls in linked subjects,
        /// and the second pulls in tasks and what hangs below them. Objectives with a null id are
        /// skipped entirely, including their expansion. The rule nodes are read by position, so
        /// their order in the rule tree decides what each checkbox means.
        /// </summary>
        private void ExpandProjectwithObjectives(TransferRules rules, long projectID)
        {
            var objectives = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<RESEARCHOBJECTIVE>(projectID, "PROJECTID");

            // Both sub-rule nodes are fetched once before the loop, so their IsChecked state
            // applies the same way to every objective of the project.
            RecordRule subRule1 = rules.RuleSet[0].SubRules[0];
            RecordRule subRule2 = rules.RuleSet[0].SubRules[1];

            if (objectives != null)
            {
                foreach (RESEARCHOBJECTIVE obj in objectives)
                {
                    if (obj.RESEARCHOBJECTIVEID != null)
                    {
                        // add objective
                        _objectiveTransfers.AddObject((long)obj.RESEARCHOBJECTIVEID, false);

                        if (subRule1.IsChecked || subRule2.IsChecked)
                        {
                            // The two sub-rules are independent; when both are checked, subjects
                            // are expanded before tasks for the same objective.
                            if (subRule1.IsChecked)
                            {
                                // expand objective with subject
                                ExpandObjectivewithSubjects(rules, (long)obj.RESEARCHOBJECTIVEID);
                            }
                            if (subRule2.IsChecked)
                            {
                                // expand objective with tasks and infoRecs
                                ExpandObjectivewithTasks(rules, (long)obj.RESEARCHOBJECTIVEID);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds to _subjectTransfers the TARGETID of each research target link of the objective
        /// whose TARGETTYPE is Subject, Unused222 or SourceRecords. Links of any other type,
        /// including Unspecified and values outside the listed cases, are passed over, as are links
        /// with a null TARGETID.
        /// </summary>
        private void ExpandObjectivewithSubjects(TransferRules rules, long objectiveID)
        {
            var targetLinks = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<RESEARCHTARGETLINK>(objectiveID, "RESEARCHOBJECTIVEID");

            if (targetLinks != null)
            {
                foreach (RESEARCHTARGETLINK tl in targetLinks)
                {
                    if (tl.TARGETID != null)
                    {
                        // Inside the switch, continue moves on to the next link of the foreach,
                        // while break only leaves the switch and falls through to the AddObject
                        // call below. For example, a PlaceNames link is skipped and a Subject link
                        // is added.
                        switch ((EResearchTargetType)tl.TARGETTYPE)
                        {
                            // Older research object types (0) have this value
                            case EResearchTargetType.Unspecified: continue;

                            // What used to be Contacts	//SUBJECTS
                            case EResearchTargetType.Subject: break;

                            // What used to be Dates
                            case EResearchTargetType.Unused222: break;

                            // What used to be Reports
                            case EResearchTargetType.SourceRecords: break;

                            // Used to be Places
                            case EResearchTargetType.PlaceNames: continue;

                            // Used to be Things
                            case EResearchTargetType.ThingNames: continue;

                            // Used to be Concepts
                            case EResearchTargetType.ConceptsIdeas: continue;

                            default: continue;
                        }

                        // add subject	
                        _subjectTransfers.AddObject((long)tl.TARGETID, false);
                    }
                }
            }
        }

        /// <summary>
        /// Resolves three task sub-rules (repository, source, information records) from a rule path
        /// that depends on the sync type, then adds each task of the objective to _taskTransfers
        /// and expands it per checked rule. For ExportAllResearchObjectives the task rules sit
        /// under RuleSet[0].SubRules[1], the same node that enabled task expansion in
        /// ExpandProjectwithObjectives. Otherwise they sit directly under RuleSet[1].
        /// </summary>
        private void ExpandObjectivewithTasks(TransferRules rules, long objectiveID)
        {
            bool bSubRule1, bSubRule2, bSubRule3;

            if (rules.SelectingType == ESyncType.ExportAllResearchObjectives)
            {
                bSubRule1 = rules.RuleSet[0].SubRules[1].SubRules[0].IsChecked;
                bSubRule2 = rules.RuleSet[0].SubRules[1].SubRules[1].IsChecked;
                bSubRule3 = rules.RuleSet[0].SubRules[1].SubRules[2].IsChecked;

                // The nested event and family choices are copied into the shared _transferEvents
                // and _transferFamilies fields only when the information-record rule is checked;
                // when it is not, those fields keep whatever value an earlier call left in them.
                if (bSubRule3)
                {
                    _transferEvents = rules.RuleSet[0].SubRules[1].SubRules[2].SubRules[0].IsChecked;
                    _transferFamilies = rules.RuleSet[0].SubRules[1].SubRules[2].SubRules[1].IsChecked;
                }
            }
            else
            {
                bSubRule1 = rules.RuleSet[1].SubRules[0].IsChecked;
                bSubRule2 = rules.RuleSet[1].SubRules[1].IsChecked;
                bSubRule3 = rules.RuleSet[1].SubRules[2].IsChecked;

                if (bSubRule3)
                {
                    _transferEvents = rules.RuleSet[1].SubRules[2].SubRules[0].IsChecked;
                    _transferFamilies = rules.RuleSet[1].SubRules[2].SubRules[1].IsChecked;
                }
            }

            // The rule flags were computed before this query, once per objective, so every task of
            // this objective is expanded with the same choices.
            var tasks = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<RESEARCHTASK>(objectiveID, "RESEARCHOBJECTIVEID");

            if (tasks != null)
            {
                foreach (RESEARCHTASK task in tasks)
                {
                    if (task.TASKID != null)
                    {
                        // add task
                        _taskTransfers.AddObject((long)task.TASKID, false);

                        // For one task the order is repository, then source, then information
                        // records, and each runs only on its own flag.
                        if (bSubRule3 || bSubRule1 || bSubRule2)
                        {
                            if (bSubRule1)
                            {
                                // expand task with repository
                                ExpandTaskwithRepository(rules, (long)task.TASKID);
                            }
                            if (bSubRule2)
                            {
                                // expand task with source
                                ExpandTaskwithSource(rules, (long)task.TASKID);
                            }
                            if (bSubRule3)
                            {
                                // expand task with info records
                                ExpandTaskwithInfoRecs(rules, (long)task.TASKID);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Loads the task again by id and adds its repository to _repositoryTransfers when
        /// REPOSITORYID is set and positive; a null or 0 id adds nothing.
        /// </summary>
        private void ExpandTaskwithRepository(TransferRules rules, long taskID)
        {
            var task = _fenvalix2DataService.GetDataAccess().GetRecord<RESEARCHTASK>(taskID);

            long? repoID = task.REPOSITORYID;

            if (repoID != null && repoID > 0)
            {
                _repositoryTransfers.AddObject((long)repoID, false);
            }
        }

        /// <summary>
        /// Adds the task's source to _sourceTransfers under the same positive-id test. When
        /// AlwaysIncludeReposForSources is set, it also adds that source's repository, so a task
        /// with SOURCEID 7 whose source has REPOSITORYID 3 yields source 7 and repository 3.
        /// </summary>
        private void ExpandTaskwithSource(TransferRules rules, long taskID)
        {
            var task = _fenvalix2DataService.GetDataAccess().GetRecord<RESEARCHTASK>(taskID);

            long? srcID = task.SOURCEID;

            if (srcID != null && srcID > 0)
            {
                _sourceTransfers.AddObject((long)srcID, false);
                if (rules.AlwaysIncludeReposForSources)
                {
                    ExpandSourcewithRepository(rules, (long)srcID);
                }
            }
        }

        /// <summary>
        /// Adds the DocumentID of every search-result link of the task to _documentTransfers,
        /// ignoring links without one. With AlwaysIncludeSourcesForInfoRecs set, each document is
        /// also handed to ExpandInfoRecwithSource.
        /// </summary>
        private void ExpandTaskwithInfoRecs(TransferRules rules, long taskID)
        {
            var documents = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SEARCHRESULTLINK>(taskID, "TASKID");

            if (documents != null)
            {
                foreach (SEARCHRESULTLINK sr in documents)
                {
                    if (sr.DocumentID != null)
                    {
                        _documentTransfers.AddObject((long)sr.DocumentID, false);

                        if (rules.AlwaysIncludeSourcesForInfoRecs)
                        {
                            ExpandInfoRecwithSource(rules, (long)sr.DocumentID);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds every source filed under the repository to _sourceTransfers through the longer
        /// AddObject overload. That overload also carries a name chosen by PickSourceName from
        /// title and label, and the source's REPOSITORYID, or 0 when that is null.
        /// </summary>
        private void ExpandRepositorywithSources(TransferRules rules, long reposID)
        {
            var sources = _fenvalix2DataService.GetDataAccess().GetFilteredRecords<SOURCE>(reposID, "REPOSITORYID");

            if (sources != null)
            {
                foreach (SOURCE src in sources)
                {
                    if (src.SOURCEID != null)
                    {
                        _sourceTransfers.AddObject((long)src.SOURCEID, false, PickSourceName(src.SOURCETITLE, src.SOURCELABEL), src.REPOSITORYID ?? 0);
                    }
                }
            }
        }

        /// <summary>
        /// Adds the source's repository to _repositoryTransfers when its REPOSITORYID is positive;
        /// ExpandTaskwithSource calls it when AlwaysIncludeReposForSources is set.
        /// </summary>
        private void ExpandSourcewithRepository(TransferRules rules, long srcID)
        {
            var source = _fenvalix2DataService.GetDataAccess().GetRecord<SOURCE>(srcID);

            long? repoID = source.REPOSITORYID;

            if (repoID != null && repoID > 0)
            {
                _repositoryTransfers.AddObject((long)repoID, false);
            }
        }

        #region External

        /// <summary>
        /// Merges the records chosen in SelectedOtherGridItems into the current database. After the
        /// transfer sets are rebuilt, the import steps run in this order: projects, subjects,
        /// repositories, objectives, sources, information records, tasks, grouped into four
        /// transactions. A failing step closes the open transaction with false, increments
        /// _errorCount, sends progress -1 and returns false; transactions already closed with true
        /// are not revisited. On success the external link model is saved inside the last
        /// transaction and refresh messages are broadcast.
        /// </summary>
        public bool FenvalixToFenvalixPartialMerge(TransferRules rules, System.Collections.ObjectModel.ObservableCollection<object> SelectedOtherGridItems)
        {
            string progTaskDescription = "Data Transfer in progress...";
            // Progress runs on a 0–100 scale in fixed shares: projects 6, subjects 20,
            // repositories 14, objectives 13, sources 13, information records 20 and tasks 14.
            // These add up to exactly 100 after the last step.
            double progressValue = 00.00;

            SendStatusMessage(progTaskDescription, progressValue);
            DBUtils.DoEvents();			// allow WPF to update 
            DBUtils.DoEvents();			// allow WPF to update 

            _errorCount = 0;

            LogUtil.XLog($"Beginnning Fenvalix to Fenvalix Partial Merge");

            //Regardless, we need to get the structure set up 
            if (IsDirty == true)
            {
                ResetTransferStructures(false, false, null, false);
            }
            IsDirty = true;

            //Check this list from a readily surfaced set of checkboxes
            SetupTransferOfSelectedFenvalixItems(rules, SelectedOtherGridItems);

            // The first transaction covers projects, subjects and repositories and is closed with
            // true only after all three succeed.
            _dataService.GetDataAccess().BeginTransaction();

            if (!DoProjectsImport())
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }

            progressValue = progressValue + 06;
            SendStatusMessage(progTaskDescription, progressValue);

            // Subjects get a 20-point share divided across the records in the set, so with 40
            // subjects each record adds 0.5. With none, the step stays 0 instead of dividing by
            // zero.
            int nTotRecs = _subjectTransfers.GetCount();
            double nIncr = 0;
            if (nTotRecs > 0)
                nIncr = 20.00 / nTotRecs;

            if (!DoSubjectsImport(progressValue, nIncr, rules.AlwaysIncludeMedia))
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }
            // The local value is passed by value, so the full share is added here after the step
            // no matter what the step reported; the value lands exactly on 26.
            progressValue = progressValue + 20.0;

            nTotRecs = _repositoryTransfers.GetCount();
            nIncr = 0;
            if (nTotRecs > 0)
                nIncr = 14.00 / nTotRecs;

            if (!DoRepositoriesImport(progressValue, nIncr, rules.AlwaysIncludeMedia))
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }

            // Progress stands at 40 here, after the 6, 20 and 14 shares.
            _dataService.GetDataAccess().CloseTransaction(true);
            progressValue = progressValue + 14.00;

            // BEGIN ANOTHER TRANSACTION
            _dataService.GetDataAccess().BeginTransaction();

            // The objective and task import steps take no per-record increment, so their shares of
            // 13 and 14 appear in one jump after each finishes.
            if (!DoResearchObjectivesImport())
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }
            progressValue = progressValue + 13.0;
            SendStatusMessage(progTaskDescription, progressValue);

            nTotRecs = _sourceTransfers.GetCount();
            nIncr = 0;
            if (nTotRecs > 0)
                nIncr = 13.00 / nTotRecs;

            if (!DoSourcesImport(rules, progressValue, nIncr))
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }

            // Sources close the second transaction, and progress stands at 66.
            _dataService.GetDataAccess().CloseTransaction(true);
            progressValue = progressValue + 13.00;

            _dataService.GetDataAccess().BeginTransaction();

            // Information records run alone in the third transaction and take a 20-point share,
            // reaching 86.
            if (!DoInformationRecordsImport(rules))
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }

            _dataService.GetDataAccess().CloseTransaction(true);
            progressValue = progressValue + 20.0;

            SendStatusMessage(progTaskDescription, progressValue);
            _dataService.GetDataAccess().BeginTransaction();

            // Tasks come last, in their own transaction, after objectives, sources and information
            // records have been processed.
            if (!DoResearchTasksImport())
            {
                _dataService.GetDataAccess()?.CloseTransaction(false);
                _errorCount += 1;

                SendStatusMessage(progTaskDescription, -1);
                return false;
            }
            progressValue = progressValue + 14.0;

            SendStatusMessage(progTaskDescription, progressValue);

            // The external link model is saved before the final transaction is closed, so it is
            // written inside the same transaction as the tasks.
            _dataService.SaveExternalLinkModel(ExternalLinkModelVM);
            _dataService.GetDataAccess().CloseTransaction(true);
            // The same -1 value sent on every failure is also sent on success, after the last
            // transaction is closed.
            SendStatusMessage(progTaskDescription, -1);

            LogUtil.XLog($"Completing Fenvalix to Fenvalix Partial Merge");

            // Eight plain string messages go out through the default messenger, one for each list
            // the merge can change: external files, documents, subjects, sources, repositories,
            // projects, objectives and tasks.
            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");
            Messenger.Default.Send("REFRESH THE DOCUMENTS LIST");
            Messenger.Default.Send("REFRESH THE SUBJECTS LIST");
            Messenger.Default.Send("REFRESH THE SOURCES LIST");
            Messenger.Default.Send("REFRESH THE REPOSITORIES LIST");
            Messenger.Default.Send("REFRESH THE PROJECTS LIST");
            Messenger.Default.Send("REFRESH THE OBJECTIVES LIST");
            Messenger.Default.Send("REFRESH THE TASKS LIST");

            return true;
        }

        /// <summary>
        /// Writes each subject in _subjectTransfers that is new or needs updating through
        /// XferOutSubject, moving progress by progressIncr for each written record. XferOutSubject
        /// catches its own exceptions, so this loop runs to the end and the method returns true.
        /// </summary>
        private bool DoSubjectsExport(double progressValue, double progressIncr)
        {
            double newVal = progressValue;
            // updateMeter counts down written records so a status message goes out on every tenth
            // one. With a start of 30 and progressIncr 0.5, the first message reports 35.
            int updateMeter = 10;
            int recCount = 0;

            string progTaskDescription = "Exporting Subjects...";

            foreach (KeyValuePair<long, TransferObj> xferObj in _subjectTransfers.XferDict)
            {
                long fenvalixRecK = xferObj.Key;
                TransferObj clzObj = xferObj.Value;

                if (clzObj.IsNew || clzObj.NeedsUpdate)
                {
                    XferOutSubject(fenvalixRecK, clzObj);
                    recCount++;
                }

                if (clzObj.IsNew || clzObj.NeedsUpdate)
                {
                    newVal = newVal + progressIncr;
                    updateMeter--;

                    if (updateMeter == 0)
                    {
                        updateMeter = 10;
                        SendStatusMessage(progTaskDescription, newVal);
                    }
                }
            }

            // The plural wording is used for 0 and for more than 1; the singular is used only for
            // exactly 1.
            if (recCount > 1 || recCount == 0)
            {
                LogUtil.XLog($"Records for {recCount} people were exported.");
            }
            else
            {
                LogUtil.XLog($"Record for {recCount} person was exported.");
            }
            return true;
        }

        /// <summary>
        /// Writes new and changed repositories through XferOutRepositories. For a new entry, a
        /// positive returned id becomes the entry's CurrentID, so later lookups through
        /// _repositoryTransfers.GetCurrentID, such as the IDAR link built in XferOutSource, see the
        /// exported id. The method returns false with errCode -99 as soon as one repository reports
        /// a declined media choice, and entries after it are not written.
        /// </summary>
        private bool DoRepositoriesExport(double progressValue, double progressIncr, TransferRules rules, out int errCode)
        {
            // The first message reports 0.01 above the incoming value, for example 40.01 when
            // called at 40.
            double newVal = progressValue + 0.01;
            int updateMeter = 10;
            int recCount = 0;
            errCode = 0;

            string progTaskDescription = "Exporting Repositories...";
            SendStatusMessage(progTaskDescription, newVal);

            foreach (KeyValuePair<long, TransferObj> xferObj in _repositoryTransfers.XferDict)
            {
                long fenvalixRecK = xferObj.Key;
                TransferObj clzObj = xferObj.Value;
                // Entries that are neither new nor changed keep resultID equal to their stored
                // CurrentID, and that value is what meets the -99 check below.
                long? resultID = clzObj.CurrentID;

                if (clzObj.IsNew)
                {
                    resultID = XferOutRepositories(fenvalixRecK, null, rules);
                    if (resultID != null && resultID > 0)
                    {
                        clzObj.CurrentID = (long)resultID;
                    }
                    recCount++;
                }
                else if (clzObj.NeedsUpdate)
                {
                    // Updates pass the stored CurrentID to the writer and leave CurrentID as it
                    // was, whatever the writer returns.
                    resultID = XferOutRepositories(fenvalixRecK, clzObj.CurrentID, rules);
                    recCount++;
                }

                // Export cancelled by user.
                if (resultID == -99)
                {
                    errCode = -99;
                    LogUtil.XLog($"Export cancelled by user when media handling choice was provided.");
                    return false;
                }

                if (clzObj.IsNew || clzObj.NeedsUpdate)
                {
                    newVal = newVal + progressIncr;
                    updateMeter--;

                    if (updateMeter == 0)
                    {
                        updateMeter = 10;
                        SendStatusMessage(progTaskDescription, newVal);
                    }
                }
            }

            if (recCount > 1 || recCount == 0)
            {
                LogUtil.XLog($"Records for {recCount} repositories were exported.");
            }
            else
            {
                LogUtil.XLog($"Record for {recCount} repository was exported.");
            }

            return true;
        }

        /// <summary>
        /// Runs the same loop as the repository export over _sourceTransfers, with the same -99
        /// stop and progress handling. The id returned for a new source is not stored back into the
        /// entry's CurrentID here; XferOutSource passes it to UpdateSourceSync instead.
        /// </summary>
        private bool DoSourcesExport(TransferRules rules, double progressValue, double progressIncr, out int errCode)
        {
            double newVal = progressValue + 0.01;
            int updateMeter = 10;
            int recCount = 0;
            errCode = 0;

            string progTaskDescription = "Exporting Sources...";
            SendStatusMessage(progTaskDescription, newVal);

            foreach (KeyValuePair<long, TransferObj> xferObj in _sourceTransfers.XferDict)
            {
                long fenvalixRecK = xferObj.Key;
                TransferObj clzObj = xferObj.Value;
                long? resultID = clzObj.CurrentID;

                if (clzObj.IsNew)
                {
                    resultID = XferOutSource(fenvalixRecK, null, rules);
                    recCount++;
                }
                else if (clzObj.NeedsUpdate)
                {
                    resultID = XferOutSource(fenvalixRecK, clzObj.CurrentID, rules);
                    recCount++;
                }

                // Export cancelled by user.
                if (resultID == -99)
                {
                    errCode = -99;
                    LogUtil.XLog($"Export cancelled by user when media handling choice was provided.");
                    return false;
                }

                if (clzObj.IsNew || clzObj.NeedsUpdate)
                {
                    newVal = newVal + progressIncr;
                    updateMeter--;

                    if (updateMeter == 0)
                    {
                        updateMeter = 10;
                        SendStatusMessage(progTaskDescription, newVal);
                    }
                }
            }

            if (recCount > 1 || recCount == 0)
            {
                LogUtil.XLog($"Records for {recCount} sources were exported.");
            }
            else
            {
                LogUtil.XLog($"Record for {recCount} source was exported.");
            }

            return true;
        }

        /// <summary>
        /// Builds a CPerson from the subject and writes it with ExtDBAccess.ExportSelectedPerson.
        /// An entry with a positive CurrentID and WasSaved set is skipped. Other existing entries
        /// copy their UniqueID, FSFTID, CurrentID and UIDList into the record. Only subjects with
        /// SUBJECTTYPE 1 are written; others are just marked WasSaved. Exceptions are logged and
        /// shown in a dialog, and they leave WasSaved unchanged.
        /// </summary>
        private void XferOutSubject(long fenvalixID, TransferObj clzObj)
        {
            string lightUID;
            string lightFSFT;
            string lightID;
            string xrefUIDs;

            // These start empty, so a new entry writes an empty UniqueID and LinkedID and takes
            // its FSID and UID from the subject alone.
            lightUID = string.Empty;
            lightFSFT = string.Empty;
            lightID = string.Empty;
            xrefUIDs = string.Empty;

            //Existing records in the output file will come in as the aggregated "should it change?" parts of the fp file
            try
            {
                var writeRec = new CPerson();

                //If it is an existing record, then they will need to be updated (it is safe to always do so).
                //Default behavior should likely be to ALWAYS update.
                //But, it might make sense for there to be a checkbox offered during the range selection about the output to optionally do this as its unpredictable otherwise.
                if (!clzObj.IsNew)
                {
                    if (clzObj.CurrentID > 0 && clzObj.WasSaved)
                    {
                        return;
                    }

                    //Then take into account if the existing record exhibits anything of interest.
                    lightUID = clzObj.UniqueID;
                    lightFSFT = clzObj.FSFTID;
                    lightID = clzObj.CurrentID.ToString();
                    xrefUIDs = clzObj.UIDList;
                }

                var subjectVM = GetCurrentFenvalixDataService().GetSubject(fenvalixID, 0);

                if (subjectVM.SUBJECTTYPE == 1)
                {
                    writeRec.PersonID = subjectVM.SUBJECTID;

                    writeRec.UniqueID = lightUID;
                    writeRec.LinkedID = lightID;
                    writeRec.AlternatePersonID = subjectVM.ALTERNATEID;
                    // Name1 to Name4 map, in that order, to surname, given name, prefix and
                    // suffix.
                    writeRec.Surname = TextUtils.QuoteDoubler(subjectVM.Name1);
                    writeRec.Given = TextUtils.QuoteDoubler(subjectVM.Name2);
                    writeRec.Prefix = TextUtils.QuoteDoubler(subjectVM.Name3);
                    writeRec.Suffix = TextUtils.QuoteDoubler(subjectVM.Name4);
                    writeRec.NickName = TextUtils.QuoteDoubler(subjectVM.NICKNAME);
                    // Given is first filled from Name2 and then replaced by the result of
                    // GivenNameSansTitles, so this line must stay after the Given assignment
                    // above.
                    writeRec.Given = writeRec.GivenNameSansTitles();
                    // EVENT1 supplies the birth fields, EVENT2 the marriage fields and EVENT3 the
                    // death fields, for both date and location.
                    writeRec.BirthYear = TextUtils.QuoteDoubler(subjectVM.EVENT1DATE);
                    writeRec.DeathYear = TextUtils.QuoteDoubler(subjectVM.EVENT3DATE);
                    writeRec.MarriageYear = TextUtils.QuoteDoubler(subjectVM.EVENT2DATE);
                    writeRec.BirthLoc = TextUtils.QuoteDoubler(subjectVM.EVENT1LOCATION);
                    writeRec.MarriageLoc = TextUtils.QuoteDoubler(subjectVM.EVENT2LOCATION);
                    writeRec.DeathLoc = TextUtils.QuoteDoubler(subjectVM.EVENT3LOCATION);
                    writeRec.Sex = subjectVM.SEX;
                    if (subjectVM.UPDATEDDATE != null)
                    {
                        writeRec.UpdateDate = (DateTime)subjectVM.UPDATEDDATE;
                    }
                    // UpdatedBy is filled with the name of the current researcher.
                    writeRec.UpdatedBy = GetCurrentFenvalixDataService().GetCurrentResearcher().NAME;
                    if (string.IsNullOrEmpty(writeRec.DeathYear))
                    {
                        writeRec.IncDeathYear = false;
                    }

                    // The alternate id goes to exactly one of AFN, RefNo or FSID depending on the
                    // export setting; any other setting leaves all three unset here.
                    EAltIDHandling eAltIDs = GetExportAltID();
                    switch (eAltIDs)
                    {
                        case EAltIDHandling.AltIDToAFN:
                            writeRec.AFN = subjectVM.ALTERNATEID;
                            break;
                        case EAltIDHandling.AltIDToRefNo:
                            writeRec.RefNo = subjectVM.ALTERNATEID;
                            break;
                        case EAltIDHandling.AltIDToFSID:
                            writeRec.FSID = subjectVM.ALTERNATEID;
                            break;
                    }
                    writeRec.UserField1 = subjectVM.ALTFIELD1;
                    writeRec.UserField2 = subjectVM.ALTFIELD2;

                    // The two user fields are filled but flagged as not included.
                    writeRec.IncUF1 = false;
                    writeRec.IncUF2 = false;

                    // Each Inc flag follows whether its value is non-empty, so a subject without a
                    // death year, for example, exports with IncDeathYear false.
                    writeRec.Include = true;
                    writeRec.IncBirthYear = !string.IsNullOrEmpty(writeRec.BirthYear);
                    writeRec.IncBirthLoc = !string.IsNullOrEmpty(writeRec.BirthLoc);
                    writeRec.IncMarriage = (!string.IsNullOrEmpty(writeRec.MarriageYear) | !string.IsNullOrEmpty(writeRec.MarriageLoc) | !string.IsNullOrEmpty(writeRec.MarriedNames));
                    writeRec.IncDeathYear = !string.IsNullOrEmpty(writeRec.DeathYear);
                    writeRec.IncDeathLoc = !string.IsNullOrEmpty(writeRec.DeathLoc);
                    writeRec.IncBuried = false;
                    writeRec.IncChris = false;

                    writeRec.IncSurname = !string.IsNullOrEmpty(writeRec.Surname);
                    writeRec.IncGiven = !string.IsNullOrEmpty(writeRec.Given);
                    writeRec.IncPrefix = !string.IsNullOrEmpty(writeRec.Prefix);
                    writeRec.IncSuffix = !string.IsNullOrEmpty(writeRec.Suffix);
                    writeRec.IncNickname = !string.IsNullOrEmpty(writeRec.NickName);
                    writeRec.IncSex = !string.IsNullOrEmpty(writeRec.Sex);

                    writeRec.IncAFN = !string.IsNullOrEmpty(writeRec.AFN);
                    writeRec.IncRefNo = !string.IsNullOrEmpty(writeRec.RefNo);

                    //This should probably be output from here since it has been pulling from a different kind of place since the initial import from FP
                    string tempFSID = !string.IsNullOrEmpty(lightFSFT) ? lightFSFT : subjectVM.FSFTID;

                    // An FSFTID carried by the transfer entry takes precedence over the subject's
                    // own. When both are empty, FSID keeps any value set by the AltIDToFSID case
                    // above.
                    if (!string.IsNullOrEmpty(tempFSID))
                    {
                        writeRec.FSID = tempFSID;
                    }
                    writeRec.IncFSID = !string.IsNullOrEmpty(writeRec.FSID);

                    // A null UIDLIST leaves the list null here. A null or empty string passes
                    // and takes the new-GUID branch.
                    writeRec.SubjectUIDList = subjectVM.UIDLIST?.ToUpper();
                    // The UID is chosen in this order: the entry's UIDList when present, otherwise
                    // the first id in the subject's UIDLIST, otherwise a fresh GUID. The GUID has
                    // its dashes removed and is upper-cased, giving 32 hexadecimal characters, and
                    // it is written back into the subject's UIDLIST so it can be saved below.
                    if (string.IsNullOrEmpty(xrefUIDs))
                    {
                        if (string.IsNullOrEmpty(subjectVM.UIDLIST))
                        {
                            writeRec.UID = Guid.NewGuid().ToString().Replace("-", "").ToUpper();
                            // Update UID list in subject record
                            subjectVM.UIDLIST = writeRec.UID.ToUpper();
                            writeRec.SubjectUIDList = subjectVM.UIDLIST;
                        }
                        else
                        {
                            writeRec.UID = UIDUtils.GetFirstID(subjectVM.UIDLIST).ToUpper();
                        }
                    }
                    else
                    {
                        writeRec.UID = xrefUIDs.ToUpper();
                    }

                    if (ExtDBAccess.ExportSelectedPerson(writeRec, clzObj))
                    {
                        // The subject is saved only when the export succeeded and its UIDLIST
                        // changed, as it does in the new-GUID branch.
                        if (subjectVM.UIDLISTIsChanged)
                        {
                            GetCurrentFenvalixDataService().SaveSubject(subjectVM);
                        }

                        // UpdateSubjectSync receives the ids as they stand on writeRec after
                        // ExportSelectedPerson has run.
                        UpdateSubjectSync(clzObj, fenvalixID, writeRec.LinkedID, writeRec.UniqueID, writeRec.UID, writeRec.RefNo, writeRec.AFN, writeRec.FSID);
                    }
                }

                // Set for every subject type, but only reached when nothing above threw.
                clzObj.WasSaved = true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while transferring Subject records.", "Contact Fenvalix support.", ex.Message, true);
            }
        }

        /// <summary>
        /// Builds a CSource for one source and writes it with ExtDBAccess.ExportSelectedSource. It
        /// returns the stored CurrentID when the entry was already saved, and the ExternalID after
        /// a successful write. It returns -99 when the user declines the media copy choice. It
        /// returns null when the write fails, the loaded source id does not match, or an exception
        /// occurs.
        /// </summary>
        private long? XferOutSource(long fenvalixID, long? externalID, TransferRules rules)
        {
            var writeRec = new CSource(ESourceTitlingMode.TitlingAsNormal);

            //Existing records in the output file will come in as the aggregated "should it change?" parts of the fp file
            try
            {
                var clzObj = _sourceTransfers.XferDict[fenvalixID];

                //If it is an existing record, then they will need to be updated (it is safe to always do so).
                //Default behavior should likely be to ALWAYS update.
                //But, it might make sense for there to be a checkbox offered during the range selection about the output to optionally do this as its unpredictable otherwise.
                if (clzObj != null)
                {
                    if (clzObj.CurrentID > 0 && clzObj.WasSaved)
                    {
                        return clzObj.CurrentID;
                    }
                }

                //Create a list of files to be copied
                List<MediaRecModel> ownerMedias = null;

                // get source record
                var sourceVM = GetCurrentFenvalixDataService().GetSource(fenvalixID, null);

                // If the loaded source does not carry the requested id, nothing is written and the
                // method ends with null.
                if (sourceVM.SOURCEID == fenvalixID)
                {
                    writeRec.TemplateCode = sourceVM.SOURCETEMPLATECODE ?? 0;
                    // ExternalID starts as the entry's current id cast to int, and it is the value
                    // returned after a successful write.
                    writeRec.ExternalID = (int)clzObj.CurrentID;
                    writeRec.URL = "";
                    writeRec.BulkCapture = "";
                    writeRec.SrcNote = sourceVM.REMARKS;

                    // Each content row is loaded by its INFOTYPECODE along with the source's
                    // ACCESSDATE; null rows are skipped.
                    foreach (SOURCEFIELDCONTENTVM sourceFC in sourceVM.SourceContentRecs)
                    {
                        if (sourceFC != null)
                        {
                            long itemCode = sourceFC.INFOTYPECODE;
                            writeRec.LoadItemContent(sourceVM.SOURCEID, itemCode, sourceVM.ACCESSDATE, sourceFC.FIELDVALUE, sourceFC.FIELDVALUESTRING);
                        }
                    }

                    //If the repository is associated with a source
                    if (sourceVM.REPOSITORYID != null && sourceVM.REPOSITORYID > 0 && rules.AlwaysIncludeReposForSources)
                    {
                        // IDAR is the repository's id as currently stored in _repositoryTransfers,
                        // so it depends on what the repository pass stored there. A null from
                        // GetCurrentID becomes 0, the same value used when the rule is off or the
                        // source has no repository.
                        writeRec.IDAR = (int)(_repositoryTransfers.GetCurrentID((long)sourceVM.REPOSITORYID) ?? 0);
                    }
                    else
                    {
                        writeRec.IDAR = 0;
                    }

                    // FilingRef copies SourceLocation only when it is non-empty.
                    if (writeRec.SourceLocation.Length > 0)
                    {
                        writeRec.FilingRef = writeRec.SourceLocation;
                    }
                    ExtDBAccess.GetTitleString(writeRec);
                    ExtDBAccess.GetPublString(writeRec);
                    // TemplateCode is set again after the title and publication strings are built.
                    // The template name is looked up only for codes above 0, so code 0 exports an
                    // empty SrcType.
                    writeRec.TemplateCode = sourceVM.SOURCETEMPLATECODE ?? 0;
                    string templateName = writeRec.TemplateCode > 0 ? GetCurrentFenvalixDataService().GetSourceTemplate(writeRec.TemplateCode).SOURCETEMPLATENAME : "";
                    writeRec.SrcType = templateName;

                    if (rules.AlwaysIncludeMedia)
                    {
                        ownerMedias = GetOwnerMediaLinks(fenvalixID, (externalID ?? 0), clzObj.IsNew, EMediaOwnerType.SOURCE);
                        // sometimes if the dialog has to be shown, it will return to the app with the wrong cursor (or if the user 
                        // cancels, it will show the spinner permanently. This prevents it. So the Overriding cursor has to be reset each time
                        // the dialog is shown in a process of iterated dialog shows.
                        Mouse.OverrideCursor = null;
                        if (ownerMedias != null && ownerMedias.Count > 0)
                        {
                            // The media copy choice is requested only while MediaCopyAction is
                            // null. A false result returns -99 with the cursor still cleared.
                            if (_mediaService.MediaCopyAction == null)
                            {
                                var isCopy = _mediaService.SetMediaActions(_configService, GetExternalFileType(), GetExternalFilePath());
                                if (!isCopy)
                                {
                                    return -99;
                                }
                            }
                        }
                        // The wait cursor is set again whenever media handling ran, even when
                        // there were no media to copy.
                        Mouse.OverrideCursor = Cursors.Wait;
                    }

                    if (ExtDBAccess.ExportSelectedSource(writeRec, clzObj, ownerMedias))
                    {
                        UpdateSourceSync(clzObj, fenvalixID, writeRec.ExternalID, writeRec.SourceLabel);
                        return writeRec.ExternalID;
                    }
                    else return null;
                }
            }
            catch (Exception ex)
            {
                // showBackup is false, so the warning message carries ReplaceQuarter, and the
                // method then falls through to return null.
                var showBackup = false;
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Warning,
                    Description = $"Error exporting source record {writeRec.SourceID} (LegacyID: {writeRec.ExternalID}).",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = showBackup ? EDataTransferType.ReplaceAll : EDataTransferType.ReplaceQuarter
                }); ;
            }

            return null;
        }

        /// <summary>
        /// Builds a CRepository from the stored repository and writes it with
        /// ExtDBAccess.ExportSelectedRepository. Already-saved entries return their CurrentID. A
        /// new entry returns the IDAR read back from writeRec after a successful write, and an
        /// update returns the externalID it was given. -99 means the media choice was declined, and
        /// null comes from an exception or a failed write of a new entry.
        /// </summary>
        private long? XferOutRepositories(long fenvalixID, long? externalID, TransferRules rules)
        {
            var writeRec = new CRepository();
            // The entry is looked up before the try block, so a failure here is not caught by the
            // handler below.
            var clzObj = _repositoryTransfers.XferDict[fenvalixID];

            //Existing records in the output file will come in as the aggregated "should it change?" parts of the fp file
            try
            {
                //If it is an existing record, then they will need to be updated (it is safe to always do so).
                //Default behavior should likely be to ALWAYS update.
                //But, it might make sense for there to be a checkbox offered during the range selection about the output to optionally do this as its unpredictable otherwise.
                if (clzObj != null && clzObj.CurrentID > 0 && clzObj.WasSaved)
                {
                    return clzObj.CurrentID;
                }

                //else it is a new record

                var repository = GetCurrentFenvalixDataService().GetFenvalixEntity<REPOSITORY>(fenvalixID);

                // Missing ids become -1: RepositoryID when the stored record has none, and IDAR
                // when no external id was passed, which is the new-record case.
                writeRec.RepositoryID = repository.REPOSITORYID ?? -1;
                writeRec.IDAR = (externalID ?? -1);
                writeRec.AddrName = repository.REPOSITORYNAME;
                writeRec.Address1 = repository.ADDRESS1;
                writeRec.Address2 = repository.ADDRESS2;

                // City, state and country are stored as ids and resolved to place names through
                // the data service.
                writeRec.City = _dataService.GetPlacePartName(repository.CITYID);
                writeRec.State = _dataService.GetPlacePartName(repository.STATEID);
                writeRec.ZipCode = repository.POSTALCODE;
                writeRec.Country = _dataService.GetPlacePartName(repository.COUNTRYID);
                writeRec.Phone1 = repository.PHONE1;
                writeRec.Phone2 = repository.PHONE2;
                writeRec.Email = repository.EMAIL;
                writeRec.HomePage = repository.HOMEPAGEURL;
                writeRec.AddrNotes = repository.ADDRNOTES;

                List<MediaRecModel> ownerMedias = null;

                if (rules.AlwaysIncludeMedia)
                {
                    ownerMedias = GetOwnerMediaLinks(fenvalixID, (externalID ?? -1), clzObj.IsNew, EMediaOwnerType.REPOSITORY);
                    if (ownerMedias != null && ownerMedias.Count > 0)
                    {
                        // Here the cursor is cleared and set back to wait only around the choice
                        // dialog, not around the media lookup.
                        if (_mediaService.MediaCopyAction == null)
                        {
                            // sometimes if the dialog has to be shown, it will return to the app with the wrong cursor (or if the user 
                            // cancels, it will show the spinner permanently. This prevents it. So the Overriding cursor has to be reset each time
                            // the dialog is shown in a process of iterated dialog shows.
                            Mouse.OverrideCursor = null;
                            var isCopy = _mediaService.SetMediaActions(_configService, GetExternalFileType(), GetExternalFilePath());
                            if (!isCopy)
                            {
                                return -99;
                            }
                            Mouse.OverrideCursor = Cursors.Wait;
                        }
                    }
                }

                if (ExtDBAccess.ExportSelectedRepository(writeRec, clzObj, ownerMedias))
                {
                    UpdateRepositorySync(clzObj, fenvalixID, writeRec.IDAR, writeRec.AddrName);
                    if (clzObj.IsNew)
                    {
                        externalID = writeRec.IDAR;
                    }
                }

                // WasSaved is set even when ExportSelectedRepository returns false; together with
                // a positive CurrentID, that makes later calls for this entry return early.
                clzObj.WasSaved = true;

                return externalID;
            }
            catch (Exception ex)
            {
                // Errors are sent as a warning log message with TransferMode Export, and the
                // method returns null, which DoRepositoriesExport does not store into CurrentID.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Warning,
                    Description = $"An error occurred while transferring repository records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = EDataTransferType.Export
                });

                return null;
            }
        }
        #endregion
    }
}
