/*
 * Sets up the data transfer manager view model for one session with another file, and supplies the
 * handlers its commands use. Initialize first restores the export append mode from a stored system
 * value. Inside a try block it then resets conflict, progress and grid selection state, and
 * rebuilds RuleList, a positional list of RecordRule trees that has one layout when the other side
 * is External and another for every other type. It finishes by passing the sync file ID and the
 * alt-ID and UID settings from the external data service to UpdateAdvancedOptions.
 * InitConflictProperties sets the wording of the conflict prompt before the merge handlers start
 * an import. The refresh handler reloads the other grid, rechecks sync links and then calls
 * InvalidateCommands so the buttons re-evaluate.
 */
#region"Using"
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Input;
using DevExpress.Xpf.Core;
using DevExpress.Mvvm;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Windows.Threading;
using System.Threading.Tasks;
using Fenvalix.Common;
using System.Linq;
using System.Linq.Expressions;

#endregion

namespace Fenvalix.MainApp
{
    public partial class DataTransferMgrViewModel : FenvalixPanelViewModel
    {
        #region From Other View

        /// <summary>
        /// Returns true when the whole setup finishes and false when an exception inside the try
        /// block is caught. The append-mode switch runs before the try, so an exception while
        /// reading or writing the system value goes to the caller instead of producing false.
        /// </summary>
        public  bool Initialize()
        {
            // For GEDCOM, FlatFile and Fenvalix the append checkbox is shown unless ExportOnlyMode
            // is set, and accumulate mode is restored from storage. Every other type hides the
            // checkbox and clears accumulate mode.
            switch (_otherType)
            {
                case EFileInterfaceType.GEDCOM:
                case EFileInterfaceType.FlatFile:
                case EFileInterfaceType.Fenvalix:
                    ExportBtnText = "Export";
                    AppendBoxIsVisible = !ExportOnlyMode;
                    // A null or empty stored value is treated as a first run: "true" is saved and
                    // accumulate mode is switched on. Otherwise the comparison ignores case, so
                    // "TRUE" or "True" turns accumulate mode on, while "false", "yes" or any other
                    // text turns it off.
                    string lastAppendMode = _DataService.GetDataAccess().GetSystemValue("LastExportAppendMode");
                    if (string.IsNullOrEmpty(lastAppendMode))
                    {
                        _DataService.GetDataAccess().SetSystemValue("LastExportAppendMode", "true");
                        GEDCOMAccumulateMode = true;
                    }
                    else
                        GEDCOMAccumulateMode = string.Compare(lastAppendMode, "true", true) == 0;
                    break;
                default:
                    ExportBtnText = "Export";
                    AppendBoxIsVisible = false;
                    // Writes the backing field directly rather than going through the
                    // GEDCOMAccumulateMode property that the other branch sets.
                    _GEDCOMAccumulateMode = false;
                    break;
            }

            try
            {

                // Records the session GUID and the other file type, so that a later log entry can
                // be matched to this initialization.
                LogUtil.Log(string.Format("Data Transfer Manager: Initialize  {0} {1}", DTM_Guid.ToString(), _otherType.ToString()), ELogPriority.Information);

                ActionIsVisible = false;
                ActionText = "";

                // A new, empty conflict collection replaces the old one, so conflicts from an
                // earlier transfer are not carried into this session. Each conflict will be asked
                // about until the user picks a blanket action.
                Conflicts = new ObservableCollection<Conflict>();
                ConflictAction = EConflictAction.askEach;

                // The progress bar is hidden and set back to zero until a transfer starts.
                ProgBarIsVisible = false;
                ProgBarValue = 0;

                #region --  rules  --
                // The filter button is shown in both the export and the import layouts.
                FilterBtnIsVisible = true;

                // RuleList is rebuilt on every call, and the trees from any earlier call are
                // dropped. Consumers read it by position, so each branch below adds exactly
                // fifteen entries in a fixed order.
                RuleList = new List<ObservableCollection<RecordRule>>();


                // Resetting all the rule collections
                #region ---  general rules  ---

                // person-to-file and file-to-person
                ObservableCollection<RecordRule> personToFileRules = new ObservableCollection<RecordRule>();
                // The seven collections declared here are local to this call. The External branch
                // fills all of them. The import branch uses only personToFileRules,
                // personToGedRules and repositoryRules, and puts empty collections in the other
                // slots.
                ObservableCollection<RecordRule> personToGedRules = new ObservableCollection<RecordRule>();

                // source/repository
                ObservableCollection<RecordRule> sourceRules = new ObservableCollection<RecordRule>();
                // Filled only in the External branch, where sourceRules becomes slot 2 and
                // repositoryRules slot 5.
                ObservableCollection<RecordRule> repositoryRules = new ObservableCollection<RecordRule>();

                // research planning
                ObservableCollection<RecordRule> researchRules = new ObservableCollection<RecordRule>();
                // objectiveRules and objectiveItemRules are filled only for External, at slots 12
                // and 13.
                ObservableCollection<RecordRule> objectiveRules = new ObservableCollection<RecordRule>();
                ObservableCollection<RecordRule> objectiveItemRules = new ObservableCollection<RecordRule>();

                #region ---    person->File          ---
                // Builds the rule trees used when the other side is External. Every tree link is
                // made by hand in two steps: the child's ParentRule is set, and the child is added
                // to the parent's SubRules. A child that gets only one of the two is linked in one
                // direction only.
                if (_otherType == EFileInterfaceType.External)
                {
                    // Major category for <Export> from Fenvalix->xfile
                    RecordRule infoRecordRule = new RecordRule { ParentRule = null, InclusionRecordType = ESyncType.InfoRecord
                                                    , IsChecked = (_ConfigService.GetOptions().IncludeEventsFamsForInfoRecs
                                                        || _ConfigService.GetOptions().ImportSourcesForInfoRecs
                                                        || _ConfigService.GetOptions().IncludeRepositoryForSources)
                                                    ,Text = "Information Records for each subject.", 
                                                      ToolTip = "Include the Information records linked to the selected subjects."}; 
                    // The starting IsChecked values come from the stored options. For example, if
                    // only IncludeRepositoryForSources is true, the info-record root, infoSource
                    // and infoChildRepository start checked, while events and families start
                    // unchecked.
                    RecordRule events = new RecordRule { InclusionRecordType = ESyncType.Event, IsChecked = _ConfigService.GetOptions().IncludeEventsFamsForInfoRecs,
                                                            Text = "Events",
                                                           ToolTip = "Include events associated with the Information Records."
                    };
                    // Families uses the same option as events, so both always start with the same
                    // checked state.
                    RecordRule families = new RecordRule { InclusionRecordType = ESyncType.Family, IsChecked = _ConfigService.GetOptions().IncludeEventsFamsForInfoRecs,
                                                            Text = "Families",
                                                           ToolTip = "Include family designations associated with the Information Records."
                    };

                    // The source rule is checked if either the source option or the repository
                    // option is set. As a result, a checked repository child never starts under an
                    // unchecked source or an unchecked root.
                    RecordRule infoSource = new RecordRule { InclusionRecordType = ESyncType.Source, Text = "Include source",
                                                                IsChecked = (_ConfigService.GetOptions().ImportSourcesForInfoRecs                                                                                 || _ConfigService.GetOptions().IncludeRepositoryForSources),
                                                            ToolTip = "Include the source for Information Records."
                    };
                    // option for repository item
                    RecordRule infoChildRepository = new RecordRule { InclusionRecordType = ESyncType.Repository, Text = "Include repository", IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources,                                                              ToolTip = "Include the repository for sources."
                    };
                    // The media rule has a null parent and is added as a second root beside the
                    // info-record rule, so its state does not depend on the info-record tree.
                    RecordRule digitalFiles = new RecordRule { InclusionRecordType = ESyncType.Media, IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                                                                 ParentRule = null,
                                                                Text = "Attach digital media files",
                                                                ToolTip = "Include digital media files when they are attached to the records being transferred."};

                    // Content of the general rule sets 
                    // Get all the info records associated with a person as long as a
                    // person is in the scope of the resulting export transfer.
                    events.ParentRule = infoRecordRule;
                    // Events and families point back to the info-record root, which gives that
                    // root three children: events, families and infoSource.
                    families.ParentRule = infoRecordRule;
                    infoRecordRule.SubRules.Add(events);
                    infoRecordRule.SubRules.Add(families);

                    // infoSource is one level below the root and infoChildRepository one level
                    // below infoSource, making the tree three levels deep.
                    infoSource.ParentRule = infoRecordRule;
                    infoChildRepository.ParentRule = infoSource;
                    infoSource.SubRules.Add(infoChildRepository);
                    infoRecordRule.SubRules.Add(infoSource);


                    // personToFileRules ends up with two roots: the info-record tree and the media
                    // rule. This collection becomes RuleList slot 1.
                    personToFileRules.Add(infoRecordRule);
                    personToFileRules.Add(digitalFiles);

                    // get all the People associated with an Information Record
                    // <Export> from xfile->Fenvalix
                    RecordRule infoParentRule = new RecordRule { ParentRule = null, InclusionRecordType = ESyncType.Subject
                                           , IsChecked = (_ConfigService.GetOptions().IncludeEventsFamsForInfoRecs
                                                        || _ConfigService.GetOptions().ImportSourcesForInfoRecs
                                                        || _ConfigService.GetOptions().IncludeRepositoryForSources)
                                           ,Text = "Subjects linked to each Information Record.",
                                             ToolTip = "Include all of the subjects linked to the selected Information Records."
                    };
                    // The subject-side tree repeats the info-record tree with the same texts and
                    // option-based defaults, but it uses separate RecordRule instances. Checking
                    // an item here therefore changes no object in personToFileRules.
                    RecordRule childEvents = new RecordRule { InclusionRecordType = ESyncType.Event, IsChecked = _ConfigService.GetOptions().IncludeEventsFamsForInfoRecs,
                                Text = "Events",
                                ToolTip = "Include events associated with the Information Records."

                    };
                    RecordRule childFamilies = new RecordRule { InclusionRecordType = ESyncType.Family, IsChecked = _ConfigService.GetOptions().IncludeEventsFamsForInfoRecs,
                                                                  Text = "Families",
                                                                  ToolTip = "Include family designations associated with the Information Records."

                    };

                    RecordRule infoChildSource = new RecordRule { InclusionRecordType = ESyncType.Source, Text = "Include source",
                                    IsChecked = (_ConfigService.GetOptions().ImportSourcesForInfoRecs
                                                        || _ConfigService.GetOptions().IncludeRepositoryForSources),
                    ToolTip = "Include the source for Information Records."
                      };
                    // The repository rule starts checked only when IncludeRepositoryForSources is
                    // set. That option also checks its source parent and the subject root, so a
                    // checked child always starts under checked ancestors.
                    RecordRule infoGrandChildRepository = new RecordRule { InclusionRecordType = ESyncType.Repository, Text = "Include repository", IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources,
                                                                         ToolTip = "Include the repository for sources."
                                                                         
                    };
                    RecordRule digitalFilesChild = new RecordRule { InclusionRecordType = ESyncType.Media, IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                                                                       ParentRule = null,
                        Text = "Attach digital media files",
                            ToolTip = "Include digital media files when they are attached to the records being transferred."
                    
                    };

                    // As on the info-record side, the events, families and source rules all hang
                    // under the subject root, and the repository rule hangs under the source rule.
                    childEvents.ParentRule = infoParentRule;
                    childFamilies.ParentRule = infoParentRule;

                    infoChildSource.ParentRule = infoParentRule;
                    infoGrandChildRepository.ParentRule = infoChildSource;
                    infoChildSource.SubRules.Add(infoGrandChildRepository);

                    infoParentRule.SubRules.Add(childEvents);
                    infoParentRule.SubRules.Add(childFamilies);
                    infoParentRule.SubRules.Add(infoChildSource);

                    // personToGedRules has two roots, the subject tree and its own media rule. It
                    // becomes RuleList slot 3 in this branch.
                    personToGedRules.Add(infoParentRule);
                    personToGedRules.Add(digitalFilesChild);
                    #endregion

                    #region ---     Source/Repository rule sets    ---
                    // This is for <Export> from Fenvalix->xfile
                    RecordRule sourceRepositoryRule = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Repository
                                         ,
                        IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources
                                    ,
                        Text = "Include repository",
                        ToolTip = "Include the repository for sources."
                    }; // started with only Sources but there are Repositories too in Fenvalix.
                    // sourceRules holds two flat roots, repository and media, with no sub-rules.
                    // It becomes RuleList slot 2 here.
                    RecordRule repoDigitalFilesChild = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Media,
                        IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                        ParentRule = null,
                        Text = "Attach digital media files",
                        ToolTip = "Include digital media files when they are attached to the records being transferred."
                    };

                    sourceRules.Add(sourceRepositoryRule);
                    sourceRules.Add(repoDigitalFilesChild);



                    // Source for <Export> from xfile->Fenvalix
                    RecordRule srcSyncExportRule = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Source,
                        Text = "Sources found in each Repository. ",
                        ToolTip = "Include all sources found in the selected repositories."
                    };
                    // srcSyncExportRule sets no IsChecked, so it starts at whatever RecordRule
                    // defaults to, while the media rule beside it follows IncludeDigitalFileLinks.
                    RecordRule srcDigitalFiles = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Media,
                        IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                        ParentRule = null,
                        Text = "Attach digital media files",
                        ToolTip = "Include digital media files when they are attached to the records being transferred."
                    };
                    // repositoryRules gets the sources root and a media root. It becomes slot 5.
                    repositoryRules.Add(srcSyncExportRule);
                    repositoryRules.Add(srcDigitalFiles);
                    #endregion

