/*
 * Builds, stores and applies the column layouts of the subject editor's tabbed record grids, and
 * keeps the detail panel in step with the row selected in the current tab. Each layout travels as
 * a serialized MainGridSettings string in a SubjEditorViewVM's CustomColumns, with DefaultColumns
 * as the fallback. ExtractColumnDetails reads a tab's live grid into the shared _ColSettings and
 * back into CustomColumns. RefreshDisplay re-serializes the current tab from _ColSettings and
 * merges defaults through UpdateColumnSettings and CheckPositions, then SetupGridColumns
 * deserializes every view and pushes columns and sorting into its InfoGridView.
 * UpdateDocDetailsPanel and UpdateTargetDetails drive the overlay and notes properties from the
 * per-tab selection fields.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        /// <summary>
        /// Re-applies every tab's column layout and tells bindings to reread the lists. With
        /// reSerializeViews true, the current tab's layout is first saved from _ColSettings into
        /// its view. A missing layout stops the refresh with an error dialog. Any exception is
        /// logged and shown in a dialog rather than passed to the caller.
        /// </summary>
        public void RefreshDisplay(bool reSerializeViews)
        {
            try
            {
                // The wait cursor stays until OverrideCursor is set back to null, so every exit
                // below clears it: the normal end, the early return for missing settings and the
                // catch block.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait;

                // Views are handled in SupportedViews order, and each view's CustomColumns must be
                // final before SetupGridColumns reads them after the loop.
                foreach(SubjEditorViewVM view in SupportedViews)
                {
                    // only serialize the current tab.  Changes in other tabs will have been serialized
                    // when those tab were displayed.
                    if (reSerializeViews && view.ViewTabType == CurrentTabType)
                    {
                        // Only the current tab is saved here because _ColSettings holds the
                        // columns of the tab last read by ExtractColumnDetails. The list is
                        // copied, so later changes to _ColSettings do not alter this snapshot.
                        MainGridSettings mgs = new MainGridSettings()
                                               {
                                                   Columns = new List<MainGridColumnSettings>(_ColSettings)
                                               };

                        view.CustomColumns = Serializer.Serialize(mgs);
                    }

                    // Planning has no column grid, so it needs neither the missing-settings check
                    // nor the merge with defaults.
                    if (view.ViewTabType == EChildListTabType.Planning)
                        continue;

                    // With neither a saved nor a default layout, no grid can be built for this
                    // tab. The method returns at once, so later views are not merged and no
                    // property notifications are raised.
                    if (string.IsNullOrEmpty(view.CustomColumns) && string.IsNullOrEmpty(view.DefaultColumns))
                    {
                        string tabType = view.ViewTabType.ToString();
                        LogUtil.Log(string.Format("There are no column settings available for group type: {0}.", tabType));
                        // The cursor is cleared before the modal dialog opens, so the message is
                        // not shown under a wait cursor.
                        System.Windows.Input.Mouse.OverrideCursor = null;
                        _DialogService.ShowErrorMessage(string.Format("There are no column settings available for the {0} group type.", tabType), "Display Error", null);
                        return;
                    }

                    // Defaults are merged when a view has no saved layout yet, or on every view
                    // while UpdatedCols is still false. For example, on the first refresh a view
                    // holding a saved layout still gains any new default column with a width. On
                    // later refreshes UpdatedCols is true, and saved layouts are used as stored.
                    if (string.IsNullOrEmpty(view.CustomColumns) || !UpdatedCols)
                    {
                        UpdateColumnSettings(view);
                    }
                }

                // The flag is set only after a full pass of the loop, so an early return leaves
                // the merge pending for the next call.
                UpdatedCols = true;

                // This runs after the loop so the grids receive the merged and re-serialized
                // layouts, not the ones stored before the refresh.
                SetupGridColumns();

                // Raising change notifications makes the bound grids and panels reread their
                // sources after the column change.
                RaisePropertyChanged(nameof(SubjectDataModel));

                RaisePropertyChanged(nameof(GenericListItems));
                RaisePropertyChanged(nameof(CensusListItems));
                RaisePropertyChanged(nameof(DirRegListItems));
                RaisePropertyChanged(nameof(CivilListItems));
                RaisePropertyChanged(nameof(ReligiousListItems));
                RaisePropertyChanged(nameof(HistoricalListItems));
                RaisePropertyChanged(nameof(LandListItems));
                RaisePropertyChanged(nameof(NewsListItems));
                RaisePropertyChanged(nameof(BusinessListItems));
                RaisePropertyChanged(nameof(HistoricalListItems));
                RaisePropertyChanged(nameof(OtherListItems));
                RaisePropertyChanged(nameof(CommsListItems));
                RaisePropertyChanged(nameof(ImageListItems));
                RaisePropertyChanged(nameof(EventListItems));
                RaisePropertyChanged(nameof(FamilyListItems));
                RaisePropertyChanged(nameof(GroupListItems));
                RaisePropertyChanged(nameof(LinkListItems));
                RaisePropertyChanged(nameof(TaskListItems));
                
                // Command availability can depend on the refreshed lists, so it is re-evaluated
                // last.
                UpdateCommands();

                System.Windows.Input.Mouse.OverrideCursor = null;
            }
            catch (Exception ex2)
            {
                // The cursor is reset first so the exception dialog is not shown under a wait
                // cursor.
                System.Windows.Input.Mouse.OverrideCursor = null;
                LogUtil.LogException(ex2);
                _DialogService.ShowExceptionMessage("Error refreshing display.", "Contact Fenvalix Support", ex2, true, null);
            }
        }

        /// <summary>
        /// Pushes each view's stored layout into its grid. It stores each column set in the
        /// matching per-tab collection property, then applies the saved sort order. It reads
        /// CustomColumns only, so UpdateColumnSettings or ExtractColumnDetails must have filled it
        /// beforehand.
        /// </summary>
        private void SetupGridColumns()
        {
            // Without any views there is nothing to lay out, so the method returns before the
            // loop.
            if(SupportedViews == null || SupportedViews.Count == 0)
            {
                return;
            }

            foreach(SubjEditorViewVM view in SupportedViews)
            {
                // A view without a saved layout is skipped with an information log rather than an
                // error, because RefreshDisplay never fills one for Planning and Planning can
                // reach this point with a blank string.
                if (string.IsNullOrEmpty(view.CustomColumns))
                {
                    LogUtil.Log(string.Format("Blank custom columns string in view for tab type {0}", view.ViewTabType.ToString()), ELogPriority.Information);
                    continue;
                }

                // If the string does not deserialize to MainGridSettings, the view is logged and
                // skipped, and its grid keeps whatever columns it already has.
                MainGridSettings customSettings = Serializer.Deserialize<MainGridSettings>(view.CustomColumns) as MainGridSettings;
                if (customSettings == null)
                {
                    LogUtil.Log(string.Format("Failed column deserialization in SetupGridColumns.  {0}", view.ViewTabType.ToString()), ELogPriority.Information);
                    continue;
                }

                // A tab whose content control has not been created yet has no grid to set up. Its
                // layout is applied on a later call, after the control exists.
                if (view.TabContentControl == null)
                {
                    continue;
                }
                                
                InfoGridView tab = null;

                // Every handled case follows the same steps: cast the content control to
                // InfoGridView, copy the saved columns into a new ObservableCollection held in
                // that tab's own property, hand the collection to the grid with false, and then
                // apply the saved sort descriptions. Columns are set before sorting so the sort
                // refers to columns the grid already has.
                switch (view.ViewTabType)
                {
                    // Planning holds no column grid, so the loop moves on to the next view.
                    case EChildListTabType.Planning:
                        continue;
                    default:
                        return;
                    case EChildListTabType.Events:
                        // The cast goes through object so TabContentControl's declared type does
                        // not block the conversion to InfoGridView.
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }

                        // The grid is given the property's own collection, so the grid and the
                        // EventColumnSettings property refer to the same set of column settings.
                        EventColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(EventColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Family:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }

                        FamilyColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(FamilyColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Groups:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        GroupColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(GroupColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Censuses:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        CensusColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(CensusColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Directories:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        DirRegColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(DirRegColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Religious:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        ReligiousColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(ReligiousColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Generic:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        GenericColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(GenericColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Communications:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        CommsColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(CommsColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Land:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        LandColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(LandColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.News:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        NewsColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(NewsColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Business:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        BusinessColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(BusinessColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Historical:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        HistColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(HistColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Images:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        ImageColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(ImageColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Links:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        LinkColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(LinkColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                    case EChildListTabType.Civil:
                        tab = (InfoGridView)(object)view.TabContentControl;
                        if (tab == null)
                        {
                            continue;
                        }
                        CivilColumnSettings = new ObservableCollection<MainGridColumnSettings>(customSettings.Columns);
                        tab.SetupGridColumns(CivilColumnSettings, false);
                        tab.SetupGridSorting(customSettings.SortDescriptions);
                        continue;
                }
            }
        }

        /// <summary>
        /// Checks that the current tab's remembered selection still exists in that tab's list and
        /// sets the overlay text when nothing usable is selected. For example, if the selected
        /// census record has a SUBJECTDOCUMENTID no longer in CensusListItems, the selection is
        /// dropped, DocNamesList becomes null and the overlay shows "No census records have been
        /// selected.". Tab types without a case leave the overlay hidden with empty text.
        /// </summary>
        public void UpdateDocDetailsPanel()
        {
            // The overlay is hidden and its text emptied first, so only the case that detects a
            // missing selection shows it.
            ShowOverlay = false;
            bool recordFound = false;
            DetailOverlayText = "";

            switch (CurrentTabType)
            {
                case EChildListTabType.Censuses:
                    // Records are matched by SUBJECTDOCUMENTID rather than by reference, so a
                    // selection survives a reload that creates new item objects for the same
                    // record. The scan has no break, so every item is compared.
                    if (_SelectedCensusItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in CensusListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedCensusItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    // The backing field is cleared directly rather than through a property, so a
                    // selection that vanished from the list is forgotten.
                    if (!recordFound)
                    {
                        _SelectedCensusItem = null;
                    }

                    if (_SelectedCensusItem != null)
                    {
                        // The names panel lists the subjects linked to the selected record.
                        DocNamesList = _SelectedCensusItem.Subjects;
                    }
                    else
                    {
                        // Clearing DocNamesList empties the names panel when nothing is selected,
                        // so it does not keep showing names from a previous record.
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No census records have been selected.";
                    }
                    break;
                case EChildListTabType.Directories:
                    if (_SelectedDirRegItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in DirRegListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedDirRegItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedDirRegItem = null;
                    }

                    if (_SelectedDirRegItem != null)
                    {
                        DocNamesList = _SelectedDirRegItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Civil:
                    if (_SelectedCivilItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in CivilListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedCivilItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedCivilItem = null;
                    }

                    if (_SelectedCivilItem != null)
                    {
                        DocNamesList = _SelectedCivilItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Generic:
                    if (_SelectedGenericItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in GenericListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedGenericItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedGenericItem = null;
                    }

                    if (_SelectedGenericItem != null)
                    {
                        DocNamesList = _SelectedGenericItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Communications:
                    if (_SelectedCommsItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in CommsListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedCommsItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedCommsItem = null;
                    }

                    if (_SelectedCommsItem != null)
                    {
                        DocNamesList = _SelectedCommsItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Religious:
                    if (_SelectedReligiousItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in ReligiousListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedReligiousItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedReligiousItem = null;
                    }

                    if (_SelectedReligiousItem != null)
                    {
                        DocNamesList = _SelectedReligiousItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Land:
                    if (_SelectedLandItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in LandListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedLandItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedLandItem = null;
                    }

                    if (_SelectedLandItem != null)
                    {
                        DocNamesList = _SelectedLandItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.News:
                    if (_SelectedNewsItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in NewsListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedNewsItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedNewsItem = null;
                    }

                    if (_SelectedNewsItem != null)
                    {
                        DocNamesList = _SelectedNewsItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Business:
                    if (_SelectedBusinessItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in BusinessListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedBusinessItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedBusinessItem = null;
                    }

                    if (_SelectedBusinessItem != null)
                    {
                        DocNamesList = _SelectedBusinessItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Historical:
                    if (_SelectedHistItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in HistoricalListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedHistItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedHistItem = null;
                    }

                    if (_SelectedHistItem != null)
                    {
                        DocNamesList = _SelectedHistItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Images:
                    if (_SelectedImageItem != null)
                    {
                        foreach (SubjectDocDataModelVM docItem in ImageListItems)
                        {
                            if (docItem.SUBJECTDOCUMENTID == _SelectedImageItem.SUBJECTDOCUMENTID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedImageItem = null;
                    }

                    if (_SelectedImageItem != null)
                    {
                        DocNamesList = _SelectedImageItem.Subjects;
                    }
                    else
                    {
                        DocNamesList = null;
                        ShowOverlay = true;
                        DetailOverlayText = "No image records have been selected.";
                    }
                    break;
                case EChildListTabType.Events:
                    if (_SelectedEventItem != null)
                    {
                        // Events, Family and Groups hold AssertedTargetModelVM items and are
                        // matched by ItemID. These cases only control the overlay and leave
                        // DocNamesList untouched.
                        foreach (AssertedTargetModelVM docItem in EventListItems)
                        {
                            if (docItem.ItemID == _SelectedEventItem.ItemID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedEventItem = null;
                    }

                    if (_SelectedEventItem == null)
                    {
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Family:
                    if (_SelectedFamilyItem != null)
                    {
                        foreach (AssertedTargetModelVM docItem in FamilyListItems)
                        {
                            if (docItem.ItemID == _SelectedFamilyItem.ItemID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedFamilyItem = null;
                    }

                    if (_SelectedFamilyItem == null)
                    {
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Groups:
                    if (_SelectedGroupItem != null)
                    {
                        foreach (AssertedTargetModelVM docItem in GroupListItems)
                        {
                            if (docItem.ItemID == _SelectedGroupItem.ItemID)
                            {
                                recordFound = true;
                            }
                        }
                    }
                    if (!recordFound)
                    {
                        _SelectedGroupItem = null;
                    }

                    if (_SelectedGroupItem == null)
                    {
                        ShowOverlay = true;
                        DetailOverlayText = "No records have been selected.";
                    }
                    break;
                case EChildListTabType.Links:
                    // Links only test for a selection and do not check that it is still in
                    // LinkListItems.
                    if (_SelectedLinkItem == null)
                    {
                        ShowOverlay = true;
                        DetailOverlayText = "No links have been selected.";
                    }
                    break;
                case EChildListTabType.Planning:
                    // Planning has two empty states. One has no objective selected, and the other
                    // has an objective with no linked research targets.
                    if (_selectedPlanningObjective == null)
                    {
                        ShowOverlay = true;
                        DetailOverlayText = "No research objectives have been selected.";
                    }
                    else
                    {
                        if(ResearchTargets.Count == 0)
                        {
                            ShowOverlay = true;
                            DetailOverlayText = "No targets for study have been linked to this objective.";
                        }
                    }
                    break;
            }

            // Both properties are announced once at the end, after whichever case ran has set
            // their final values.
            RaisePropertyChanged(nameof(ShowOverlay));
            RaisePropertyChanged(nameof(DetailOverlayText));
        }

        /// <summary>
        /// Fills the notes area for a research target link. A null target disables the area and
        /// blanks both texts. Otherwise the header names the link title and the text shows its
        /// DETAILNOTES.
        /// </summary>
        public void UpdateTargetDetails(RESEARCHTARGETLINKVM selectedTarget)
        {
            if (selectedTarget == null)
            {
                DetailsEnabled = false;
                DetailsHeaderText = "";
                DetailsText = "";
            }
            else
            {
                DetailsEnabled = true;
                DetailsHeaderText = $"Notes for: {selectedTarget.LinkTitle}:";
                DetailsText = selectedTarget.DETAILNOTES;
            }
        }

        /// <summary>
        /// Renumbers visible columns into a gap-free display order and returns the list ordered by
        /// ColumnID. The column objects are changed in place. Example: A(visible, 3), B(visible,
        /// -1), C(hidden, 5) and D(visible, 7) sort to B, A, C, D. B keeps -1, A becomes 0, C keeps
        /// 5 and D becomes 1.
        /// </summary>
        private List<MainGridColumnSettings> CheckPositions(List<MainGridColumnSettings> columns)
        {
            // OrderBy is stable, so columns sharing a PositionIndex keep their relative order
            // during renumbering.
            List<MainGridColumnSettings> sorted = columns.OrderBy(x => x.PositionIndex).ToList();

            int index = 0;
            foreach (MainGridColumnSettings col in sorted)
            {
                // Hidden columns and columns at -1 keep their index and do not use up a display
                // slot.
                if (col.Visible && col.PositionIndex > -1)
                {
                    col.PositionIndex = index;
                    index++;
                }
            }

            // The result goes back to ColumnID order so the stored list keeps a fixed order
            // however the display order changes.
            return sorted.OrderBy(x => x.ColumnID).ToList();
        }

        /// <summary>
        /// Merges a view's saved layout with its defaults and writes the result back to
        /// CustomColumns. A default column with a positive width is added when the user layout
        /// lacks that FieldName. A default with zero or negative width removes the matching user
        /// column. Example: defaults Name(120), Date(0) and user Name, Date, Place give Name and
        /// Place.
        /// </summary>
        public void UpdateColumnSettings(SubjEditorViewVM view)
        {
            // Both strings must deserialize. A null result makes the loop below throw, and
            // RefreshDisplay's catch reports that as a display error.
            MainGridSettings defColSettings = Serializer.Deserialize<MainGridSettings>(view.DefaultColumns) as MainGridSettings;
            // When nothing is saved yet, the user side is a second deserialization of the
            // defaults, so it is a separate object from defColSettings and editing it leaves the
            // defaults alone.
            MainGridSettings userColSettings = string.IsNullOrEmpty(view.CustomColumns)
                ? Serializer.Deserialize<MainGridSettings>(view.DefaultColumns) as MainGridSettings
                : Serializer.Deserialize<MainGridSettings>(view.CustomColumns) as MainGridSettings;

            foreach (MainGridColumnSettings defCol in defColSettings.Columns)
            {
                if (defCol.Width > 0)
                {
                    bool found = false;
                    // Columns are matched by FieldName, so a saved column keeps its own width,
                    // visibility and position even where the default differs.
                    foreach (MainGridColumnSettings userCol in userColSettings.Columns)
                    {
                        if (userCol.FieldName == defCol.FieldName)
                        {
                            found = true;
                            break;
                        }
                    }

                    if (!found)
                    {
                        userColSettings.AddColumn(defCol);
                    }
                }
                else
                {
                    foreach (MainGridColumnSettings userCol in userColSettings.Columns)
                    {
                        if (userCol.FieldName == defCol.FieldName)
                        {
                            // The break is required because removing from a List<T> inside its own
                            // foreach makes the next step of the enumerator throw. It also means
                            // at most one user column is removed for each default FieldName.
                            userColSettings.Columns.Remove(userCol);
                            break;
                        }
                    }
                }
            }

            // Renumbering after the merge gives added columns a place in the display order and
            // closes any gaps left by removed columns.
            userColSettings.Columns = CheckPositions(userColSettings.Columns);
            view.CustomColumns = Serializer.Serialize(userColSettings);
        }

        /// <summary>
        /// Captures a tab's current grid state into _ColSettings and into the view's CustomColumns.
        /// The grid combines the previously saved columns with its live layout, passing
        /// primaryWasPrevSet through unchanged. Tab types outside the list, such as Planning,
        /// return before anything changes.
        /// </summary>
        private void ExtractColumnDetails(SubjEditorViewVM view, bool primaryWasPrevSet)
        {
            InfoGridView tab = null;
            MainGridSettings prevSettings;

            // Every column-grid tab is handled the same way, so the cases share one body. The
            // default return also keeps prevSettings from being read while unassigned.
            switch (view.ViewTabType)
            {
                case EChildListTabType.Generic:
                case EChildListTabType.Censuses:
                case EChildListTabType.Directories:
                case EChildListTabType.Civil:
                case EChildListTabType.Religious:
                case EChildListTabType.Historical:
                case EChildListTabType.Land:
                case EChildListTabType.News:
                case EChildListTabType.Business:
                case EChildListTabType.Communications:
                case EChildListTabType.Images:
                case EChildListTabType.Events:
                case EChildListTabType.Family:
                case EChildListTabType.Groups:
                case EChildListTabType.Links:
                    tab = (InfoGridView)(object)view.TabContentControl;
                    prevSettings = Serializer.Deserialize<MainGridSettings>(view.CustomColumns) as MainGridSettings;
                    break;
                default:
                    return;
            }

            List<GridSortSettings> sorting = new List<GridSortSettings>();

            // A layout that fails to deserialize leaves an empty collection, so the grid builds
            // the settings from its current columns alone.
            if(ReferenceEquals(null, prevSettings))
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>();
            }
            else
            {
                _ColSettings = new ObservableCollection<MainGridColumnSettings>(prevSettings.Columns);
            }

            // Without a grid, _ColSettings stays a copy of the saved columns and sorting stays
            // empty.
            if (tab != null)
            {
                _ColSettings = tab.UpdateColumnSettingsFromCurrent(_ColSettings, primaryWasPrevSet);
                sorting = tab.UpdateCurrentSortSettings();
            }

            // The stored layout is rewritten only when columns were produced, so a null or empty
            // result from the grid does not erase the saved settings.
            if(_ColSettings != null && _ColSettings.Count > 0)
            {
                // The saved settings carry both the columns and the grid's current sort order,
                // which SetupGridColumns later applies through SetupGridSorting.
                MainGridSettings newSettings = new MainGridSettings()
                                               {
                                                   Columns = _ColSettings.ToList(),
                                                   SortDescriptions = sorting
                                               };

                view.CustomColumns = Serializer.Serialize(newSettings);
            }
        }
    }
}
