/*
 * Drives the subject editor's lifecycle. MsgMonitor reacts to string messages from the editor
 * window, OpenSubject creates or loads the data service's current subject, and FinishEditorSetup
 * completes binding once the tab views exist. The command handlers save, cancel, export, report
 * and reorder families. OpenSubject must run before FinishEditorSetup, because only
 * FinishEditorSetup sets _dataLoaded, and UpdateCommands does nothing until both _EditorActive and
 * _dataLoaded are true. Each command handler sets the shared _CommandInProgress flag to block
 * re-entry and clears it again on its return paths, so the Can... checks stay disabled while a
 * command runs.
 */
#region --- using ---

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Microsoft.CSharp.RuntimeBinder;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;

using Fenvalix.AccessSupport;
using Fenvalix.Common;

using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

using DevExpress.Mvvm;

#endregion

namespace Fenvalix.MainApp
{
public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
{
    #region --- FenvalixPanelViewModel Property Overrides ---

    /// <summary>
    /// Dispatches on the exact message text. Each recognised message returns after its handling,
    /// unknown text does nothing, and any other text only reaches the final closing-confirmation
    /// check.
    /// </summary>
    private void MsgMonitor(string msg)
    {
        if (msg == "SUBJECT DATA UPDATE")
        {
            UpdateCommands();
            return;
        }
        if (msg == "SUBJECT WINDOW LOADED")
        {
            UpdateCommands();

            // _initialPass limits the "no records" overlay and the media viewer setup to the first
            // time the window reports it has loaded.
            if (_initialPass)
            {
                ShowOverlay = true;
                DetailOverlayText = "No records have been selected.";
                SetupMediaViewer();
                _initialPass = false;
            }
            return;
        }
        // Resets selection state and drops the current subject, so that the next OpenSubject
        // starts from a clean editor.
        if (msg == "SUBJECT CLOSING")
        {
            UpdatedCols = false;
            SaveHgtSettings();

            _selectedPlanningObjective = null;
            _resetSelector = true;
            _DataService.ClearCurrentSubject();

            return;
        }

        if (msg == "SUBJECT EDITOR SUPPORTEDVIEWS NEEDS CLEANING")
        {
            if (SupportedViews != null)
            {
                // Walks backwards from Count down to 1, so ix-1 is always a valid index. Each
                // view's three bindings are cleared before its slot is nulled and the list is
                // emptied.
                for (var ix = SupportedViews.Count; ix > 0 ; ix--)
                {
                    SupportedViews[ix-1].ItemsBinding = null;
                    SupportedViews[ix-1].SelectionsBinding = null;
                    SupportedViews[ix-1].ColumnsBinding = null;
                    // Re-checks the count so the slot is only nulled while index ix-1 still exists
                    // in the collection.
                    if (SupportedViews.Count >= ix)
                    {
                        SupportedViews[ix-1] = null;
                    }
                }
                SupportedViews.Clear();
            }

            _resetSelector = true;
            return;
        }

        bool subjSaved;
        // Because of the short-circuit &&, CanCloseEditor runs only for the confirming message. It
        // may prompt and save, and when it returns false (the user wanted to save but the data is
        // invalid), the window stays open.
        if (msg == "CONFIRMING SUBJECT CLOSING" && CanCloseEditor(out subjSaved))
        {
            _resetSelector = true;
            _EditorActive = false;

            // subjSaved is true only when a save actually wrote changed data. Listeners get a
            // different close message in that case.
            if (subjSaved)
            {
                Messenger.Default.Send<string>("CLOSE SAVED SUBJECT WINDOW");
            }
            else
            {
                Messenger.Default.Send<string>("CLOSE SUBJECT WINDOW");
            }

            // Cleared here as well, because CanCloseEditor only clears the subject when one
            // existed and no unstable shutdown is in progress.
            _DataService.ClearCurrentSubject();
        }
    }

    /// <summary>
    /// Does nothing while FullContentHgt is below 0.5. Otherwise it tells the media viewer its use
    /// mode for subjects first and then the NoRecord action, in that order.
    /// </summary>
    public void SetupMediaViewer()
    {
        if (FullContentHgt < 0.5) 
        {
            return;
        }

        Messenger.Default.Send<ViewerUseModeMessage>(new ViewerUseModeMessage
        {
            OwnerType = EMediaOwnerType.SUBJECT,
            ViewerUseMode = CurrentMediaViewerUseMode
        });
        Messenger.Default.Send<ViewerActionMessage>(new ViewerActionMessage
        {
            EditorType = EMediaOwnerType.SUBJECT,
            ViewerAction = EViewerActions.NoRecord
        });

   }

    /// <summary>
    /// Maps a tab type to the Count of the item collection that backs it, using the pairings
    /// written in the switch. It returns 0 when SubjectDataModel is null, and for None or any tab
    /// type not listed.
    /// </summary>
    private int GetItemsCount(EChildListTabType screenType)
    {
        if (SubjectDataModel != null)
        {
            var numItems = 0;
            switch (screenType)
            {
                case EChildListTabType.Gender:
                    numItems = CensusListItems.Count;
                    break;
                case EChildListTabType.Residence:
                    numItems = DirRegListItems.Count;
                    break;
                case EChildListTabType.Education:
                    numItems = CivilListItems.Count;
                    break;
                case EChildListTabType.Generic:
                    numItems = GenericListItems.Count;
                    break;
                case EChildListTabType.Communications:
                    numItems = CommsListItems.Count;
                    break;
                case EChildListTabType.Religious:
                    numItems = ReligiousListItems.Count;
                    break;
                case EChildListTabType.Land:
                    numItems = LandListItems.Count;
                    break;
                case EChildListTabType.News:
                    numItems = NewsListItems.Count;
                    break;
                case EChildListTabType.Business:
                    numItems = BusinessListItems.Count;
                    break;
                case EChildListTabType.Historical:
                    numItems = HistoricalListItems.Count;
                    break;
                case EChildListTabType.Images:
                    numItems = ImageListItems.Count;
                    break;
                case EChildListTabType.Events:
                    numItems = EventListItems.Count;
                    break;
                case EChildListTabType.Family:
                    numItems = FamilyListItems.Count;
                    break;
                case EChildListTabType.Groups:
                    numItems = GroupListItems.Count;
                    break;
                case EChildListTabType.Links:
                    numItems = LinkListItems.Count;
                    break;
                case EChildListTabType.Tasks:
                    numItems = TaskListItems.Count;
                    break;
                default:
                    break;
            }
            return numItems;
        }
        return 0;
    }

    /// <summary>
    /// Makes a tab header bold when its list holds at least one item, and normal otherwise. For
    /// example, an Events grid with 3 items becomes Bold and one with 0 items becomes Normal.
    /// </summary>
    public void RefreshTabWeights()
    {
        if (SupportedViews == null || _SubjTabItems == null) return;

        foreach (var item in _SubjTabItems)
        {
            var screenType = EChildListTabType.None;

            if (item.Content == null) continue;

            // Only Grid and PlanningList tabs expose a screen type through their view. B1List,
            // Editor, unknown control types and tabs with no content are skipped and keep their
            // current weight.
            switch (item.ListControlType)
            {
                case EListControlTypes.B1List:
                    continue;
                case EListControlTypes.Editor:
                    continue;
                case EListControlTypes.Grid:
                    screenType = ((InfoGridView)item.Content).MyScreenType;
                    break;
                case EListControlTypes.PlanningList:
                    screenType = ((PlanningPanelView)item.Content).MyScreenType;
                    break;
                default:
                    continue;
            }

            var numItems = GetItemsCount(screenType);
            var fw = item.HdrFontWeight;
            item.HdrFontWeight = numItems > 0 ? FontWeights.Bold : FontWeights.Normal;
            // The notification is raised only when the weight actually changed. The old weight is
            // kept in fw for that comparison.
            if (fw != item.HdrFontWeight)
            {
                RaisePropertyChanged("HdrFontWeight");
            }
        }

        // Raised unconditionally, so the tab strip re-reads the collection even when no single
        // weight changed.
        RaisePropertyChanged("SubjTabItems");
    }

    public void UpdateCommands()
    {
        // Skipped while the editor is inactive or still loading, which means commands are not
        // re-evaluated between OpenSubject and FinishEditorSetup.
        if (_EditorActive && _dataLoaded)
        {
            SaveSubjectCommand.RaiseCanExecuteChanged();
            CancelSubjectEditCommand.RaiseCanExecuteChanged();
            ExportRecordCommand.RaiseCanExecuteChanged();
            RunReportCommand.RaiseCanExecuteChanged();
            EditItemCommand.RaiseCanExecuteChanged();
            UnlinkDocSubjCommand.RaiseCanExecuteChanged();
            LinkDocSubjCommand.RaiseCanExecuteChanged();
            NewSubjectCommand.RaiseCanExecuteChanged();
            DeleteSubjectCommand.RaiseCanExecuteChanged();
            OpenEventMemoPopupCommand.RaiseCanExecuteChanged();
            OpenFamilyMemoPopupCommand.RaiseCanExecuteChanged();
            MoveEvtPersonDownCommand.RaiseCanExecuteChanged();
            MoveEvtPersonUpCommand.RaiseCanExecuteChanged();
            MoveFamMemberDownCommand.RaiseCanExecuteChanged();
            MoveFamMemberUpCommand.RaiseCanExecuteChanged();
            MoveEventDownCommand.RaiseCanExecuteChanged();
            MoveEventUpCommand.RaiseCanExecuteChanged();
            MoveFamilyDownCommand.RaiseCanExecuteChanged();
            MoveFamilyUpCommand.RaiseCanExecuteChanged();
            ChooseColumnsCommand.RaiseCanExecuteChanged();
            AddTargetCommand.RaiseCanExecuteChanged();
            RemoveTargetCommand.RaiseCanExecuteChanged();
            EditTargetCommand.RaiseCanExecuteChanged();
            BestFitColumnsCommand.RaiseCanExecuteChanged();
            LaunchSubjectURLCommand.RaiseCanExecuteChanged();
        }
    }
    #endregion

    /// <summary>
    /// Picks one of three paths. OpenSubject(1) creates a new subject of type 1. OpenSubject(1, 42)
    /// loads subject 42. A null type with no ID, or an ID of 0 or less, aborts and clears the
    /// current subject. The view setup at the end runs only when a subject was created or loaded.
    /// </summary>
    public void OpenSubject(long? subjectType, long? subjectID = null)
    {
        _EditorActive = true;
        // _dataLoaded stays false until FinishEditorSetup, which keeps UpdateCommands inert during
        // loading.
        _dataLoaded = false;
        LogUtil.Log(string.Format("Opening Subject File... type: {0}  SubjectID: {1}", subjectType.GetValueOrDefault().ToString(), subjectID.GetValueOrDefault().ToString()));

        // A type above 0 with no ID means a new record. _OriginalSubjectID is set to -1 as the
        // new-record marker that cancel, close and the record-change message later test.
        if (subjectType != null && subjectType > 0 && subjectID == null)
        {
            // We are creating a new subject
            _OriginalSubjectID = -1;
            _DataService.CreateNewSubject((ESubjectType)subjectType, true);

            var subject = _DataService.GetCurrentSubject();
            if (subject == null)
            {
                LogUtil.Log("Opening Subject File...  Aborted due to subject load error.");
                return;
            }

            // Clears any errors carried by the freshly created record, so the editor does not open
            // already showing validation errors.
            subject.SUBJECT.Errors.Clear();

            // Populate the tree-views
            _EventService.FillSubjEventTree();
            _FamilyService.FillSubjFamilyTree();

            // When the editor was opened from a research objective, the new subject is linked to
            // it as a target. The subject type is mapped to a target type, with unmapped types
            // becoming Unspecified. The link and the task reload happen only when the objective ID
            // is above 0.
            if (ParentResearchObjectiveData != null)
            {
                var whatId = _DataService.GetCurrentSubject().SUBJECT.SUBJECTID;
                var whatType = (ESubjectType)_DataService.GetCurrentSubject().SUBJECT.SUBJECTTYPE;
                var spTargId = ParentResearchObjectiveData.RESEARCHOBJECTIVEID;

                // link new subject to special target if parent
                EResearchTargetType mappedTargetType;
                switch (whatType)
                {
                    case ESubjectType.Person:
                        mappedTargetType = EResearchTargetType.Person;
                        break;
                    case ESubjectType.Building:
                        mappedTargetType = EResearchTargetType.Building;
                        break;
                    case ESubjectType.Ship:
                        mappedTargetType = EResearchTargetType.Ship;
                        break;
                    case ESubjectType.Artifact:
                        mappedTargetType = EResearchTargetType.Artifact;
                        break;
                    case ESubjectType.Business:
                        mappedTargetType = EResearchTargetType.Business;
                        break;
                    default:
                        mappedTargetType = EResearchTargetType.Unspecified;
                        break;
                }

                if (spTargId > 0)
                {
                    _DataService.AddNewResearchTargetLink(spTargId, whatId, mappedTargetType);
                    _DataService.ReloadCurrentSubjectTasks();
                }
            }
        }
        else if (subjectID != null && subjectID > 0)
        {
            // The -1 fallback cannot apply here, because this branch requires subjectID to be
            // above 0.
            _OriginalSubjectID = subjectID.GetValueOrDefault(-1);
            _DataService.LoadCurrentSubject((long)subjectID, (ESubjectType)subjectType);

            // Check for null
            var subject = _DataService.GetCurrentSubject();
            if (subject == null)
            {
                LogUtil.Log("Opening Subject File...  Aborted due to subject load error.");
                return;
            }

            // Populate the tree-views
            _EventService.FillSubjEventTree();
            _FamilyService.FillSubjFamilyTree();

            subject.AcceptChanges();

            // For an existing subject, scans the objective's targets for entries that point at
            // this subject. A link is added only when none of the subject's tasks already carries
            // that objective ID. Example: a target with TARGETID 42 and objective 7 on subject 42,
            // whose tasks hold only objective 5, gets linked.
            if (ParentResearchObjectiveData != null)
            {
                var found = false;
                foreach (var linkParent in ParentResearchObjectiveData.ResearchTargets)
                {
                    var foundChildTask = false;

                    // Null IDs become 0. A null objective therefore never passes the > 0 test, and
                    // a null target ID only matches a subject whose ID is 0.
                    var linkParentObjId = linkParent.RESEARCHOBJECTIVEID ?? 0;

                    var linkParentType = linkParent.TARGETTYPE;
                    var linkParentId = linkParent.TARGETID ?? 0;

                    if (linkParentId == _DataService.GetCurrentSubject().SUBJECT.SUBJECTID)
                    {
                        // See if already linked
                        foreach (var tskChild in _DataService.GetCurrentSubject().Tasks)
                        {
                            if (tskChild.ObjectiveID == linkParentObjId)
                            {
                                foundChildTask = true;
                                break;
                            }
                        }

                        // If it is not already linked probably need to link it
                        if (!foundChildTask && linkParentObjId > 0)
                        {
                            _DataService.AddNewResearchTargetLink(linkParentObjId, linkParentId, linkParentType);
                            found = true;
                        }

                    }
                }

                // found collects the outcome across the loop, so the tasks are reloaded once at
                // most, no matter how many links were added.
                if (found)
                    _DataService.ReloadCurrentSubjectTasks();
            }
        }
        else
        {
            LogUtil.Log("Opening Subject File...  Aborted due to null subject type and ID.");
            _DataService.ClearCurrentSubject();
            return;
        }

        // Reached only after a successful create or load. The supported views are built for the
        // now-current subject type, and the tab collection is replaced with a new empty one.
        RaisePropertyChanged("CurrentSubjectType");

        // Setup and Load supported views with query results to get item counts
        SetupSupportedViews(CurrentSubjectType);

        _SubjTabItems = new ObservableCollection<SubjTabModel>();

    }

    /// <summary>
    /// Second half of opening, and it must follow a successful OpenSubject because it dereferences
    /// the current subject's SUBJECT. It weights the tabs, selects the Events tab and registers
    /// events. It then sets _dataLoaded so commands become live, and broadcasts the loaded
    /// subject's ID.
    /// </summary>
    public void FinishEditorSetup()
    {
        RefreshTabWeights();
        RaisePropertyChanged("SubjTabItems");

        CurrentTabType = EChildListTabType.Events;

        RegisterEvents();

        _dataLoaded = true;
        RefreshDisplay(false);

        // Send message to let others know we are ready
        var msg = new EditorDataLoadedMessage
        {
            EditorContext = EEditorContext.Subject,
            RecordID = _DataService.GetCurrentSubject().SUBJECT.SUBJECTID
        };
        Messenger.Default.Send<EditorDataLoadedMessage>(msg);

        RaisePropertyChanged("SubjectDataModel");

        LogUtil.Log("Opening Subject File...  Completed, SupportedView structure created (not fully bound)");


        // The auto-fill lists are rebuilt for the current subject type only. Each old inner list
        // is emptied before the outer collection is cleared and replaced.
        var subjTypes = new List<ESubjectType>();
        subjTypes.Add(CurrentSubjectType);
        if (DropListCollection != null)
        {
            foreach (List<string> s in DropListCollection)
            {
                s.Clear();
            }
            DropListCollection.Clear();
        }
        DropListCollection = null;
        DropListCollection = _DataService.GetSubjectAutoFillLists(subjTypes);

        // Every drop-list property is announced individually, so bindings to the per-field lists
        // re-read them from the new collection.
        RaisePropertyChanged("DropListCollection");
        RaisePropertyChanged("DropListPersonSurname");
        RaisePropertyChanged("DropListPersonGiven");
        RaisePropertyChanged("DropListPersonPrefix");
        RaisePropertyChanged("DropListPersonSuffix");

        RaisePropertyChanged("DropListBusinessOwner");
        RaisePropertyChanged("DropListBusinessType");

        RaisePropertyChanged("DropListBuildingStreet"); 
        RaisePropertyChanged("DropListBuildingFormerSt");
        RaisePropertyChanged("DropListBuildingCountry");
        RaisePropertyChanged("DropListBuilding1stOrder");
        RaisePropertyChanged("DropListBuilding2ndOrder");
        RaisePropertyChanged("DropListBuildingParish");
        RaisePropertyChanged("DropListBuildingTownship");
        RaisePropertyChanged("DropListBuildingLocality");
        RaisePropertyChanged("DropListBuildingType");
        RaisePropertyChanged("DropListBuildingOwner");
        
        RaisePropertyChanged("DropListShipReg");
        RaisePropertyChanged("DropListShipType");
        RaisePropertyChanged("DropListShipOwner");

        RaisePropertyChanged("DropListArtifactMaker");
        RaisePropertyChanged("DropListArtifactOrigOwner");
        RaisePropertyChanged("DropListArtifactCurOwner");
        RaisePropertyChanged("DropListArtifactType");
        
        RaisePropertyChanged("DropListPersonSex"); 
    }

    /// <summary>
    /// Returns false only when the user chose to save but the subject could not be saved. Every
    /// other path returns true, and all of them except the no-subject and unstable-shutdown cases
    /// clear the current subject. savedChanges is set to true only when changed data was saved.
    /// </summary>
    public bool CanCloseEditor(out bool savedChanges)
    {
        SaveHgtSettings();

        savedChanges = false;
        
        //...We need a warning on exit
        if ((_DataService.GetCurrentSubject() != null) && (ShutdownService.UnstableShutdownInProgress == false))
        {
            SaveColumnDetails();
            // Validation is re-applied before HasErrors is read, so the check sees the current
            // field values. An invalid record is treated like a changed one and triggers the
            // prompt.
            _DataService.GetCurrentSubject().SUBJECT.ReapplyValidation();

            var isValid = !_DataService.GetCurrentSubject().SUBJECT.HasErrors;
            if (_DataService.CurrentSubjectIsChanged() || !isValid)
            {
                if (_DialogService.ShowYesNoMessage("Do you want to save your changes to this subject?", "Exiting Subject Editor", MessageBoxButtonDefault.Yes))
                {
                    // The single & evaluates both sides. Example: a new subject with a missing
                    // required field, where the user answers Yes, is invalid, so the errors are
                    // listed, false is returned and the editor stays open.
                    if (CanSaveSubject() & isValid)
                    {
                        // Save the new person
                        savedChanges = _DataService.CurrentSubjectIsChanged();
                        _DataService.SaveCurrentSubject(null);
                        UpdateCommands();
                    }
                    else
                    {
                        if (_DataService.GetCurrentSubject().SUBJECT.HasErrors)
                        {
                            _DialogService.ShowValidationErrorMsgWithList("Invalid data found while saving subject information.", _DataService.GetCurrentSubject().SUBJECT.Errors);
                        }
                        else
                        {
                            _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                        }
                        return false;
                    }
                }
                else
                {
                    // Need to clean-up new subject
                    if ((_DataService.GetCurrentSubject().IsNew == true) || (_OriginalSubjectID < 0))
                    {
                        if (_DataService.GetCurrentSubject() != null)
                        {
                            _DataService.GetCurrentSubject().Tasks.Clear();
                            _DataService.DeleteCurrentSubject();
                        }
                    }
                }
            }
            _DataService.ClearCurrentSubject();
        }
        

        return true;
    }

    /// <summary>
    /// Copies the three layout sizes into the application settings as strings, converting each
    /// through XTools.ConvertGLToSettingsStr, and marks the height settings as no longer dirty.
    /// </summary>
    public void SaveHgtSettings()
    {
        Fenvalix.MainApp.Properties.Settings.Default.SubjInfoViewHgt = XTools.ConvertGLToSettingsStr(_SubjInfoViewHgt);
        Fenvalix.MainApp.Properties.Settings.Default.SubjEditViewHgt = XTools.ConvertGLToSettingsStr(_SubjectTabsHgt);
        Fenvalix.MainApp.Properties.Settings.Default.SubjTabCtrlWidth = XTools.ConvertGLToSettingsStr(_SubjTabCtrlWidth);
        DirtyHgtSettings = false;
    }

    #region "Private Methods"

    /// <summary>
    /// Validates and saves the current subject, then closes the editor and announces the saved
    /// record. On validation errors the editor stays open, and _CommandInProgress is reset on every
    /// return path.
    /// </summary>
    private void ExecuteSaveSubject()
    {
        if (_CommandInProgress) return;

        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            var subject = _DataService.GetCurrentSubject();
            if (subject == null || subject.SUBJECT == null)
            {
                _CommandInProgress = false;
                return;
            }
            
            subject.SUBJECT.ReapplyValidation();
            if (subject.SUBJECT.HasErrors == true)
            {
                // Tell them what is wrong
                var errs = subject.SUBJECT.Errors;
                if (errs != null)
                {
                    // Only consecutive identical messages are suppressed. Errors {A:["x"],
                    // B:["x","y"]} produce two warnings, "x" and "y".
                    var lastMsg = "";
                    foreach (var ky in errs.Keys.ToList())
                    {
                        foreach (var msg in errs[ky])
                        {
                            if (lastMsg != msg)
                            {
                                _DialogService.ShowWarningMessage(msg, "Invalid Subject Entry");
                            }
                            lastMsg = msg;
                        }
                    }
                }
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }

            // Check if we need to convert SURNAMES to CAPS
            if (_ConfigService.GetOptions().AllCapsForSURNAME && this.CurrentSubjectType == ESubjectType.Person)
            {
                // Convert the surname to CAPS
                subject.SUBJECT.Name1 = subject.SUBJECT.Name1.ToUpper();
            }

            LogUtil.Log(string.Format("SubjectEditorViewModel {0}: Saving Subject.", _SubjEditVMGuid.ToString()));            

            // Save the new subject
            var recordChanged = _DataService.CurrentSubjectIsChanged();
            SaveColumnDetails();
            _DataService.SaveCurrentSubject(null);

            // The ID is read after saving, so a newly created record reports the ID it holds once
            // saved. IsNew in the change message comes from the -1 marker.
            var newId = _DataService.GetCurrentSubject().SUBJECT.SUBJECTID;
            _EditorActive = false;
            if (recordChanged)
            {
                Messenger.Default.Send<string>("CLOSE SAVED SUBJECT WINDOW");
            }
            else
            {
                Messenger.Default.Send<string>("CLOSE SUBJECT WINDOW");
            }

            // Notify any listeners that data changed
            Messenger.Default.Send<RecordChangeMessage> (new RecordChangeMessage()
            {
                ID = newId, 
                IsNew = (_OriginalSubjectID < 0),
                ScreenType = EClzScreenTypes.NoteBook
            });
        }
        catch (Exception ex)
        {
            // If saving throws, no close message is sent and the editor stays open. The flag is
            // reset again after the catch.
            _CommandInProgress = false;

            LogUtil.LogException(ex);

            var msg = "An error occured while saving the subject. ";
            const string extra = "Contact Fenvalix support for assistance.";

            _DialogService.ShowExceptionMessage(msg, extra, ex, true);
        }

        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// Saving is allowed only when a current subject exists and no other command is running.
    /// </summary>
    private bool CanSaveSubject()
    {
        if (_DataService.GetCurrentSubject() == null || _CommandInProgress)
            return false;

        return true;
    }

    private void ExecuteCancelSubject(bool verify)
    {
        if (_CommandInProgress) return;

        _CommandInProgress = true;
        UpdateCommands();

        // The single & evaluates both sides. The confirmation is shown only when verify is true
        // and the subject has changes, and answering No aborts the cancel.
        if (_DataService.CurrentSubjectIsChanged() & verify)
        {
            if (_DialogService.ShowYesNoMessage("Are you sure you want to cancel changes to this Subject Record?", "Cancel Requested",
                MessageBoxButtonDefault.Yes, Application.Current.MainWindow) == false)
            {
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }
        }

        try
        {
            LogUtil.Log(string.Format("SubjectEditorViewModel {0}: Cancel Subject.", _SubjEditVMGuid.ToString()));

            // Save any changes to column layout
            SaveColumnDetails();

            //...How we remove the new object that we created
            if ((_OriginalSubjectID < 0) && (_DataService.GetCurrentSubject() != null))
            {
                _DataService.GetCurrentSubject().Tasks.Clear();
                _DataService.DeleteCurrentSubject();
            }

            Messenger.Default.Send(new UserMessage {Message = "Subject editing cancelled by user."});
            _DataService.ClearCurrentSubject();

            _EditorActive = false;

            // Notify View and Drill window to Close
            Messenger.Default.Send<string>("CLOSE SUBJECT WINDOW");
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;

            LogUtil.LogException(ex);

            var msg = "An error occured while closing the Subject Editor. ";
            const string extra = "Contact Fenvalix support for assistance.";

            _DialogService.ShowExceptionMessage(msg, extra, ex, true);
        }

        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// verify does not affect availability. Only a running command blocks cancel.
    /// </summary>
    private bool CanCancelSubject(bool verify)
    {
        return _CommandInProgress == false;
    }

    /// <summary>
    /// Requests a table report limited to the current subject's ID. If there is no current subject,
    /// it returns before sending anything.
    /// </summary>
    private void ExecuteRunReportCommand()
    {
        if (_CommandInProgress) return;

        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            //...Get first selected Subject id
            var subjSelections = new List<long>();
            if (CurrentSubjectId != null) { subjSelections.Add(CurrentSubjectId.GetValueOrDefault()); }
            else
            {
                _CommandInProgress = false;
                UpdateCommands();
                return;
            }

            Messenger.Default.Send<RunReportMessage>(new RunReportMessage()
            {
                ForceAllRecords = false,
                RecordSelections = subjSelections.ToArray(),
                ReportID = null,
                EnableSelections = false,
                ReportType = EReportTypes.Table,
                ReportTemplateGroup = Constants.SUBJECT_REPORTS_GROUP,
                SpecialTemplateGroup = 0,
                ApplyFilter = false,
                UseCachedMode = false
            });

        }
        catch (Exception ex)
        {
            _CommandInProgress = false;

            LogUtil.LogException(ex);

            var msg = "An error occured while running a report. ";
            const string extra = "Contact Fenvalix support for assistance.";

            _DialogService.ShowExceptionMessage(msg, extra, ex, true);

        }

        _CommandInProgress = false;
        UpdateCommands();
    }

    private bool CanRunReport()
    {
        return _CommandInProgress == false;
    }

    private void ExecuteExportRecord(int param)
    {
        if (_CommandInProgress) return;

        _CommandInProgress = true;
        UpdateCommands();

        try
        {
            // Invoke Printouts ViewModel via messaging
            Messenger.Default.Send(new PrintRecordMessage
            {
                EditorContext = EEditorContext.Subject,
                ItemName = _DataService.GetCurrentSubject().GetFullName(),
                PrintRecord = false,
                ExportToExcel = true,
                ExportToPdf = false
            });
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;

            LogUtil.LogException(ex);

            const string msg = "An error occured while exporting the record. ";
            const string extra = "Contact Fenvalix support for assistance.";

            _DialogService.ShowExceptionMessage(msg, extra, ex, true);
        }

        _CommandInProgress = false;
        UpdateCommands();
    }

    /// <summary>
    /// Export is enabled when no command is running and a current subject exists.
    /// </summary>
    private bool CanExportRecord(int param)
    {
        if (_CommandInProgress) return false;

        if (_DataService.GetCurrentSubject() != null) return true;

        return false;
    }

    // *** Family Sequence Tree Control ***
    // Note TreeItemNodeSequenceLevel points to various arguments

    private bool CanExecFamilyDownCmd(object arg)
    {
        if (_CommandInProgress) return false;

        // Moving down needs a selected family above level 3 that is not the last sibling.
        // SequenceNo 2 of NumSiblings 3 allows the move, while 3 of 3 does not.
        if (SelectedFamily != null && SelectedFamily.Level < 3 && SelectedFamily.SequenceNo < SelectedFamily.NumSiblings)
        {
            return true;
        }

        return false;

    }

    /// <summary>
    /// Passes the selected tree record and family to _FamilyService.MoveFamily with false as its
    /// third argument. It then raises FamilyItemsSet so the tree re-reads its items.
    /// </summary>
    private void ExecutesFamilyDownCommand(object obj)
    {
        if (_CommandInProgress) return;

        _CommandInProgress = true;
        UpdateCommands();
        try
        {
            TreeGridRecordVM assocDetail;
            _FamilyService.MoveFamily(SelectedFamilyItem.TreeRecord, SelectedFamily, false, out assocDetail);
            RaisePropertyChanged("FamilyItemsSet");
        }
        catch (Exception ex)
        {
            _CommandInProgress = false;

            LogUtil.LogException(ex);

            var msg = "An error occured while moving the family. ";
            const string extra = "Contact Fenvalix support for assistance.";

            _DialogService.ShowExceptionMessage(msg, extra, ex, true);
        }

        _CommandInProgress = false;
        UpdateCommands();
    }

    private bool CanExecFamilyUpCmd(object arg)
    {
        if (_CommandInProgress) return false;

        // Moving up needs a selected family above level 3 whose SequenceNo is greater than 1, so
        // the first sibling cannot move up.
        if (SelectedFamily != null && SelectedFamily.Level < 3 && SelectedFamily.SequenceNo > 1)
        {
            return true;
        }

        return false;
    }

    #endregion
}
}