                    #region ---   Research Planning Rules  ---
                    // None of the research-planning rules set IsChecked, so they all start at
                    // RecordRule's default and are not tied to any stored option.
                    RecordRule projectRule = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Objective
                                         ,
                        Text = "Research Objectives included in each Project.",
                        ToolTip = "Include all research objectives from the selected projects."
                    };
                    // the subjects related to the Objectives.
                    RecordRule subjectRule = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Subject
                                         ,
                        Text = "Subjects associated with each Research Objective.",
                        ToolTip = "Include all the subjects associated with each objective."
                    };
                    // the records sought under each objective
                    RecordRule objTaskRule = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Task
                                         ,
                        Text = "Research Tasks associated with each objective.",
                        ToolTip = "Include all the research tasks associated with each objective."
                    };

                    // task-related stuff
                    RecordRule exportTaskRepo = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Repository
                                         ,
                        Text = "Repository associated with research task.",
                        ToolTip = "Include the default repository associated with each research task."
                    };
                    RecordRule exportTaskSources = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Source
                                         ,
                        Text = "Source associated with each research task.",
                        ToolTip = "Include the default source associated with each research task."
                    };

                    // the records sought under each objective
                    RecordRule infoRecordsUnderTask = new RecordRule
                    {
                        InclusionRecordType = ESyncType.InfoRecord
                                         ,
                        Text = "Information Records found under each research task.",
                        ToolTip = "Include all of the Information Records found under each research task."
                    };
                    RecordRule infoRecordTaskEvents = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Event
                                         ,
                        Text = "Events",
                        ToolTip = "Include events associated with the Information Records."
                    };
                    RecordRule infoRecordTaskFamilies = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Family
                                         ,
                        Text = "Families",
                        ToolTip = "Include family designations associated with the Information Records."
                    };

                    // set up parents
                    infoRecordTaskEvents.ParentRule = infoRecordsUnderTask;
                    // The info records under a task get their own events and families children,
                    // which gives a three-level subtree below the task rule.
                    infoRecordTaskFamilies.ParentRule = infoRecordsUnderTask;

                    // add info children settings to parent info on tasks
                    infoRecordsUnderTask.SubRules.Add(infoRecordTaskEvents);
                    infoRecordsUnderTask.SubRules.Add(infoRecordTaskFamilies);

                    // General Project/Objective Rule set - as it appears in right side tree view
                    // Add settings options to task rules
                    exportTaskRepo.ParentRule = objTaskRule;
                    exportTaskSources.ParentRule = objTaskRule;
                    // The repository, source and info-record rules become the three children of
                    // the task rule.
                    infoRecordsUnderTask.ParentRule = objTaskRule;

                    // add setting inclusions to task
                    objTaskRule.SubRules.Add(exportTaskRepo);
                    objTaskRule.SubRules.Add(exportTaskSources);
                    objTaskRule.SubRules.Add(infoRecordsUnderTask);

                    // add Subjects to project
                    subjectRule.ParentRule = projectRule;
                    // The project root gets two children, subjects and tasks, so the full tree
                    // reads project, then task, then info records, then events and families, four
                    // levels in all.
                    projectRule.SubRules.Add(subjectRule);

                    // add tasks to project
                    objTaskRule.ParentRule = projectRule;
                    projectRule.SubRules.Add(objTaskRule);

                    // objectiveRules holds this single project tree and becomes slot 12.
                    objectiveRules.Add(projectRule);

                    #region implied items


                    // Handling objectives and the subjects they are associated with
                    RecordRule fromObjective = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Subject
                                         ,
                        Text = "Subjects associated with each Research Objective.",
                        ToolTip = "Include all the subjects associated with the selected research objectives."
                    };
                    // This set repeats the task subtree for the case where objectives are selected
                    // directly. Here subjects and tasks are roots, with null parents, rather than
                    // children of a project rule.
                    RecordRule fromObjTask = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Task
                                         ,
                        Text = "Research Tasks associated with each objective.",
                        ToolTip = "Include all the research tasks associated with each objective."
                    };

                    // task-related stuff
                    RecordRule implTaskRepo = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Repository
                                         ,
                        Text = "Repository associated with research task.",
                        ToolTip = "Include the default repository associated with each research task."
                    };
                    RecordRule implTaskSources = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Source
                                         ,
                        Text = "Source associated with each research task.",
                        ToolTip = "Include the default source associated with each research task."
                    };

                    // the records sought under each objective
                    RecordRule implInfoRecsUnderTask = new RecordRule
                    {
                        InclusionRecordType = ESyncType.InfoRecord
                                         ,
                        Text = "Information Records found under each research task.",
                        ToolTip = "Include all of the Information Records found under each research task."
                    };
                    RecordRule implInfoRecTaskEvents = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Event
                                         ,
                        Text = "Events",
                        ToolTip = "Include events associated with the Information Records."
                    };
                    RecordRule implInfoRecTaskFamilies = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Family
                                         ,
                        Text = "Families",
                        ToolTip = "Include family designations associated with the Information Records."
                    };

                    // set up parents
                    implInfoRecTaskEvents.ParentRule = implInfoRecsUnderTask;
                    // Same events and families nesting as under the project tree, but on new
                    // instances.
                    implInfoRecTaskFamilies.ParentRule = implInfoRecsUnderTask;

                    // add Child settings for information records under a task planning item
                    implInfoRecsUnderTask.SubRules.Add(implInfoRecTaskEvents);
                    implInfoRecsUnderTask.SubRules.Add(implInfoRecTaskFamilies);


                    // Add settings options to task rules
                    implTaskRepo.ParentRule = fromObjTask;
                    implTaskSources.ParentRule = fromObjTask;
                    // The repository, source and info-record rules are attached under fromObjTask
                    // in the same order as under objTaskRule.
                    implInfoRecsUnderTask.ParentRule = fromObjTask;

                    // add setting inclusions to task
                    fromObjTask.SubRules.Add(implTaskRepo);
                    fromObjTask.SubRules.Add(implTaskSources);
                    fromObjTask.SubRules.Add(implInfoRecsUnderTask);


                    // objectiveItemRules gets two roots, subjects and tasks, and becomes slot 13.
                    objectiveItemRules.Add(fromObjective);
                    objectiveItemRules.Add(fromObjTask);
                    #endregion
                    #endregion

                    #region ---  Research Task to Xfile  ---
                    // For tasks selected directly, repository, sources and info records are all
                    // roots. Only the info-record rule has children.
                    RecordRule taskRepo = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Repository
                                         ,
                        Text = "Repository associated with research task.",
                        ToolTip = "Include the default repository associated with the selected research tasks."
                    };
                    RecordRule taskSources = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Source
                                         ,
                        Text = "Source associated with each research task.",
                        ToolTip = "Include the default source associated with each research task."
                    };

                    // With a null parent this rule is a root in researchRules, so it is not nested
                    // under a task rule.
                    RecordRule infoRecordsUnderTaskX = new RecordRule
                    {
                        // don't assign a parent rule
                        ParentRule = null,
                        InclusionRecordType = ESyncType.InfoRecord
                                         ,
                        Text = "Information Records found under each research task.",
                        ToolTip = "Include all of the Information Records found under each research task."
                    };
                    RecordRule infoRecordTaskEventsX = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Event
                                         ,
                        Text = "Events",
                        ToolTip = "Include events associated with the Information Records."
                    };
                    RecordRule infoRecordTaskFamiliesX = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Family
                                         ,
                        Text = "Families",
                        ToolTip = "Include family designations associated with the Information Records."
                    };

                    // set up parents
                    infoRecordTaskEventsX.ParentRule = infoRecordsUnderTaskX;
                    // Events and families are the only nested rules in this set.
                    infoRecordTaskFamiliesX.ParentRule = infoRecordsUnderTaskX;

                    infoRecordsUnderTaskX.SubRules.Add(infoRecordTaskEventsX);
                    infoRecordsUnderTaskX.SubRules.Add(infoRecordTaskFamiliesX);

                    // researchRules holds three roots and becomes slot 14.
                    researchRules.Add(taskRepo);
                    researchRules.Add(taskSources);
                    researchRules.Add(infoRecordsUnderTaskX);
                    #endregion

                    // Slot 0 is an empty collection so that the real sets fall at their numbered
                    // positions. The trailing numbers give each slot's index. Fifteen entries run
                    // from 0 to 14, and slots 4 and 6 through 11 are empty collections.
                    RuleList.Add(new ObservableCollection<RecordRule>());   // not used for rules
                    RuleList.Add(personToFileRules);    //1 
                    RuleList.Add(sourceRules);          // 2
                    RuleList.Add(personToGedRules);     // 3
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 4
                    RuleList.Add(repositoryRules);      //5
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 6
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 7       
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 8
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 9
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 10
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 11 
                    RuleList.Add(objectiveRules);       // 12
                    RuleList.Add(objectiveItemRules);   // 13
                    RuleList.Add(researchRules);        // 14
                }
                #endregion

                #region --- Import Rules ---
                else
                {
                    // Set a rule for ALL Source Import from External File
                    RecordRule allSrcImportRule = new RecordRule
                    {
                    ParentRule = null,
                    InclusionRecordType = ESyncType.Source
                                        ,
                    IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources
                                || _ConfigService.GetOptions().GenerateResearchTasks
                                        ,    // not pointing to the import option for sources because no GEDCOM files have individual sources.
                    Text = "Sources related to each person's information (Import only)"
                    // include sources if export includes sources and persons in a GEDCOM.
                    ,ToolTip = "Include the Sources cited by information under any of the selected persons."
                    };
                    // The import source root is checked when either the repository option or the
                    // research-task option is set. Both of those options are also the starting
                    // values of its two children, so the root is checked whenever either child
                    // starts checked.
                    RecordRule srcImportRepo = new RecordRule
                    {
                    InclusionRecordType = ESyncType.Repository
                                        ,
                    Text = "Include repository"
                    
                    ,IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources
                    ,ToolTip = "Include the repository for sources."
                    };
                    // The tooltip is built from two sentences joined by Environment.NewLine, so it
                    // shows as two lines.
                    RecordRule srcImportResearch = new RecordRule
                    {
                    InclusionRecordType = ESyncType.Task
                                        ,
                    IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                                        ,
                    Text = "Create Research Planning items (objectives, tasks)...",
                    ToolTip = "During the transfer, Fenvalix will setup a project with objectives and search tasks related to the people and sources being imported." + Environment.NewLine +
                         "This will assist you in later extracting Information Records from these sources."
                    };

                    // Unlike the other media rules, this text and tooltip mark the rule as
                    // import-only.
                    RecordRule PIDigitalFiles = new RecordRule
                    {
                    InclusionRecordType = ESyncType.Media
                                        ,
                    IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                    ParentRule = null,
                    Text = "Attach digital media files (Import only)",
                    ToolTip = "Include digital media files attached to the people being transferred." + Environment.NewLine
                        + "Media images, audio and video will be added as Information Records." 
                    };
                    #region GEDCOM-specific rules
                    // When ExportOnlyMode is set, the source tree and PIDigitalFiles are built but
                    // never added. personToFileRules then stays empty, because nothing else in
                    // this branch adds to it.
                    if (!ExportOnlyMode)
                    {
                        // set up Child rules
                        // only mapped Child to Parents in this ruleset.
                        srcImportRepo.ParentRule = allSrcImportRule;

                        // Both the repository rule and the research rule are direct children of
                        // the source root, so this tree is two levels deep.
                        srcImportResearch.ParentRule = allSrcImportRule;

                        // wire up rules into ruleset
                        allSrcImportRule.SubRules.Add(srcImportRepo);
                        allSrcImportRule.SubRules.Add(srcImportResearch);


                        // Add the rules to the collection
                        personToFileRules.Add(allSrcImportRule);
                        // With ExportOnlyMode off, personToFileRules gets two roots, the source
                        // tree and the media rule, and becomes slot 1.
                        personToFileRules.Add(PIDigitalFiles);

                    }
                    #endregion
                    #region Persons with information citing sources
                    // This root starts checked only when GenerateResearchTasks is set, which is
                    // the same option as its one child srcExtResearch.
                    RecordRule personsWithInfoSrcMap = new RecordRule
                    {
                        ParentRule = null,
                        InclusionRecordType = ESyncType.Subject
                                    ,
                        IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                                    ,
                        Text = "People with information citing a selected source (import only)"
                    // include sources too if export includes sources and persons in a GEDCOM.
                    ,ToolTip = "Include people who have information facts/events which cite one of the selected sources."
                    };

                    #region --- Options to further detail inclusion settings of import ---

                    // srcExtRepo starts checked according to IncludeRepositoryForSources. It is
                    // added as a root, so it is not nested under the people rule.
                    RecordRule  srcExtRepo = new RecordRule
                    {
                        // don't assign a parent rule
                        InclusionRecordType = ESyncType.Repository
                                         ,
                        Text = "Include repository",
                        IsChecked = _ConfigService.GetOptions().IncludeRepositoryForSources,
                        ToolTip = "Include the repository for sources."
                    };
                    RecordRule srcExtResearch = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Task
                                         ,
                        IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                                        ,
                        Text = "Create Research Planning items (objectives, tasks)...",
                        ToolTip = "During the transfer, Fenvalix will setup a project with objectives and search tasks related to the people and sources being imported." + Environment.NewLine +
                             "This will assist you in later extracting Information Records from these sources."
                    };
                    #endregion
                    #region GEDCOM-specific rules
                    // The people rule is added only when ExportOnlyMode is off, and then it has
                    // srcExtResearch as its single child.
                    if (!ExportOnlyMode)
                    {
                        
                        // set up Child rules
                        // only mapped Child to Parents in this ruleset.
                        srcExtResearch.ParentRule = personsWithInfoSrcMap;

                        // srcExtRepo is kept at root level, so it is not linked under
                        // personsWithInfoSrcMap.
                        srcExtRepo.ParentRule = null;

                        personsWithInfoSrcMap.SubRules.Add(srcExtResearch);


                        // Add the rules to the collection
                        personToGedRules.Add(personsWithInfoSrcMap);

                    }
                    // Added whatever ExportOnlyMode is. In ExportOnlyMode personToGedRules
                    // therefore holds only srcExtRepo and srcDigitalFiles. Otherwise the people
                    // tree comes first.
                    personToGedRules.Add(srcExtRepo);
                    #endregion


                    RecordRule srcDigitalFiles = new RecordRule
                    {
                      InclusionRecordType = ESyncType.Media
                                        ,
                      IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                      ParentRule = null,
                      Text = "Attach digital media files",
                    ToolTip = "Include digital media files when they are attached to the records being transferred."
                  };
                    // The media rule is always the last root in personToGedRules.
                    personToGedRules.Add(srcDigitalFiles);
                    #endregion

                    #region --- Repository Rules ---
                    // GEDCOM repository ruleset.

                    RecordRule srcFromRepository = new RecordRule
                    {
                    ParentRule = null,
                    IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                                        ,
                    InclusionRecordType = ESyncType.Source
                                        ,
                    Text = "Sources found in each Repository (import only)"
                        ,
                    ToolTip = "Include all the sources found in each of the selected repositories."
                    };

                    #region Persons with information citing sources
                    // No ParentRule is set here. It is linked under srcFromRepository only when
                    // ExportOnlyMode is off.
                    RecordRule personsWitnInfoSrcMap = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Subject
                                    ,
                        IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                                    ,
                        Text = "People with information citing a selected source (import only)",
                        ToolTip = "Include people who have information facts/events which cite one of the selected sources."
                    };

                    #region --- Options to further detail inclusion settings of import ---
                    // Built for every import type but added only for WorldPerson_2014_15, further
                    // below.
                    RecordRule srcRepDigitalFiles = new RecordRule
                    {
                    InclusionRecordType = ESyncType.Media
                                        ,
                    IsChecked = _ConfigService.GetOptions().IncludeDigitalFileLinks,
                    ParentRule = null,
                        Text = "Attach digital media files",
                    ToolTip = "Include digital media files when they are attached to the records being transferred."
                    };
                    
                    // The research rule uses the same option-based default as the other research
                    // rules in this branch, and it becomes the deepest level of the repository
                    // tree.
                    RecordRule srcExtResearchX = new RecordRule
                    {
                        InclusionRecordType = ESyncType.Task
                                        ,
                        Text = "Create Research Planning items (objectives, tasks)...",
                        IsChecked = _ConfigService.GetOptions().GenerateResearchTasks
                        ,
                        ToolTip = "During the transfer, Fenvalix will setup a project with objectives and search tasks related to the people and sources being imported." + Environment.NewLine +
                             "This will assist you in later extracting Information Records from these sources."
                    };
                    #endregion

                    #region GEDCOM-specific rules
                    // The chain is repository-sources, then people citing them, then research
                    // items: three levels. The parent link is set after the child is added to
                    // SubRules, the reverse of the order used elsewhere. This tree is added to
                    // repositoryRules only when ExportOnlyMode is off.
                    if (!ExportOnlyMode)
                    {
                        // set up Child rules
                        // only mapped Child to Parents in this ruleset.
                        srcFromRepository.SubRules.Add(personsWitnInfoSrcMap);

                        // mapped Child to Parents in this ruleset.
                        personsWitnInfoSrcMap.ParentRule = srcFromRepository;
                        personsWitnInfoSrcMap.SubRules.Add(srcExtResearchX);
                        srcExtResearchX.ParentRule = personsWitnInfoSrcMap;

                       
                        // Add the rules to the collection
                        repositoryRules.Add(srcFromRepository);

                    }
                    #endregion

                    // The check uses the OtherFileType property, while the rest of Initialize
                    // switches on _otherType.
                    if (OtherFileType == EFileInterfaceType.WorldPerson_2014_15)
                    {
                        // For WorldPerson_2014_15, repositoryRules ends with the media rule, after
                        // the sources tree if that tree was added. For any other type with
                        // ExportOnlyMode set, slot 5 stays empty.
                        repositoryRules.Add(srcRepDigitalFiles);
                    }
                    #endregion
                    #endregion

                    // The import layout also has fifteen slots, but personToGedRules is at slot 2
                    // here and slot 3 is empty, while the External layout puts sourceRules at 2
                    // and personToGedRules at 3. Code that reads RuleList by index sees a
                    // different set at each of these positions depending on the branch.
                    RuleList.Add(new ObservableCollection<RecordRule>());   // not used for rules
                    RuleList.Add(personToFileRules);    //1 
                    RuleList.Add(personToGedRules);     // 2
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 3
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 4
                    RuleList.Add(repositoryRules);      //5
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 6
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 7       
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 8
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 9
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 10
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 11 
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 12
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 13
                    RuleList.Add(new ObservableCollection<RecordRule>());   // 14
                }

                #endregion

                #endregion                
                #region -- Prepare Other Grid Stuff --
                // prepare the other data grid area.
                OtherGridVisible = true;
                //init selection states
                SelectedOtherGridItem = null;
                // Both grids are shown, and their single and multiple selections are cleared. New
                // collection instances replace any selection lists left from an earlier session.
                SelectedOtherGridItems = new ObservableCollection<object>();

                FenvalixGridVisible = true;
                //init selection states
                SelectedFenvalixGridItem = null;
                SelectedFenvalixGridItems = new ObservableCollection<object>();

                // Clearing this flag marks the sync links as unchecked, so they have to be checked
                // again for the new session.
                bSyncLinksChecked = false;  // need to recheck them.

                // Subject is the starting record type, whichever branch built the rules.
                RootRecordType = ESyncType.Subject;


                // RuleList was replaced rather than edited, so the change notice for RuleItems is
                // raised to make bindings read the new rule sets.
                RaisePropertyChanged("RuleItems");

                #endregion


                #region -- Set up AltID support for UID translation --
                // A positive ID is passed on as a string made by concatenation; for example, 42
                // becomes "42". For zero or a negative value nothing is sent, and the external
                // service keeps whatever last-transfer ID it already had.
                long targetExternalID = _DataService.GetDataAccess().LookupSyncFileIDByName(OtherFilename);
                if (targetExternalID > 0) // this only works for current meetup
                    _ExtDataService.SetLastTransferExternalID(targetExternalID + "");

                // Give the other datasvc an init state here
                EAltIDHandling ExportAltID = _ExtDataService.GetImportAltID();
                // The local names are crossed: ExportAltID holds the value from GetImportAltID,
                // and ImportAltID holds the value from GetExportAltID. The message below crosses
                // them back, so its ImportAltID receives GetImportAltID's value and its
                // ExportAltID receives GetExportAltID's value.
                EAltIDHandling ImportAltID = _ExtDataService.GetExportAltID();


                // An alt-ID setting counts as active when its enum value is greater than zero, so
                // a setting whose underlying value is 0 leaves that direction inactive.
                bool IsImportAltIDActive = ExportAltID > 0 ? true : false;

                // which altid to use when we are exporting to external.
                bool IsExportAltIDActive = ImportAltID > 0 ? true : false;

                // DoExportUIDMatch is the service's default setting and is passed to the message
                // as ExportUID.
                bool DoExportUIDMatch = _ExtDataService.GetDefaultExportUIDSetting();

                bool IsExportUIDActive = _ExtDataService.GetDefaultExportUIDSetting() != DoExportUIDMatch;

                // One message carries all six alt-ID and UID values to UpdateAdvancedOptions, so
                // the advanced options start from the external service's current settings.
                UpdateAdvancedOptions(new UpdateAdvanceOptionsMessage
                {
                    ImportActive = IsImportAltIDActive,
                    ImportAltID = ExportAltID,

                    ExportActive = IsExportAltIDActive,
                    ExportAltID = ImportAltID,

                    ExportUID = DoExportUIDMatch,

                    ExportUIDActive = IsExportUIDActive
                });

                // The log shows the two alt-ID values under their local names together with the
                // UID-active flag.
                LogUtil.Log(string.Format("DTM VM: _AdvAltID Export = {0}  _AdvAltID Import = {1}   {2}",
                    ExportAltID.ToString(), ImportAltID.ToString(), IsExportUIDActive.ToString()), ELogPriority.Information);

                #endregion
                return true;
            }
            catch (Exception ex)
            {
                // Whatever the try block had already set before the exception stays in place; for
                // example, RuleList may hold only part of its slots. The caller receives false.
                LogUtil.Log("An error occurred while initializing the DataTransferMgr viewmodel.", ELogPriority.Information);
                LogUtil.LogException(ex);
                // The error dialog is owned by OwnerWindow.
                _DialogService.ShowExceptionMessage("An error occurred while initializing the transfer manager", "Contact Fenvalix Support.", ex, true, OwnerWindow);
                return false;
            }
        }

        /// <summary>
        /// Makes each of the ten commands re-query its CanExecute method, so enabled states follow
        /// changes to TransferInProgress, the selections and the other state those methods read.
        /// The refresh handler calls it as its final step.
        /// </summary>
        public void InvalidateCommands()
        {
            MergeAllToFenvalixCommand.RaiseCanExecuteChanged();
            SelectedMergeToFenvalixCommand.RaiseCanExecuteChanged();
            ImportCommand.RaiseCanExecuteChanged();
            ExportCommand.RaiseCanExecuteChanged();
            ShowRightDetailsCommand.RaiseCanExecuteChanged();
            DeleteRightItemCommand.RaiseCanExecuteChanged();
            AdvancedOptionsCommand.RaiseCanExecuteChanged();
            AutoUIDMatchCommand.RaiseCanExecuteChanged();
            ChooseColumnsCommand.RaiseCanExecuteChanged();
            CloseCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Resets the external service to ask about each conflict, then fills the labels of the
        /// conflict prompt for either export or import. Properties set in only one branch, such as
        /// Button1ToolTip and Button2ToolTip, keep their earlier values when the other branch runs.
        /// </summary>
        private void InitConflictProperties(bool IsExport)
        {
            // reset setting for conflicts
            _ExtDataService.InitDTMConflictAction(EConflictAction.askEach);
            string displayText = "";
            // A GEDCOM file is named "the GEDCOM file", and every other type uses its GetLabel
            // text. The chosen text appears in the headers, labels and import button.
            if (OtherFileType == EFileInterfaceType.GEDCOM)
                displayText = "the GEDCOM file";
            else
                displayText = OtherFileType.GetLabel();
            if (IsExport)
            {
                // Date-based conflict resolution is always off for export.
                AllowDateBasedOption = false;

                TopLabelText = string.Format("The record to be exported is already linked to {0}.", displayText);
                ActionLineText = "Keep the existing record or change to the exported one?";

                SrcHeaderText = "Data in Fenvalix";
                TargetHeaderText = string.Format("Data existing in {0}", displayText);

                Button2Text = "Keep the existing data" + Environment.NewLine + "(skip export)";
                Button2ToolTip = "Skip the export of this data record.";

                // Only WorldPerson_2014_15 gets the overwrite wording on export. Every other type
                // gets the merge-or-add wording, whose tooltip warns that sources and repositories
                // may be duplicated.
                if (OtherFileType == EFileInterfaceType.WorldPerson_2014_15)
                {
                    // Override with new data from Fenvalix
                    Button1Text = "Use data from Fenvalix" + Environment.NewLine + "(Overwrite existing data)";
                    Action1Text = "Always overwrite any existing values with data from Fenvalix.";
                    Button1ToolTip = "Fenvalix will change any values existing in external file if different.";
                }
                else
                {

                    Button1Text = "Use data from Fenvalix" + Environment.NewLine + "(Add new record to existing data)";
                    Action1Text = "Always attempt to merge data from Fenvalix (otherwise add new entry).";
                    Button1ToolTip = "Fenvalix will merge its data into the GEDCOM file, adding new records when conflicts exist." + Environment.NewLine +
                        "Duplication of certain records (source, repositories) is likely to occur. " + Environment.NewLine +
                        "Resolve any resulting duplication in the external program.";
                }
                Action2Text = "Always keep the existing data (skip export of conflicting file records).";
            }
            else
            {
                // The switch has no default case. A type that is not listed leaves
                // AllowDateBasedOption unchanged from earlier. Only External turns it on for
                // import.
                switch (OtherFileType)
                {
                    case EFileInterfaceType.External:
                        AllowDateBasedOption = true;
                        break;
                    case EFileInterfaceType.GEDCOM:
                    case EFileInterfaceType.FlatFile:
                    case EFileInterfaceType.AccessDatabase:
                    case EFileInterfaceType.Fenvalix:
                    case EFileInterfaceType.WorldPerson_2014:
                    case EFileInterfaceType.WorldPerson_2014_15:
                    case EFileInterfaceType.WorldPerson_2016:
                        AllowDateBasedOption = false;
                        break;

                }
                // The import prompt always names the Fenvalix database as the target, and the
                // other file as the source.
                TopLabelText = "The record to be imported is already linked to this database.";
                ActionLineText = "Keep the existing record or overwrite with the imported one?";

                SrcHeaderText = string.Format("Data coming from {0}", displayText);
                TargetHeaderText = "Data existing in Fenvalix";

                // The format string puts the file description on the first line and "(Overwrite
                // existing data)" on the second.
                Button1Text = string.Format("Use data from {0}" + Environment.NewLine + "(Overwrite existing data)", displayText);
                Button2Text = "Keep the existing data" + Environment.NewLine + "(skip import)";

                Action1Text = "Always use the external data to overwrite any existing values.";
                Action2Text = "Always keep the existing data (skip import of external file records).";
            }
        }
        #endregion

        /// <summary>
        /// Always true, so the refresh command is never disabled.
        /// </summary>
        private bool CanOtherRefreshCommand()
        {
            return true;
        }

        /// <summary>
        /// Reloads the other grid while the application-wide wait cursor is shown. It then clears
        /// the sync-link flag and rechecks the links before the other grid's items are marked.
        /// </summary>
        private void ExecuteOtherRefreshCommand()
        {

            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait; // Set cursor wait for whole application
            ResetOtherGridData(true);
            System.Windows.Input.Mouse.OverrideCursor = null; // Reset mouse cursor back to normal

            bSyncLinksChecked = false; // need to recheck them.
            RecheckSyncLinks();
            // An empty string is passed as the argument, unlike calls that would pass a specific
            // value.
            MarkLinkedInOther("");
            // The property is set to null and then back to its previous value, so it passes
            // through a different value before it holds the same collection again.
            var n = OtherGridItemsSet;
            OtherGridItemsSet = null;
            OtherGridItemsSet = n;
            // The other file's data is marked as not dirty only after the reload and the link
            // check. After that, the command states are refreshed so buttons reflect the new data.
            _DirtyExtData = false;
            InvalidateCommands();
        }

        /// <summary>
        /// Always false, so any control bound to the Fenvalix filter command stays disabled.
        /// </summary>
        private bool CanFenvalixFilterCommand()
        {
            return false;
        }

        private void ExecuteFenvalixFilterCommand()
        {
        }





        /// <summary>
        /// Merge-all is disabled for as long as a transfer is marked in progress.
        /// </summary>
        private bool CanMergeAllCommand()
        {
            return  !TransferInProgress;
        }

        /// <summary>
        /// The early return stops a second start if the handler is invoked while a transfer is
        /// already running. TransferInProgress is set before the transfer begins, so
        /// CanMergeAllCommand and CanCloseCommand report false for the whole transfer.
        /// </summary>
        private void ExecuteMergeAllCommand()
        {
            if (TransferInProgress) return;

            TransferInProgress = true;
            InitConflictProperties(false);

            // The conflict prompt is set up for import before a full import transfer starts.
            PerformDataTransfer(EDataTransferType.Import);
        }

        /// <summary>
        /// Sets the import wording for the conflict prompt, then runs the limited transfer of the
        /// selected items. It does not set TransferInProgress itself.
        /// </summary>
        private void ExecuteSelectedMergeCommand()
        {
            InitConflictProperties(false);
            PerformLimitedFenvalixTransfer();
        }

        /// <summary>
        /// Enabled only when the other side is External and the other grid has at least one
        /// selected item. A null or empty selection disables the command.
        /// </summary>
        private bool CanSelectedMergeCommand()
        {
            return (_otherType == EFileInterfaceType.External) && (_selectedOtherGridItems != null && _selectedOtherGridItems.Count > 0);
        }


       
        /// <summary>
        /// Closing is blocked while a transfer is marked in progress.
        /// </summary>
        private bool CanCloseCommand()
        {
            return !TransferInProgress;
        }

    }

}
