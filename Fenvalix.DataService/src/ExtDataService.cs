/*
 * Copies records from a second Fenvalix data service into the open one, as one part of the
 * ExtDataService partial class. The full merge calls a fixed sequence of Process stages. It groups
 * them into transactions on the target's data access and reports progress and error counts through
 * Messenger status messages. Each stage shown here reads its source table in pages of 5000 and
 * clears the row's key so the save assigns a new one. It then records the old-to-new key pair in
 * its own dictionary field for later stages. A failure inside a stage is logged and returned as
 * false, and the merge then rolls back the open transaction and stops.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;

using Fenvalix.Common;

using DevExpress.Mvvm;
using Fenvalix.DataAccess;

using Newtonsoft.Json;

using Dapper;
using Fenvalix.DataService.Wrappers;
using System.Windows.Documents;

namespace Fenvalix.DataService
{
        public partial class ExtDataService : IExtDataService
        {
                private bool _transferEvents;
                private bool _transferFamilies;
                private bool _transferGroups;
                private IExtDataAccess _ExtDBAccess;
                private bool _ImportResearchPlanningItems;
                private readonly IFenvalixDialogService _dialogService;
                private readonly IDataService _dataService;
                private readonly IConfigService _configService;
                private readonly IMediaService _mediaService;
                private EFileInterfaceType _fileType;
                /// <summary>
                /// Both counters are copied into every TransferStatusMessage. The full merge zeroes
                /// only _errorCount at its start and adds one for the stage that stops it, so
                /// listeners see _warningCount unchanged by the merge.
                /// </summary>
                private int _warningCount = 0;
                private int _errorCount = 0;
                private bool _needsRestoration = false;
                private string _finalFileStatusMessage = "";
                private IDataService _fenvalix2DataService; // for full merge of Subjects and Documents
                private bool _exportUIDs;
                /// <summary>
                /// Set by the full merge before its first transaction and not cleared on any path
                /// shown here. Every merge after the first on the same instance therefore calls
                /// ResetTransferStructures before any stage runs.
                /// </summary>
                private bool IsDirty;

                /// <summary>
                /// Each of these maps a key from the second database to the key the same row
                /// received when saved into the open one. The stages fill them with Add, so they
                /// must exist before a merge runs. An old key seen twice makes Add throw, and the
                /// stage's catch turns that into a failed stage.
                /// </summary>
                private Dictionary<long, long> PlacePartDict;
                private Dictionary<long, long> EventTypeDict;
                private Dictionary<long, long> RoleDict;
                private Dictionary<long, long> GroupTypeDict;
                private Dictionary<long, long> ListValueDict;
                private Dictionary<long, long> Name1Dict;
                private Dictionary<long, long> Name2Dict;
                private Dictionary<long, long> Name3Dict;
                private Dictionary<long, long> Name4Dict;
                private Dictionary<long, long> MediaDict;
                private Dictionary<long, long> ResearcherDict;
                private Dictionary<long, long> SyncFileDict;
                private Dictionary<long, long> SrcContentDict;
                private Dictionary<long, long> CommonContentDict;
                private Dictionary<long, long> GroupDict;
                private Dictionary<long, long> FamilyDict;
                private Dictionary<long, long> EventDict;
                private Dictionary<long, long> GroupParentDict;
                private Dictionary<long, long> FamilyParentDict;
                private Dictionary<long, long> EventParentDict;
                private Dictionary<long, long> SearchResultDict;
                private Dictionary<long, long> SubjDocLinkDict;
                private Dictionary<long, long> DetailContentDict;
                private Dictionary<long, long> ResearchTargetDict;
                private Dictionary<long, long> GroupAssertionDict;
                private Dictionary<long, long> FamilyAssertionDict;
                private Dictionary<long, long> EventAssertionDict;
                private Dictionary<long, long> OwnerMediaLinkDict;
                private Dictionary<long, long> ExtSyncDict;
                private Dictionary<string, long> AltMediaDict;

                private FenvalixTransferObjects _subjectTransfers = new();
                private FenvalixTransferObjects _sourceTransfers = new();
                private FenvalixTransferObjects _documentTransfers = new();
                private FenvalixTransferObjects _repositoryTransfers = new();
                private FenvalixTransferObjects _projectTransfers = new();
                private FenvalixTransferObjects _objectiveTransfers = new();
                private FenvalixTransferObjects _taskTransfers = new();
                private ExternalLinkModelVM ExternalLinkModelVM;

                private bool _exportOnlyMode;

                private EConflictAction _ConflictAction;
                private bool _AbortTransfer;
                /// <summary>
                /// Copies every table of the second database (_fenvalix2DataService) into the open one
                /// (_dataService), stage by stage. Stages run in dependency order: lookups and
                /// names first, then the records that refer to them, then content, links and
                /// assertions. Each stage fills an old-key to new-key dictionary that later stages
                /// read. Returns false at the first stage that fails. Stages in groups that already
                /// closed their transaction are not undone by a later failure.
                /// </summary>
                public bool FenvalixToFenvalixFullMerge()
                {
                        // The same action text goes into every status message of the merge, so
                        // only the bar value and the counters change between updates.
                        const string actionText = "Data Transfer in progress...";
                        // Running progress for the bar. Adding up the increments below gives 87
                        // after the event assertion stage. The final message sends -1, which hides
                        // the bar instead of showing 100.
                        double barValue = 0;

                        LogUtil.XLog("Beginning Fenvalix to Fenvalix Full Merge", ELogPriority.Information);

                        // Only the error count is reset here. A second run on the same instance
                        // reports errors from this run alone.
                        _errorCount = 0;
                        // Zero lies inside the 0 to 100 range that SendStatusMessage treats as
                        // visible, so the bar appears before any row is read.
                        SendStatusMessage(actionText, 0);

                        // The stages insert into the key dictionaries with Add, which throws on a
                        // key already present. A repeat call therefore goes through
                        // ResetTransferStructures before the first stage.
                        if (IsDirty)
                                ResetTransferStructures(false, false);

                        IsDirty = true;

                        // The first transaction covers the four type lookups: place parts, event
                        // types, roles and group types. None of them depends on another table
                        // copied by this merge.
                        _dataService.GetDataAccess().BeginTransaction();

                        // On failure the rollback is issued only when FenvalixDBReady reports the
                        // database usable. Otherwise the method returns without any
                        // CloseTransaction call for the transaction begun above.
                        if (!ProcessPlaceParts())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                // A -1 value hides the progress display while still carrying the
                                // incremented error count to listeners.
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        // Each of the type lookup stages adds 3 to the bar, so after group types
                        // the value reaches 12.
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // This stage runs in the same transaction as place parts. A failure here
                        // also discards the place parts saved earlier in this run, though
                        // PlacePartDict keeps the entries added for them.
                        if (!ProcessEventTypes())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Roles run third in the first transaction; a failure rolls back place
                        // parts and event types saved so far.
                        if (!ProcessRoles())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Group types close the first transaction. A failure here undoes all four
                        // type lookup stages together.
                        if (!ProcessGroupTypes())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };

                        // The success path closes with canCommit: true, and every failure path
                        // above uses canCommit: false. Keep the two flags as they are paired here
                        // when adding a stage.
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        // For group types the bar moves only after the commit. For the three
                        // stages before it, the bar moves as soon as each stage returns true.
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);



                        // List values get a transaction of their own, so the four type lookups
                        // stay committed even if this stage fails.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessListValues())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // All four name tables share this single transaction, begun once outside
                        // the loop and closed once after it.
                        _dataService.GetDataAccess().BeginTransaction();
                        //if any class of Name table transfer is unsuccessful, then the entire Names transfer must be abondoned. 
                        for (int i = 1; i < 5; i++)
                        {
                                if (!ProcessNames(i))
                                {
                                        if (_dataService.FenvalixDBReady())
                                                _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                        _errorCount++;
                                        SendStatusMessage(actionText, -1);
                                        return false;
                                }
                        } //next name table


                        // The commit runs only after all four name tables have been copied, so the
                        // four name maps are complete before any later stage reads them.
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        // The name tables count for 5 on the bar as one block, taking it from 15
                        // to 20.
                        barValue += 5;
                        SendStatusMessage(actionText, barValue);
                        // Researchers, media and projects share the next transaction, so a failure
                        // in any of them rolls back all three.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessResearchers())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Media follows researchers in the same transaction; its rollback also
                        // removes the researchers saved in this group.
                        if (!ProcessMedia())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Projects end this group. Success commits researchers, media and projects
                        // together before subjects start.
                        if (!ProcessProjects())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Subjects and repositories form the next transaction. Subjects add 4 to
                        // the bar and repositories add 3.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessSubjects())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 4;
                        SendStatusMessage(actionText, barValue);
                        // A failure here rolls back the subjects saved just before, since both
                        // stages are still in one open transaction.
                        if (!ProcessRepositories())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Research objectives and sources share the next transaction and are
                        // committed together.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessResearchObjectives())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Sources run after objectives inside the same transaction; on failure
                        // both are rolled back.
                        if (!ProcessSources())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);

                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Information records get a transaction of their own, committed alone
                        // before the content and link stages begin.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessInfoRecs())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 4;
                        SendStatusMessage(actionText, barValue);

                        //transfer of Content and Link Tables
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessResearchTasks())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Source content follows research tasks; a failure rolls back tasks saved
                        // in this group too.
                        if (!ProcessSourceContent())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Common content ends this group. Success commits all three stages before
                        // the group, family and event records are copied.
                        if (!ProcessCommonContent())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };

                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Groups, families, events and search results form one transaction, so a
                        // failure in any of them undoes all four.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessGroups())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Families run after groups in the same transaction; their rollback also
                        // discards the groups copied here.
                        if (!ProcessFamilies())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Events are the third stage of this group and move the bar from 61 to 64.
                        if (!ProcessEvents())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Search results end the group; the commit after them makes groups,
                        // families, events and search results permanent together.
                        if (!ProcessSearchResults())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 3;
                        SendStatusMessage(actionText, barValue);

                        // Subject-document links are copied in a transaction of their own.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessSubjDocLinks())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 4;
                        SendStatusMessage(actionText, barValue);

                        // Detail content also has its own transaction and adds 4 to the bar, from
                        // 71 to 75.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessDetailContent())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);

                        barValue += 4;
                        SendStatusMessage(actionText, barValue);
                        // The last transaction holds research targets, the three assertion stages
                        // and owner media links. It is committed only after the external link
                        // model is saved.
                        _dataService.GetDataAccess().BeginTransaction();
                        if (!ProcessResearchTargets())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Group, family and event assertions run in that order inside the same
                        // final transaction.
                        if (!ProcessGroupAssertions())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        if (!ProcessFamilyAssertions())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        if (!ProcessEventAssertions())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        barValue += 3;
                        SendStatusMessage(actionText, barValue);
                        // Owner media links are the last stage. No bar increment follows them, so
                        // the value stays at 87.
                        if (!ProcessOwnerMediaLinks())
                        {
                                if (_dataService.FenvalixDBReady())
                                        _dataService.GetDataAccess().CloseTransaction(canCommit: false);
                                _errorCount++;
                                SendStatusMessage(actionText, -1);
                                return false;
                        };
                        // Saved after the last stage and before the final commit. A failure in any
                        // earlier stage returns before this call, so the model is saved only on a
                        // full run.
                        _dataService.SaveExternalLinkModel(ExternalLinkModelVM);

                        // This commit is reached only when every stage has returned true.
                        // Transactions committed earlier are not affected by it.
                        _dataService.GetDataAccess().CloseTransaction(canCommit: true);


                        // Hides the progress display. The highest value shown before it is 87.
                        SendStatusMessage(actionText, -1);

                        LogUtil.XLog("Completing Fenvalix to Fenvalix Full Merge", ELogPriority.Information);

                        // Refresh requests go out only on the success path. A failed merge returns
                        // before reaching them, so the lists are not asked to reload.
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
                /// Publishes one TransferStatusMessage built from the given value and the current
                /// counters. Visibility follows the value: for example, 42 gives IsVisible true,
                /// while -1 or anything above 100 gives false.
                /// </summary>
                private void SendStatusMessage(string actionText, double progressValue)
                {
                        Messenger.Default.Send(new TransferStatusMessage
                        {
                                ActionText = actionText,
                                BarValue = progressValue,
                                IsVisible = ((progressValue >= 0) && (progressValue <= 100)),
                                WarningCount = _warningCount,
                                ErrorCount = _errorCount
                        }
                        );
                        DBUtils.DoEvents();
                }



                /// <summary>
                /// Copies PLACEPART rows page by page, keeping each old PLACEPARTID against the key
                /// returned by SaveFenvalixLookup in PlacePartDict. Logs and returns false if
                /// anything throws, and leaves the rollback to the caller.
                /// </summary>
                private bool ProcessPlaceParts()
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;
                                while (recordsExist)
                                {
                                        var PLACEPARTs =
                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<PLACEPART>(pageNumber, pageSize);
                                        // A page shorter than 5000 marks the last one. For
                                        // example, 12,000 rows are read as 5000, 5000 and 2000,
                                        // while 10,000 rows need a third request returning 0 rows
                                        // before the loop ends.
                                        recordsExist = PLACEPARTs.Count() == pageSize;
                                        pageNumber++;
                                        foreach (var PLACEPART in PLACEPARTs)
                                        {
                                                // The old key must be read before the next line
                                                // clears it. A null PLACEPARTID becomes 0 here, so
                                                // two rows without a key would collide in the map.
                                                var oldPK = PLACEPART.PLACEPARTID.GetValueOrDefault();
                                                PLACEPART.PLACEPARTID = default(long?);//to cause a new PK
                                                // The row object itself is saved with its key
                                                // cleared, so after this call the old key survives
                                                // only in oldPK.
                                                var newPK = _dataService.SaveFenvalixLookup(PLACEPART);
                                                // A null result leaves the row unmapped and is not
                                                // counted as an error. A repeated oldPK makes Add
                                                // throw, which ends the whole stage through the
                                                // catch below.
                                                if (newPK != null)
                                                        PlacePartDict.Add(oldPK, (long)newPK);
                                        }
                                }
                        }
                        catch (Exception ex)
                        {
                                // The log entry names the table that failed and carries the
                                // exception, tagged with the ExtFenvalix transfer mode.
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring Place Part records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                // Returning false hands the rollback to the merge. Rows saved
                                // before the exception are still pending in the caller's open
                                // transaction.
                                return false;
                        }
                        return true;
                }
                /// <summary>
                /// Follows the place part pattern, but the map key is EVENTTYPECODE while the field
                /// cleared before saving is ID. EventTypeDict thus translates event type codes of
                /// the second database to whatever value SaveFenvalixLookup returns.
                /// </summary>
                private bool ProcessEventTypes()
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;
                                while (recordsExist)
                                {
                                        var EVENTTYPELOOKUPS =
                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<EVENTTYPELOOKUP>(pageNumber, pageSize);
                                        recordsExist = EVENTTYPELOOKUPS.Count() == pageSize;
                                        pageNumber++;
                                        foreach (var EVENTTYPELOOKUP in EVENTTYPELOOKUPS)
                                        {
                                                // The code, not the ID, is kept as the old key, so
                                                // two rows sharing a code would make Add throw on
                                                // the second.
                                                var oldPK = EVENTTYPELOOKUP.EVENTTYPECODE;
                                                EVENTTYPELOOKUP.ID = default;//to cause a new PK
                                                var newPK = _dataService.SaveFenvalixLookup(EVENTTYPELOOKUP);
                                                if (newPK != null)
                                                        EventTypeDict.Add(oldPK, (long)newPK);
                                        }
                                }
                        }
                        catch (Exception ex)
                        {
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring Event Type records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                return false;
                        }
                        return true;
                }
                /// <summary>
                /// Same paging and mapping as event types, keyed by ROLECODE while ID is cleared
                /// for the save.
                /// </summary>
                private bool ProcessRoles()
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;
                                while (recordsExist)
                                {
                                        var ROLELOOKUPS =
                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<ROLELOOKUP>(pageNumber, pageSize);
                                        recordsExist = ROLELOOKUPS.Count() == pageSize;
                                        pageNumber++;
                                        foreach (var ROLELOOKUP in ROLELOOKUPS)
                                        {
                                                // RoleDict is keyed by role code, so later stages
                                                // must look roles up by their code from the second
                                                // database.
                                                var oldPK = ROLELOOKUP.ROLECODE;
                                                ROLELOOKUP.ID = default;//to cause a new PK
                                                var newPK = _dataService.SaveFenvalixLookup(ROLELOOKUP);
                                                if (newPK != null)
                                                        RoleDict.Add(oldPK, (long)newPK);
                                        }
                                }

                        }

                        catch (Exception ex)
                        {
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring Role records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                return false;
                        }

                        return true;
                }
                /// <summary>
                /// Same pattern keyed by GROUPTYPECODE, filling GroupTypeDict while ID is cleared
                /// so the save assigns a new key.
                /// </summary>
                private bool ProcessGroupTypes()
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;
                                while (recordsExist)
                                {
                                        var GROUPTYPELOOKUPs =
                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<GROUPTYPELOOKUP>(pageNumber, pageSize);
                                        recordsExist = GROUPTYPELOOKUPs.Count() == pageSize;
                                        pageNumber++;
                                        foreach (var GROUPTYPELOOKUP in GROUPTYPELOOKUPs)
                                        {
                                                var oldPK = GROUPTYPELOOKUP.GROUPTYPECODE;
                                                GROUPTYPELOOKUP.ID = default;//to cause a new PK
                                                var newPK = _dataService.SaveFenvalixLookup(GROUPTYPELOOKUP);
                                                if (newPK != null)
                                                        GroupTypeDict.Add(oldPK, (long)newPK);
                                        }
                                }
                        }
                        catch (Exception ex)
                        {
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring Group Type records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                return false;
                        }

                        return true;
                }

                /// <summary>
                /// Same paging and mapping as place parts, keyed by LISTVALUEID and filling
                /// ListValueDict.
                /// </summary>
                private bool ProcessListValues()
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;
                                while (recordsExist)
                                {
                                        var LISTVALUELOOKUPs =
                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<LISTVALUELOOKUP>(pageNumber, pageSize);
                                        recordsExist = LISTVALUELOOKUPs.Count() == pageSize;
                                        pageNumber++;
                                        foreach (var LISTVALUELOOKUP in LISTVALUELOOKUPs)
                                        {
                                                var oldPK = LISTVALUELOOKUP.LISTVALUEID.GetValueOrDefault();
                                                // Clearing the key before saving makes the save
                                                // assign a new one. The old value was already
                                                // captured in oldPK, with a null key becoming 0.
                                                LISTVALUELOOKUP.LISTVALUEID = default(long?);
                                                var newPK = _dataService.SaveFenvalixLookup(LISTVALUELOOKUP);
                                                if (newPK != null)
                                                        ListValueDict.Add(oldPK, (long)newPK);
                                        }
                                }

                        }
                        catch (Exception ex)
                        {
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring List Value records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                return false;
                        }

                        return true;
                }
                /// <summary>
                /// tableNo picks one of four name tables and its matching dictionary; the merge
                /// calls it with 1 to 4. Each case repeats the place part paging and mapping with
                /// its own entity type, keyed by NAMEID. The same NAMEID in two name tables
                /// therefore lands in two separate maps without colliding.
                /// </summary>
                private bool ProcessNames(int tableNo)
                {
                        try
                        {
                                var pageNumber = 1;
                                var pageSize = 5000;
                                var recordsExist = true;

                                // The switch sits inside the paging loop, so pageNumber and
                                // recordsExist track only the one table chosen for this call.
                                while (recordsExist)
                                {
                                        switch (tableNo)
                                        {
                                                case 1:
                                                        var NAME1LOOKUPs =
                                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<NAME1LOOKUP>(pageNumber, pageSize);
                                                        // Same end-of-data rule as the other stages: a page
                                                        // with fewer than 5000 rows, including an empty one,
                                                        // stops the loop.
                                                        recordsExist = NAME1LOOKUPs.Count() == pageSize;
                                                        pageNumber++;
                                                        foreach (var NAME1LOOKUP in NAME1LOOKUPs)
                                                        {
                                                                // A null NAMEID becomes 0 here. As in the other
                                                                // stages, a repeated old key makes Add throw and
                                                                // fails the stage.
                                                                var oldPK = NAME1LOOKUP.NAMEID.GetValueOrDefault();
                                                                NAME1LOOKUP.NAMEID = default(long?);//to cause a new PK
                                                                var newPK = _dataService.SaveFenvalixLookup(NAME1LOOKUP);
                                                                if (newPK != null)
                                                                        Name1Dict.Add(oldPK, (long)newPK);
                                                        }
                                                        break;
                                                case 2:
                                                        var NAME2LOOKUPs =
                                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<NAME2LOOKUP>(pageNumber, pageSize);
                                                        recordsExist = NAME2LOOKUPs.Count() == pageSize;
                                                        pageNumber++;
                                                        foreach (var NAME2LOOKUP in NAME2LOOKUPs)
                                                        {
                                                                var oldPK = NAME2LOOKUP.NAMEID.GetValueOrDefault();
                                                                NAME2LOOKUP.NAMEID = default(long?);//to cause a new PK
                                                                var newPK = _dataService.SaveFenvalixLookup(NAME2LOOKUP);
                                                                if (newPK != null)
                                                                        Name2Dict.Add(oldPK, (long)newPK);
                                                        }
                                                        break;

                                                case 3:
                                                        var NAME3LOOKUPs =
                                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<NAME3LOOKUP>(pageNumber, pageSize);
                                                        recordsExist = NAME3LOOKUPs.Count() == pageSize;
                                                        pageNumber++;
                                                        foreach (var NAME3LOOKUP in NAME3LOOKUPs)
                                                        {
                                                                var oldPK = NAME3LOOKUP.NAMEID.GetValueOrDefault();
                                                                NAME3LOOKUP.NAMEID = default(long?);//to cause a new PK
                                                                var newPK = _dataService.SaveFenvalixLookup(NAME3LOOKUP);
                                                                if (newPK != null)
                                                                        Name3Dict.Add(oldPK, (long)newPK);
                                                        }
                                                        break;

                                                case 4:
                                                        var NAME4LOOKUPs =
                                                                _fenvalix2DataService.GetFenvalixEntitiesPaged<NAME4LOOKUP>(pageNumber, pageSize);
                                                        recordsExist = NAME4LOOKUPs.Count() == pageSize;
                                                        pageNumber++;
                                                        foreach (var NAME4LOOKUP in NAME4LOOKUPs)
                                                        {
                                                                var oldPK = NAME4LOOKUP.NAMEID.GetValueOrDefault();
                                                                NAME4LOOKUP.NAMEID = default(long?);//to cause a new PK
                                                                var newPK = _dataService.SaveFenvalixLookup(NAME4LOOKUP);
                                                                if (newPK != null)
                                                                        Name4Dict.Add(oldPK, (long)newPK);
                                                        }
                                                        break;
                                        }
                                }


                        }
                        catch (Exception ex)
                        {
                                // The same Description is sent for all four name tables. The
                                // failing table can only be told apart through the attached
                                // exception.
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                        Priority = ELogPriority.Information,
                                        Description = $"An error occurred while transferring Name records.",
                                        TechInfo = "",


                                        exception = ex,
                                        TransferMode = EDataTransferType.ExtFenvalix
                                });

                                LogUtil.LogException(ex);
                                return false;
                        }
                        return true;
                }
        }
}
