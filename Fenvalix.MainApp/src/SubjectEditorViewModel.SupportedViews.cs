/*
 * Turns a subject type into the editor's list of detail tabs and gives each tab what it needs to
 * show data. Besides its argument, SetupSupportedViews reads and writes shared state: the
 * SupportedViews list it refills, CurrentSubjectType for the binding step, SubjectDataModel for
 * custom column layouts and _DataService for template defaults. Entries are built by subjType,
 * bound by index under CurrentSubjectType, and given columns by their ViewTabType. The three steps
 * therefore agree only while each set's index layout and the two type values stay in step. The
 * bindings are created and stored on the entries here, and none is applied to a control in this
 * code.
 */
using System;
using System.Collections.Generic;
using System.Windows.Data;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public partial class SubjectEditorViewModel : FenvalixPanelViewModel, IInfoGridViewModel
    {
        /// <summary>
        /// Rebuilds SupportedViews, the ordered list of detail tabs for one subject type, in three
        /// passes. First it tears down and empties the old list. Then it adds one entry per tab for
        /// the type. Finally it binds each tab by position and attaches its column settings.
        /// Calling it again for another type replaces every tab and reuses none of the old panels.
        /// </summary>
        private void SetupSupportedViews(ESubjectType subjType)
        {
            // SupportedViews is null only on the first call. After that the same list instance is
            // kept.
            if (SupportedViews != null)
            {
                // Each old entry is torn down in a fixed order: the panel's Cleanup runs while
                // View still points at it, then the tab content is disposed, and only then is View
                // cleared. If View were cleared first, the Cleanup call would go through a null
                // reference and throw NullReferenceException.
                foreach (var supView in SupportedViews)
                {
                    ((IDetailsPanel)supView.View).Cleanup();
                    if (supView.TabContentControl != null && supView is IDisposable)
                        ((IDisposable)supView.TabContentControl).Dispose();

                    // Clearing the reference means the entry no longer keeps the old panel
                    // reachable.
                    supView.View = null;
                }
                // The existing list instance is emptied and refilled rather than replaced, so
                // anything already holding a reference to SupportedViews sees the new tabs.
                SupportedViews.Clear();
            }
            else
                SupportedViews = new List<SubjEditorViewVM>();

            // The order of the Add calls in each case sets each tab's position. The binding switch
            // below reads tabs by those positions, so an entry should be inserted, removed or
            // moved here only together with the matching block below.
            switch (subjType)
            {
                // Person and Ship share one tab set with fourteen entries. It is the only set with
                // the Associates tab at position 1 and the Links tab at position 12. Every later
                // document tab therefore sits one place further than in the Family, Group and
                // Place sets, which is why the binding switch has a separate case for these two
                // types. Position 13 is Research.
                case ESubjectType.Person:
                // Ship falls through to the Person label, so both types get the same fourteen
                // entries. Below, they also share the binding case that binds positions 0 to 12.
                case ESubjectType.Ship:
                    // Each entry gets its own new panel instance, even where several tabs use the
                    // same panel class, so no two tabs share a control.
                    SupportedViews.Add(new SubjEditorViewVM { View = new EventDetailsPanel(), ViewDisplay = "EventDetailsPanel", ViewType = typeof(EventDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Events,});
                    // Position 1. The Associates tab uses FamilyDetailsPanel and shows that class
                    // name in ViewDisplay, while its ViewTabType is Associates. The binding switch
                    // fills SupportedViews[1] with the Family paths, and the column loop gives it
                    // CustomFamilyColumns, so all three places treat this entry as the family
                    // list.
                    SupportedViews.Add(new SubjEditorViewVM { View = new FamilyDetailsPanel(), ViewDisplay = "FamilyDetailsPanel", ViewType = typeof(FamilyDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Associates,});
                    // Position 2, the Groups tab. In the thirteen-entry sets Groups sits at
                    // position 1, which is why the same Group paths appear at index 2 in the
                    // Person and Ship binding case and at index 1 in the others.
                    SupportedViews.Add(new SubjEditorViewVM { View = new GroupDetailsPanel(), ViewDisplay = "GroupDetailsPanel", ViewType = typeof(GroupDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Groups,});
                    // All document-type tabs use DocSubjectsPanel. Only ViewDisplay and
                    // ViewTabType tell them apart, and ViewTabType is what the column loop at the
                    // end matches on.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "GenericSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Generic,});
                    // Position 4, Censuses, bound below by SupportedViews[4] with the Census
                    // paths. Each of positions 3 to 10 here is one index higher than the same tab
                    // in the thirteen-entry sets. For example, Generic is 3 here and 2 there, and
                    // News is 10 here and 9 there.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CensusSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Censuses,});
                    // Position 5, Civil. In the Person and Ship binding case this index gets the
                    // TwoWay column binding. The Civil tab of the thirteen-entry sets, at index 4,
                    // keeps the default mode.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CivilSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Civil,});
                    // Position 6, Religious, bound below at SupportedViews[6] with the Religious
                    // paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ReligiousSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Religious,});
                    // Position 7, Directories. Its ViewDisplay says Directories, but the binding
                    // switch uses the DirReg property paths for SupportedViews[7], and the column
                    // loop maps the Directories tab type to CustomDirColumns.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "DirectoriesSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Directories,});
                    // Position 8, Images, bound below at SupportedViews[8] with the Image paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ImageSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Images,});
                    // Position 9, Land, bound below at SupportedViews[9] with the Land paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "LandSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Land,});
                    // Position 10, News. This set has no Business or Historical tab, so nothing
                    // sits between News and Communications, and the column loop's Business and
                    // Historical cases never run for Person or Ship.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "NewsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.News,});
                    // Position 11, Communications, the same index it has in every thirteen-entry
                    // set. The extra Associates entry at 1 is balanced by the missing Business or
                    // Historical entry at 10, so the Comms paths land at index 11 in all three
                    // binding cases.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CommsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Communications,});
                    // Position 12, Links, bound below with the Link paths at SupportedViews[12].
                    // It is the last index the binding switch touches, so the Research entry added
                    // next, at 13, lies beyond it.
                    SupportedViews.Add(new SubjEditorViewVM { View = new LinkDetailsPanel(), ViewDisplay = "LinkDetailsPanel", ViewType = typeof(LinkDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Links,});
                    // Research comes last in every tab set. It gets no items, selection or column
                    // bindings in the switch below, and the column loop has no case for it. Its
                    // entry therefore carries only what this initializer sets.
                    SupportedViews.Add(new SubjEditorViewVM { View = new ResearchTaskPanel(), ViewDisplay = "ResearchDetailsPanel", ViewType = typeof(ResearchTaskPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Planning,});
                    // The list now holds fourteen entries, at positions 0 to 13.
                    break;

                // Family, Group and Generic build the same thirteen tabs in the same order:
                // Events, Groups, eight document tabs from Generic through News, then Business,
                // Communications and Research. The binding switch handles all three in one shared
                // case, so adding or moving a tab in just one of these sets puts that case out of
                // step.
                // A business and an artifact take this set.
                case ESubjectType.Business:
                // Business and Artifact fall through to Family and get the same thirteen entries.
                // In the binding switch they also share Family's case, so their positions must
                // keep matching that case's indexes.
                case ESubjectType.Artifact:
                case ESubjectType.Family:
                    // Position 0, Events, which comes first in every non-empty set. Every entry in
                    // every set gets ViewModelType SubjectEditorViewModel and ViewListType
                    // SubjectPanel. Only View, ViewType, ViewDisplay and ViewTabType differ from
                    // one entry to the next.
                    SupportedViews.Add(new SubjEditorViewVM { View = new EventDetailsPanel(), ViewDisplay = "EventDetailsPanel", ViewType = typeof(EventDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Events,});
                    // Position 1, Groups, bound below at SupportedViews[1] with the Group paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new GroupDetailsPanel(), ViewDisplay = "GroupDetailsPanel", ViewType = typeof(GroupDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Groups,});
                    // Position 2, Generic. From here to News at position 9, each document tab sits
                    // one index lower than in the Person and Ship set, which has Associates at 1.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "GenericSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Generic,});
                    // Position 3, Censuses, matched by SupportedViews[3] in the shared binding
                    // case.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CensusSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Censuses,});
                    // Position 4, Civil, matched by SupportedViews[4], whose column binding keeps
                    // the default mode.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CivilSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Civil,});
                    // Position 5, Religious, matched by SupportedViews[5].
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ReligiousSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Religious,});
                    // Position 6, Directories, matched by SupportedViews[6] with the DirReg paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "DirectoriesSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Directories,});
                    // Position 7, Images, matched by SupportedViews[7].
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ImageSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Images,});
                    // Position 8, Land, matched by SupportedViews[8].
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "LandSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Land,});
                    // Position 9, News, the last position this set has in common with the Place
                    // set before the two differ.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "NewsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.News,});
                    // Position 10, Business. This entry is what sets this list apart from the
                    // Place list, which puts Historical here. The shared binding case binds index
                    // 10 with the Business paths, and the column loop gives it the business
                    // template defaults.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "BusinessSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Business,});
                    // Position 11, Communications, bound at index 11 as in every other set.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CommsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Communications,});
                    // Position 12, Research. The shared binding case stops at index 11, so this
                    // entry keeps no bindings.
                    SupportedViews.Add(new SubjEditorViewVM { View = new ResearchTaskPanel(), ViewDisplay = "ResearchDetailsPanel", ViewType = typeof(ResearchTaskPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Planning,});
                    // The list now holds thirteen entries, at positions 0 to 12.
                    break;

                // Group repeats the Family list entry by entry instead of sharing its case label.
                // A change to the Family list has to be made here as well, because both types go
                // through the same binding case below, and that case reads positions 0 to 11 by
                // index.
                case ESubjectType.Group:
                    SupportedViews.Add(new SubjEditorViewVM { View = new EventDetailsPanel(), ViewDisplay = "EventDetailsPanel", ViewType = typeof(EventDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Events,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new GroupDetailsPanel(), ViewDisplay = "GroupDetailsPanel", ViewType = typeof(GroupDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Groups,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "GenericSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Generic,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CensusSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Censuses,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CivilSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Civil,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ReligiousSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Religious,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "DirectoriesSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Directories,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ImageSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Images,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "LandSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Land,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "NewsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.News,});
                    // Position 10 is Business here too, as in the Family set. The shared binding
                    // case puts the Business paths on this index for Group.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "BusinessSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Business,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CommsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Communications,});
                    // Position 12, Research, which is left unbound as in the Family set.
                    SupportedViews.Add(new SubjEditorViewVM { View = new ResearchTaskPanel(), ViewDisplay = "ResearchDetailsPanel", ViewType = typeof(ResearchTaskPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Planning,});
                    break;

                // Place matches the Family set position for position, except that position 10 is
                // Historical instead of Business. That one difference is why Place needs its own
                // binding case.
                // A building (Real Estate) takes this set, whose Historical tab suits it.
                case ESubjectType.Building:
                // Building falls through to Place, so both types get the same thirteen entries.
                // They also share one binding case, which puts the Historical paths at index 10.
                case ESubjectType.Place:
                    // Position 0, Events. Positions 0 to 9 hold the same tabs in the same order as
                    // the Family set, so the Place binding case repeats the Family case's paths
                    // for indexes 0 to 9 and 11.
                    SupportedViews.Add(new SubjEditorViewVM { View = new EventDetailsPanel(), ViewDisplay = "EventDetailsPanel", ViewType = typeof(EventDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Events,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new GroupDetailsPanel(), ViewDisplay = "GroupDetailsPanel", ViewType = typeof(GroupDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Groups,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "GenericSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Generic,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CensusSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Censuses,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CivilSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Civil,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ReligiousSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Religious,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "DirectoriesSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Directories,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ImageSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Images,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "LandSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Land,});
                    // Position 9, News. This is the last position before this set differs from the
                    // Family set.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "NewsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.News,});
                    // Position 10, Historical. It is the only Historical entry in any set, and the
                    // Place binding case binds SupportedViews[10] with the Historical paths. In
                    // the Family case the same index gets the Business paths.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "HistoricalSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Historical,});
                    // Position 11, Communications, bound with the Comms paths as in every other
                    // set.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CommsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Communications,});
                    // Position 12, Research, left unbound like Research in the Family set.
                    SupportedViews.Add(new SubjEditorViewVM { View = new ResearchTaskPanel(), ViewDisplay = "ResearchDetailsPanel", ViewType = typeof(ResearchTaskPanel), ViewModelType = typeof(SubjectEditorViewModel),
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Planning,});
                    break;

                // Links builds no tabs, so the list stays empty. The binding switch then does
                // nothing for it, and the column loop has nothing to visit.
                case ESubjectType.Links:
                    // The teardown above has already run whatever the previous subject type was,
                    // so this break leaves an empty list rather than the previous type's tabs.
                    break;

                // Generic also repeats the Family list entry by entry and shares Family's binding
                // case. The same rule applies here: any change must keep positions 0 to 11 in
                // Family's order.
                case ESubjectType.Generic:
                    SupportedViews.Add(new SubjEditorViewVM { View = new EventDetailsPanel(), ViewDisplay = "EventDetailsPanel", ViewType = typeof(EventDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Events,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new GroupDetailsPanel(), ViewDisplay = "GroupDetailsPanel", ViewType = typeof(GroupDetailsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Groups,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "GenericSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Generic,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CensusSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Censuses,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CivilSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Civil,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ReligiousSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Religious,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "DirectoriesSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Directories,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "ImageSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Images,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "LandSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Land,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "NewsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.News,});
                    // Position 10, Business, matched by index 10 of the shared binding case.
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "BusinessSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Business,});
                    SupportedViews.Add(new SubjEditorViewVM { View = new DocSubjectsPanel(), ViewDisplay = "CommsSubjectsPanel", ViewType = typeof(DocSubjectsPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Communications,});
                    // Position 12, Research, which the shared binding case leaves unbound.
                    SupportedViews.Add(new SubjEditorViewVM { View = new ResearchTaskPanel(), ViewDisplay = "ResearchDetailsPanel", ViewType = typeof(ResearchTaskPanel), ViewModelType = typeof(SubjectEditorViewModel), 
                        ViewListType = EListControlTypes.SubjectPanel, ViewTabType = EChildListTabType.Planning,});
                    break;

                // Any other subject type also leaves the list empty.
                default:
                    // The list was still emptied above, so a subject type missing from this switch
                    // shows no tabs at all and raises no exception here.
                    break;
            }

            // The indexes below pick tabs by position, so each case here must list tabs in the
            // same order the first switch added them for that subject type. The first switch is
            // keyed on subjType and this one on CurrentSubjectType. The positions line up only
            // when both name the same type. If a case here expects more entries than were built,
            // for example index 12 against a list built for Links, the indexer throws
            // ArgumentOutOfRangeException.
            switch (CurrentSubjectType)
            {
                // A worked mismatch: with subjType Family and CurrentSubjectType Person, the list
                // has thirteen entries, so this case reaches index 12 without error. It puts the
                // Family paths on the Groups panel at 1, the Group paths on the Generic panel at
                // 2, and the Link paths on the Research panel at 12.
                case ESubjectType.Person:
                case ESubjectType.Ship:
                    // Event
                    SupportedViews[0].ItemsBinding = new Binding("EventListItems");
                    // UpdateSourceTrigger only governs writes from a target back to its source.
                    // ItemsBinding keeps the default Mode, so whether this setting has any effect
                    // depends on the default mode of the property the binding is later set on.
                    SupportedViews[0].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Selection is two-way. A row picked in the tab is written back to
                    // SelectedEventItem on the source, and setting that property from code moves
                    // the tab's selection.
                    SupportedViews[0].SelectionsBinding = new Binding("SelectedEventItem");
                    // Mode and UpdateSourceTrigger are set right after each Binding is created.
                    // WPF refuses changes to a Binding once a target has used it, throwing
                    // InvalidOperationException, so these settings cannot be moved to after the
                    // entry's binding is applied.
                    SupportedViews[0].SelectionsBinding.Mode = BindingMode.TwoWay;
                    // With PropertyChanged, the selected item is written to the source as soon as
                    // the selection changes, rather than when the control loses focus or on an
                    // explicit update.
                    SupportedViews[0].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Most tabs follow one naming pattern for their three paths: a ListItems
                    // property, a Selected...Item property and a ColumnSettings property. WPF
                    // resolves each one by name against the binding's source when the binding is
                    // applied.
                    SupportedViews[0].ColumnsBinding = new Binding("EventColumnSettings");
                    SupportedViews[0].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Family
                    SupportedViews[1].ItemsBinding = new Binding("FamilyListItems");
                    // Index 1 takes the Family paths, which only this case uses. The
                    // thirteen-entry cases have no Associates tab and bind Groups at this index.
                    SupportedViews[1].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].SelectionsBinding = new Binding("SelectedFamilyItem");
                    SupportedViews[1].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[1].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].ColumnsBinding = new Binding("FamilyColumnSettings");
                    SupportedViews[1].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Group
                    SupportedViews[2].ItemsBinding = new Binding("GroupListItems");
                    // Index 2 is Groups here. From this block through News at index 10, each tab's
                    // paths sit one index higher than in the two thirteen-entry cases below.
                    SupportedViews[2].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].SelectionsBinding = new Binding("SelectedGroupItem");
                    SupportedViews[2].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[2].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].ColumnsBinding = new Binding("GroupColumnSettings");
                    SupportedViews[2].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Generic
                    SupportedViews[3].ItemsBinding = new Binding("GenericListItems");
                    SupportedViews[3].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].SelectionsBinding = new Binding("SelectedGenericItem");
                    SupportedViews[3].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[3].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].ColumnsBinding = new Binding("GenericColumnSettings");
                    SupportedViews[3].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Census
                    SupportedViews[4].ItemsBinding = new Binding("CensusListItems");
                    SupportedViews[4].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].SelectionsBinding = new Binding("SelectedCensusItem");
                    SupportedViews[4].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[4].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].ColumnsBinding = new Binding("CensusColumnSettings");
                    SupportedViews[4].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Civil
                    SupportedViews[5].ItemsBinding = new Binding("CivilListItems");
                    SupportedViews[5].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].SelectionsBinding = new Binding("SelectedCivilItem");
                    SupportedViews[5].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[5].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].ColumnsBinding = new Binding("CivilColumnSettings");
                    // This is the only ColumnsBinding given an explicit TwoWay mode. Every other
                    // ColumnsBinding keeps the default mode of the property it targets.
                    SupportedViews[5].ColumnsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[5].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Religious
                    SupportedViews[6].ItemsBinding = new Binding("ReligiousListItems");
                    SupportedViews[6].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].SelectionsBinding = new Binding("SelectedReligiousItem");
                    SupportedViews[6].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[6].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].ColumnsBinding = new Binding("ReligiousColumnSettings");
                    SupportedViews[6].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Dir recs
                    SupportedViews[7].ItemsBinding = new Binding("DirRegListItems");
                    // Binding paths are plain strings, checked only when the binding is applied.
                    // The Directories tab uses DirReg names. A path that names no property on the
                    // source does not throw; it leaves the tab without data, and WPF reports a
                    // binding error in the debug output.
                    SupportedViews[7].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].SelectionsBinding = new Binding("SelectedDirRegItem");
                    SupportedViews[7].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[7].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].ColumnsBinding = new Binding("DirRegColumnSettings");
                    SupportedViews[7].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Image
                    SupportedViews[8].ItemsBinding = new Binding("ImageListItems");
                    SupportedViews[8].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].SelectionsBinding = new Binding("SelectedImageItem");
                    SupportedViews[8].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[8].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].ColumnsBinding = new Binding("ImageColumnSettings");
                    SupportedViews[8].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Land
                    SupportedViews[9].ItemsBinding = new Binding("LandListItems");
                    SupportedViews[9].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[9].SelectionsBinding = new Binding("SelectedLandItem");
                    SupportedViews[9].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[9].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[9].ColumnsBinding = new Binding("LandColumnSettings");
                    SupportedViews[9].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // News
                    SupportedViews[10].ItemsBinding = new Binding("NewsListItems");
                    SupportedViews[10].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[10].SelectionsBinding = new Binding("SelectedNewsItem");
                    SupportedViews[10].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[10].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

                    SupportedViews[10].ColumnsBinding = new Binding("NewsColumnSettings");
                    SupportedViews[10].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Comms
                    SupportedViews[11].ItemsBinding = new Binding("CommsListItems");
                    // Communications sits at index 11, the only index that every non-empty set
                    // uses for the same tab.
                    SupportedViews[11].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].SelectionsBinding = new Binding("SelectedCommsItem");
                    SupportedViews[11].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[11].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].ColumnsBinding = new Binding("CommsColumnSettings");
                    SupportedViews[11].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

                    // Links
                    SupportedViews[12].ItemsBinding = new Binding("LinkListItems");
                    // Index 12 is Links only in the fourteen-entry Person and Ship list. In any
                    // thirteen-entry list the same index holds Research.
                    SupportedViews[12].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[12].SelectionsBinding = new Binding("SelectedLinkItem");
                    SupportedViews[12].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[12].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[12].ColumnsBinding = new Binding("LinkColumnSettings");
                    SupportedViews[12].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Index 13, Research, gets no bindings, so this case binds thirteen of the
                    // fourteen entries.
                    break;

                // These three types are the ones the first switch builds identically. Positions 0
                // to 11 here match that list, and position 12, Research, is left unbound.
                case ESubjectType.Business:
                // Group and Generic join Business, Artifact and Family here, even though the first
                // switch builds their lists in separate cases. This sharing holds only while all
                // five lists keep Business at 10 and Communications at 11.
                case ESubjectType.Artifact:
                case ESubjectType.Family:
                case ESubjectType.Group:
                case ESubjectType.Generic:
                    // Event
                    SupportedViews[0].ItemsBinding = new Binding("EventListItems");
                    // Index 0 binds the same Event paths as index 0 in the Person and Ship case,
                    // since Events leads every set.
                    SupportedViews[0].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[0].SelectionsBinding = new Binding("SelectedEventItem");
                    SupportedViews[0].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[0].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[0].ColumnsBinding = new Binding("EventColumnSettings");
                    SupportedViews[0].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Group
                    SupportedViews[1].ItemsBinding = new Binding("GroupListItems");
                    // Index 1 is Groups here, bound with the Group paths that the Person and Ship
                    // case puts at index 2.
                    SupportedViews[1].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].SelectionsBinding = new Binding("SelectedGroupItem");
                    SupportedViews[1].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[1].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].ColumnsBinding = new Binding("GroupColumnSettings");
                    SupportedViews[1].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Generic
                    SupportedViews[2].ItemsBinding = new Binding("GenericListItems");
                    // The Generic paths sit at index 2 here and at index 3 in the Person and Ship
                    // case.
                    SupportedViews[2].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].SelectionsBinding = new Binding("SelectedGenericItem");
                    SupportedViews[2].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[2].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].ColumnsBinding = new Binding("GenericColumnSettings");
                    SupportedViews[2].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Census
                    SupportedViews[3].ItemsBinding = new Binding("CensusListItems");
                    SupportedViews[3].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].SelectionsBinding = new Binding("SelectedCensusItem");
                    SupportedViews[3].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[3].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].ColumnsBinding = new Binding("CensusColumnSettings");
                    SupportedViews[3].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Civil
                    SupportedViews[4].ItemsBinding = new Binding("CivilListItems");
                    SupportedViews[4].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].SelectionsBinding = new Binding("SelectedCivilItem");
                    SupportedViews[4].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[4].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].ColumnsBinding = new Binding("CivilColumnSettings");
                    SupportedViews[4].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Religious
                    SupportedViews[5].ItemsBinding = new Binding("ReligiousListItems");
                    SupportedViews[5].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].SelectionsBinding = new Binding("SelectedReligiousItem");
                    SupportedViews[5].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[5].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].ColumnsBinding = new Binding("ReligiousColumnSettings");
                    SupportedViews[5].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Dir recs
                    SupportedViews[6].ItemsBinding = new Binding("DirRegListItems");
                    SupportedViews[6].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].SelectionsBinding = new Binding("SelectedDirRegItem");
                    SupportedViews[6].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[6].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].ColumnsBinding = new Binding("DirRegColumnSettings");
                    SupportedViews[6].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Image
                    SupportedViews[7].ItemsBinding = new Binding("ImageListItems");
                    SupportedViews[7].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].SelectionsBinding = new Binding("SelectedImageItem");
                    SupportedViews[7].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[7].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].ColumnsBinding = new Binding("ImageColumnSettings");
                    SupportedViews[7].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Land
                    SupportedViews[8].ItemsBinding = new Binding("LandListItems");
                    SupportedViews[8].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].SelectionsBinding = new Binding("SelectedLandItem");
                    SupportedViews[8].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[8].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].ColumnsBinding = new Binding("LandColumnSettings");
                    SupportedViews[8].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // News
                    SupportedViews[9].ItemsBinding = new Binding("NewsListItems");
                    SupportedViews[9].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[9].SelectionsBinding = new Binding("SelectedNewsItem");
                    SupportedViews[9].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[9].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;

                    SupportedViews[9].ColumnsBinding = new Binding("NewsColumnSettings");
                    SupportedViews[9].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Business
                    SupportedViews[10].ItemsBinding = new Binding("BusinessListItems");
                    // Index 10 takes the Business paths, which no other case binds. The Place case
                    // puts the Historical paths at this same index.
                    SupportedViews[10].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[10].SelectionsBinding = new Binding("SelectedBusinessItem");
                    SupportedViews[10].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[10].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[10].ColumnsBinding = new Binding("BusinessColumnSettings");
                    SupportedViews[10].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Comms
                    SupportedViews[11].ItemsBinding = new Binding("CommsListItems");
                    // The Comms paths sit at index 11, the same index as in the Person and Ship
                    // case.
                    SupportedViews[11].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].SelectionsBinding = new Binding("SelectedCommsItem");
                    SupportedViews[11].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[11].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].ColumnsBinding = new Binding("CommsColumnSettings");
                    SupportedViews[11].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Index 12, Research, is left untouched, so twelve of the thirteen entries are
                    // bound.
                    break;

                // Same layout as the case above, except position 10.
                case ESubjectType.Building:
                // Building joins Place here, matching the first switch, where Building falls
                // through to Place's list.
                case ESubjectType.Place:
                    // Event
                    SupportedViews[0].ItemsBinding = new Binding("EventListItems");
                    // Indexes 0 to 9 and 11 use the same paths as the Business and Family case.
                    // Only index 10 differs.
                    SupportedViews[0].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[0].SelectionsBinding = new Binding("SelectedEventItem");
                    SupportedViews[0].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[0].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[0].ColumnsBinding = new Binding("EventColumnSettings");
                    SupportedViews[0].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Group
                    SupportedViews[1].ItemsBinding = new Binding("GroupListItems");
                    SupportedViews[1].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].SelectionsBinding = new Binding("SelectedGroupItem");
                    SupportedViews[1].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[1].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[1].ColumnsBinding = new Binding("GroupColumnSettings");
                    SupportedViews[1].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Generic
                    SupportedViews[2].ItemsBinding = new Binding("GenericListItems");
                    SupportedViews[2].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].SelectionsBinding = new Binding("SelectedGenericItem");
                    SupportedViews[2].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[2].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[2].ColumnsBinding = new Binding("GenericColumnSettings");
                    SupportedViews[2].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Census
                    SupportedViews[3].ItemsBinding = new Binding("CensusListItems");
                    SupportedViews[3].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].SelectionsBinding = new Binding("SelectedCensusItem");
                    SupportedViews[3].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[3].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[3].ColumnsBinding = new Binding("CensusColumnSettings");
                    SupportedViews[3].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Civil
                    SupportedViews[4].ItemsBinding = new Binding("CivilListItems");
                    SupportedViews[4].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].SelectionsBinding = new Binding("SelectedCivilItem");
                    SupportedViews[4].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[4].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[4].ColumnsBinding = new Binding("CivilColumnSettings");
                    SupportedViews[4].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Religious
                    SupportedViews[5].ItemsBinding = new Binding("ReligiousListItems");
                    SupportedViews[5].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].SelectionsBinding = new Binding("SelectedReligiousItem");
                    SupportedViews[5].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[5].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[5].ColumnsBinding = new Binding("ReligiousColumnSettings");
                    SupportedViews[5].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Dir recs
                    SupportedViews[6].ItemsBinding = new Binding("DirRegListItems");
                    SupportedViews[6].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].SelectionsBinding = new Binding("SelectedDirRegItem");
                    SupportedViews[6].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[6].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[6].ColumnsBinding = new Binding("DirRegColumnSettings");
                    SupportedViews[6].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Image
                    SupportedViews[7].ItemsBinding = new Binding("ImageListItems");
                    SupportedViews[7].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].SelectionsBinding = new Binding("SelectedImageItem");
                    SupportedViews[7].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[7].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[7].ColumnsBinding = new Binding("ImageColumnSettings");
                    SupportedViews[7].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Land
                    SupportedViews[8].ItemsBinding = new Binding("LandListItems");
                    SupportedViews[8].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].SelectionsBinding = new Binding("SelectedLandItem");
                    SupportedViews[8].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[8].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[8].ColumnsBinding = new Binding("LandColumnSettings");
                    SupportedViews[8].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // News
                    SupportedViews[9].ItemsBinding = new Binding("NewsListItems");
                    SupportedViews[9].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[9].SelectionsBinding = new Binding("SelectedNewsItem");
                    SupportedViews[9].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[9].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    
                    SupportedViews[9].ColumnsBinding = new Binding("NewsColumnSettings");
                    SupportedViews[9].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Hist
                    SupportedViews[10].ItemsBinding = new Binding("HistoricalListItems");
                    // Index 10 binds the Historical tab. Its three paths do not share one prefix
                    // (HistoricalListItems, SelectedHistItem, HistColumnSettings), and each must
                    // match the source property name exactly as written.
                    SupportedViews[10].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[10].SelectionsBinding = new Binding("SelectedHistItem");
                    SupportedViews[10].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[10].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[10].ColumnsBinding = new Binding("HistColumnSettings");
                    SupportedViews[10].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Comms
                    SupportedViews[11].ItemsBinding = new Binding("CommsListItems");
                    // The Comms paths at index 11, as in the other two cases.
                    SupportedViews[11].ItemsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].SelectionsBinding = new Binding("SelectedCommsItem");
                    SupportedViews[11].SelectionsBinding.Mode = BindingMode.TwoWay;
                    SupportedViews[11].SelectionsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    SupportedViews[11].ColumnsBinding = new Binding("CommsColumnSettings");
                    SupportedViews[11].ColumnsBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
                    // Index 12, Research, stays unbound, as in the Family case.
                    break;

                // Nothing to bind, because Links built no entries. A subject type with no case
                // here also leaves every tab unbound.
                case ESubjectType.Links:
                    // No entries were built for Links, so any index here would throw
                    // ArgumentOutOfRangeException. This case must stay empty.
                    break;
            }

            // This is here because we kept having problems with the columns being reset to defaults in some random ways
            foreach(var supView in SupportedViews)
            {
                // Runs after the bindings, for every subject type. It matches on each entry's
                // ViewTabType rather than its position, so it stays correct however the tab order
                // changes. Each tab gets the subject's custom column layout plus a default layout.
                // Tab types with no case here, such as Research, are left untouched.
                switch (supView.ViewTabType)
                {
                    // Every document tab type except Business and Historical occurs in all three
                    // non-empty sets, so those cases run for every subject type that builds tabs.
                    // Each tab type occurs at most once per set, so each case runs at most once
                    // per rebuild.
                    case EChildListTabType.Censuses:
                        // Document tabs take their default layout from the data service, passing a
                        // fixed number per tab type. Each number appears in exactly one case. A
                        // copied case that keeps the old number gives two tab types the same
                        // defaults.
                        supView.CustomColumns = SubjectDataModel.CustomCensusColumns;
                        // This runs on every rebuild, so the data service is asked for these
                        // defaults each time the method is called.
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.CENSUS_LINKS);
                        break;
                    // The Directories tab takes CustomDirColumns and the directory template
                    // defaults, while the binding switch uses the DirReg paths for the same tab.
                    // All of these names refer to this one tab type.
                    case EChildListTabType.Directories:
                        supView.CustomColumns = SubjectDataModel.CustomDirColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.DIRECTORY_LINKS);
                        break;
                    // The Generic tab is at position 3 in the Person set and at 2 elsewhere.
                    // Because this loop matches on tab type, that difference has no effect here.
                    case EChildListTabType.Generic:
                        supView.CustomColumns = SubjectDataModel.CustomGenericColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.GENERIC_LINKS);
                        break;
                    // Communications is at position 11 in every non-empty set, but like the other
                    // cases it is found by tab type, not position.
                    case EChildListTabType.Communications:
                        supView.CustomColumns = SubjectDataModel.CustomCommunicationColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.COMMS_LINKS);
                        break;
                    // Civil gets its layouts here whatever mode its ColumnsBinding was given
                    // above.
                    case EChildListTabType.Civil:
                        supView.CustomColumns = SubjectDataModel.CustomCivilColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.CIVIL_LINKS);
                        break;
                    case EChildListTabType.Religious:
                        supView.CustomColumns = SubjectDataModel.CustomReligiousColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.RELIGIOUS_LINKS);
                        break;
                    case EChildListTabType.Land:
                        supView.CustomColumns = SubjectDataModel.CustomLandColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.LAND_LINKS);
                        break;
                    case EChildListTabType.News:
                        supView.CustomColumns = SubjectDataModel.CustomNewsColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.NEWS_LINKS);
                        break;
                    // Business tabs exist only in the Family, Group and Generic sets, so this case
                    // runs only for those types.
                    case EChildListTabType.Business:
                        supView.CustomColumns = SubjectDataModel.CustomBusinessColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.BUSINESS_LINKS);
                        break;
                    // Only the Place set has a Historical tab, so this case runs only when Place
                    // was built.
                    case EChildListTabType.Historical:
                        supView.CustomColumns = SubjectDataModel.CustomHistColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.HIST_LINKS);
                        break;
                    // Case order in a C# switch has no effect on which case runs, so the cases in
                    // this loop can be reordered freely, unlike the Add calls above.
                    case EChildListTabType.Images:
                        supView.CustomColumns = SubjectDataModel.CustomImageColumns;
                        supView.DefaultColumns = _DataService.GetTemplateGroupDefaultColumns(Constants.IMAGE_LINKS);
                        break;
                    // Events, Associates, Groups and Links fetch no template from the data
                    // service. Their default layout is built in code from the entry and serialized
                    // before being stored in DefaultColumns.
                    case EChildListTabType.Events:
                        // Events is at position 0 in every non-empty set, so this case runs once
                        // for every subject type that builds tabs.
                        supView.CustomColumns = SubjectDataModel.CustomEventColumns;
                        // GetDefaultColumnSettings receives the whole entry, so the entry's fields
                        // must already be set. The initializers in the first switch set them
                        // before this loop runs.
                        supView.DefaultColumns = Serializer.Serialize(GetDefaultColumnSettings(supView));
                        break;
                    case EChildListTabType.Associates:
                        // The Associates tab takes the family custom columns. It exists only in
                        // the Person and Ship set.
                        supView.CustomColumns = SubjectDataModel.CustomFamilyColumns;
                        // This is the same GetDefaultColumnSettings call used for Events, Groups
                        // and Links. The entry passed in is the only thing that differs between
                        // the four calls.
                        supView.DefaultColumns = Serializer.Serialize(GetDefaultColumnSettings(supView));
                        break;
                    case EChildListTabType.Groups:
                        // Groups is at position 2 in the Person set and at 1 in the others. The
                        // CustomGroupColumns assignment is the same in both.
                        supView.CustomColumns = SubjectDataModel.CustomGroupColumns;
                        supView.DefaultColumns = Serializer.Serialize(GetDefaultColumnSettings(supView));
                        break;
                    // The Links tab exists only in the Person and Ship set.
                    case EChildListTabType.Links:
                        // Only Person and Ship reach this case. Links here is the tab type, which
                        // has nothing to do with the Links subject type, and that subject type
                        // builds no entries at all.
                        supView.CustomColumns = SubjectDataModel.CustomLinkColumns;
                        supView.DefaultColumns = Serializer.Serialize(GetDefaultColumnSettings(supView));
                        break;
                }
            }
        }
    }
}
