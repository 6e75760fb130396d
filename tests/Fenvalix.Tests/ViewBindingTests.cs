/*
 * Checks, as xUnit tests, that the main app's XAML views agree with their view models and with
 * ViewModelLocator, and that a SimpleIoc can build what the locator registers. SourceFolder finds
 * the app's src tree, and XamlFiles and Xaml read views from it. Regular expressions and LINQ to
 * XML then pull out locator names, binding paths, commands and named controls. The Views table
 * states the expected view model and bound members of every view, with GivenDataContext and
 * NothingToBind as its exceptions. LocatorOnNewDatabase replays the locator's registrations into a
 * new container, puts a prepared IConfigService into it and creates a database in a per-test temp
 * folder. The data field links that database to Dispose, which closes its connection, and
 * Messenger.Default is replaced at the start and end of each test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Windows.Input;
using System.Xml.Linq;
using CommonServiceLocator;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using TemplateEditor = Fenvalix.MainApp.TemplateEditor;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The program's views (008) joined to their view models: the XAML files, read from the source
    /// tree, against ViewModelLocator and the view models; and SimpleIoc building what
    /// ViewModelLocator registers, on a file made by CreateNewDatabase.
    /// </summary>
    [Collection("DataAccess")]
    public class ViewBindingTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so each test gets its own
        /// folder. The "N" format gives 32 hex digits with no dashes, which keeps the folder name
        /// free of separators.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-views-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Set only by LocatorOnNewDatabase, so it stays null in the tests that only read XAML;
        /// Dispose relies on the null-conditional chain for that case.
        /// </summary>
        IDataService data;

        /// <summary>
        /// Runs before each test, so the folder exists before a config file or database is written
        /// into it.
        /// </summary>
        public ViewBindingTests()
        {
            // CreateDirectory does nothing if the folder already exists; with a fresh GUID it is
            // always new.
            Directory.CreateDirectory(dir);
            // A new Messenger drops any recipients registered by view models of earlier tests, so
            // a message sent in this test reaches only objects built here.
            Messenger.Default = new Messenger();
        }

        /// <summary>
        /// Called by xUnit after each test. It closes only the SQLite connection, so the temp
        /// database file can be deleted afterwards.
        /// </summary>
        public void Dispose()
        {
            // CloseFenvalixDatabase pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            data?.GetDataAccess()?.GetSQLiteConnection()?.Dispose();
            // Replaced again so recipients registered by this test's view models do not outlive it
            // and receive messages from tests in other classes.
            Messenger.Default = new Messenger();
            // Deletes recursively. An IOException, such as a file still held open, is swallowed so
            // cleanup cannot fail a test that already passed; the folder then stays in the temp
            // path.
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        /// <summary>
        /// 008's source folder: above this file as the compiler saw it, else above the test output
        /// or the working folder.
        /// </summary>
        static string SourceFolder([CallerFilePath] string thisFile = "")
        {
            // Tries three starting folders in turn: the folder of this source file as
            // CallerFilePath recorded it at compile time, the test output folder and the working
            // folder. From each it climbs through the parent folders until one holds
            // Fenvalix.MainApp/src/MainWindow.xaml. An empty start is skipped. For example,
            // thisFile /repo/tests/Fenvalix.Tests/ViewBindingTests.cs climbs
            // /repo/tests/Fenvalix.Tests, then /repo/tests, then /repo, and returns
            // /repo/Fenvalix.MainApp/src if MainWindow.xaml is under it.
            foreach (string start in new[] { Path.GetDirectoryName(thisFile), AppDomain.CurrentDomain.BaseDirectory, Directory.GetCurrentDirectory() })
                for (var d = string.IsNullOrEmpty(start) ? null : new DirectoryInfo(start); d != null; d = d.Parent)
                    if (File.Exists(Path.Combine(d.FullName, "Fenvalix.MainApp", "src", "MainWindow.xaml")))
                        return Path.Combine(d.FullName, "Fenvalix.MainApp", "src");
            // Reached only when none of the three climbs finds the marker file, so tests fail
            // loudly instead of checking an empty set of views.
            throw new DirectoryNotFoundException("Fenvalix.MainApp/src");
        }

        /// <summary>
        /// Includes every .xaml file in every subfolder, resource dictionaries and the Application
        /// file among them. EveryViewGetsItsViewModelAndBindsWhatItsRowNames removes those two
        /// kinds itself.
        /// </summary>
        static IEnumerable<string> XamlFiles() => Directory.GetFiles(SourceFolder(), "*.xaml", SearchOption.AllDirectories);

        /// <summary>
        /// A view name is its path under src without the extension, with forward slashes for
        /// subfolders (for example "TemplateEditor/NewsView"), which Path.Combine accepts.
        /// SourceFolder's climb and the file read are repeated on every call, and a missing file
        /// throws FileNotFoundException.
        /// </summary>
        internal static string Xaml(string view) => File.ReadAllText(Path.Combine(SourceFolder(), view + ".xaml"));

        /// <summary>
        /// The XAML language namespace, which x:Name, x:Key and x:Class attributes use; LINQ to XML
        /// needs it to find them.
        /// </summary>
        internal static readonly XNamespace X = "http://schemas.microsoft.com/winfx/2006/xaml";

        /// <summary>The element of a view (008's XAML, by its x:Name) that a job test works.</summary>
        internal static XElement Element(string view, string name) => XDocument.Parse(Xaml(view)).Descendants().Single(e => (string)e.Attribute(X + "Name") == name);

        /// <summary>The path an element's attribute is bound to, {Binding Path, ...}.</summary>
        internal static string Bound(XElement element, string attribute)
        {
            // A missing attribute becomes "", which fails the match. Only a binding that opens the
            // attribute counts. "Path=" is optional, and the captured path runs over word
            // characters and dots up to the first comma, space or brace. For example, "{Binding
            // Path=Template.TITLE, Mode=TwoWay}" gives "Template.TITLE", while "{Binding}" has no
            // space after Binding and fails.
            Match binding = Regex.Match((string)element.Attribute(attribute) ?? "", @"^\{Binding (?:Path=)?([\w.]+)");
            // The failure message names the element by its x:Name, so a run shows which control
            // lacks the binding.
            Assert.True(binding.Success, element.Attribute(X + "Name")?.Value + " binds no " + attribute);
            // Group 1 is the dotted path without "Path=" or any later settings.
            return binding.Groups[1].Value;
        }

        /// <summary>
        /// A radio button's IsChecked binding through a converter of the shared dictionary
        /// (Converters.xaml): the member of the view model it binds, the converter and its parameter.
        /// </summary>
        internal static (PropertyInfo Bound, System.Windows.Data.IValueConverter Converter, string Parameter) Choice(string view, string button, Type model)
        {
            // Element uses Single, so the view must hold exactly one element with that x:Name;
            // none or several throw.
            XElement radio = Element(view, button);
            // Expects the exact text "Converter={StaticResource key}, ConverterParameter=word}",
            // with that spacing and order. Group 1 is the resource key and group 2 the parameter,
            // which is taken as plain text.
            Match binding = Regex.Match((string)radio.Attribute("IsChecked"), @"Converter=\{StaticResource (\w+)\}, ConverterParameter=(\w+)\}");
            // Searches only the direct children of Converters.xaml's root for the one whose x:Key
            // equals the captured key. That element's local name is taken as the converter's class
            // name, so the key and the class name can differ.
            string converter = XDocument.Parse(Xaml("Resources/XamlResources/Converters")).Root.Elements().Single(e => (string)e.Attribute(X + "Key") == binding.Groups[1].Value).Name.LocalName;
            // The converter class is looked up in the view model's assembly under the
            // Fenvalix.MainApp namespace and built with its parameterless constructor. The
            // property is found from the path that opens the IsChecked binding, so a test can call
            // the converter with the parameter and compare the result to the property's value.
            return (model.GetProperty(Bound(radio, "IsChecked")), (System.Windows.Data.IValueConverter)Activator.CreateInstance(model.Assembly.GetType("Fenvalix.MainApp." + converter)), binding.Groups[2].Value);
        }

        // A locator binding as an attribute, {Binding X, Source={StaticResource Locator}}, or as an element.
        static readonly Regex LocatorBinding = new Regex(@"\{Binding (?:Path=)?(\w+), Source=\{StaticResource Locator\}\}|<Binding Path=""(\w+)"" Source=""\{StaticResource Locator\}"" */>");

        /// <summary>
        /// The two alternatives fill different groups. The attribute form fills group 1 and the
        /// element form group 2, so each match yields whichever one took part. For example,
        /// DataContext="{Binding Path=Tools, Source={StaticResource Locator}}" yields "Tools". A
        /// binding with more settings between the path and Source does not match at all.
        /// </summary>
        static IEnumerable<string> LocatorNames(string xaml) => LocatorBinding.Matches(xaml).Cast<Match>().Select(m => m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value);

        /// <summary>
        /// Runs over every XAML file, not only the rows of Views, so even a resource dictionary
        /// that uses the locator is checked.
        /// </summary>
        [Fact]
        public void LocatorBindingsNameLocatorPropertiesAndNoViewCreatesAViewModelWithoutAParameterlessConstructor()
        {
            // Problems are collected rather than asserted one by one, so a single run lists every
            // broken file.
            var faults = new List<string>();
            foreach (string file in XamlFiles())
            {
                string xaml = File.ReadAllText(file), name = Path.GetFileName(file);
                // Counts every mention of the Locator resource, in whatever binding form it
                // appears.
                int uses = Regex.Matches(xaml, @"StaticResource Locator\}").Count;
                List<string> names = LocatorNames(xaml).ToList();
                // Every mention must be one that LocatorBinding parses; otherwise a binding in
                // another form would escape the property check below. For example, 3 mentions but
                // 2 parsed names gives one fault for the file.
                if (names.Count != uses)
                    faults.Add(name + ": a locator binding in another form");
                // GetProperty(string) finds public properties, so each parsed name must be a
                // public property of ViewModelLocator.
                faults.AddRange(names.Where(n => typeof(ViewModelLocator).GetProperty(n) == null).Select(n => name + ": no locator property " + n));

                // Picks object elements whose XML namespace is a clr-namespace mapping and whose
                // name ends in ViewModel, that is, view models the XAML itself creates.
                foreach (XElement e in XDocument.Parse(xaml).Descendants().Where(e => e.Name.NamespaceName.StartsWith("clr-namespace:") && e.Name.LocalName.EndsWith("ViewModel")))
                {
                    // Strips the "clr-namespace:" prefix and any ";assembly=..." part. For
                    // example, "clr-namespace:Fenvalix.MainApp.TemplateEditor;assembly=A" gives
                    // "Fenvalix.MainApp.TemplateEditor".
                    string ns = e.Name.NamespaceName.Substring("clr-namespace:".Length).Split(';')[0];
                    // The class is looked up only in the locator's assembly, so a view model from
                    // another assembly comes back null and is reported.
                    Type type = typeof(ViewModelLocator).Assembly.GetType(ns + "." + e.Name.LocalName);
                    // XAML can only create an object element through a public parameterless
                    // constructor, and GetConstructor(Type.EmptyTypes) finds only a public one.
                    if (type == null || type.GetConstructor(Type.EmptyTypes) == null)
                        faults.Add(name + ": creates " + e.Name.LocalName + ", which has no parameterless constructor");
                }
            }
            // The message joins every collected problem, one per line.
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        /// <summary>
        /// Every view of 008 (its path under src without .xaml), the view model it gets and the
        /// members of it that the view must bind (a dotted name is a path through the members). A
        /// view gets its view model through the locator property its XAML sets as DataContext,
        /// except the views in GivenDataContext; null: the view binds no view model member (its
        /// code-behind runs its controls, or it has none).
        /// </summary>
        static readonly (string View, Type Model, string Binds)[] Views =
        {
            ("MainWindow", typeof(MainViewModel), "SelectedTabIndex HelpCommand MainScreenVisibility OverlayScreenVisibility PlanningTabEnabled ReposTabEnabled SourcesTabEnabled InformationTabEnabled SubjectsTabEnabled ReportsTabEnabled AnalysisTabEnabled"),
            ("HomePageView", typeof(HomePageViewModel), "NewFenvalixDBCommand OpenFenvalixDBCommand ResetFenvalixDBCommand CloseApplicationCommand ShowRecentCommand ShowInfoCommand ShowExternalLinkCommand ShowOptionsCommand ShowToolsCommand ShowHelpCommand"),
            ("HelpView", typeof(HomePageViewModel), "ShowSupportCommand ShowGettingStartedCommand ShowVideosCommand ShowTutorialsCommand ShowUpdateHistoryCommand ShowSelfServeCommand EmailSupportCommand"),
            ("RecentsView", typeof(HomePageViewModel), "OpenRecentDBCommand RemoveFileCommand MRUList SelectedMRUFile"),
            ("ToolsView", typeof(ToolsViewModel), "BackupToolCommand ListEditToolCommand EvtLocEditToolCommand MediaLocationToolCommand DataCleanupCommand UpdateCheckCommand LicenseInfoCommand"),
            ("UpdateToolView", typeof(UpdateToolViewModel), "AutoCheckUpdates"),
            ("DocumentEditorView", typeof(DocumentEditorViewModel), "NewSubjectDocumentCommand LinkSubjectDocumentCommand RunReportCommand ExportRecordCommand NewDocumentCommand SaveDocumentCommand CancelDocumentEditCommand"),
            ("ExtTransferView", typeof(ExtTransferViewModel), "SelectedPerson PeopleItemsSet SelectedEvent EventItemsSet ApplySourceDetailCommand IncSource SourceItemsSet IncRepository RepositoryItemsSet SelectedFamily FamilyItemsSet DeleteFamilyCommand ManageFamilyMembersCommand ExportSettingsCommand AdvancedOptionsCommand AutoGenEventsCommand AddFamilyCommand AutoGenFamiliesCommand ExportCommand"),
            ("ReportEditorView", typeof(ReportEditorViewModel), ""),
            ("RepositoryEditorView", typeof(RepositoryEditorViewModel), "LaunchURLCommand RunReportCommand ExportRecordCommand SaveRepositoryCommand CancelRepositoryEditCommand"),
            ("RepositoryEditor", typeof(RepositoryViewModel), "SaveReposCommand CancelReposCommand"),
            ("InfoView", typeof(InfoViewModel), "SelectedActivityItems ActivityItems FocusDataType"),
            ("ExternalFilesView", typeof(ExternalFilesViewModel), "CreateNewLinkCommand CreateNewGedcomCommand GedcomTargets GedcomTargetSelection ExtFilesSet SelectedExtFileItem"),
            ("DataTransferMgrView", typeof(DataTransferMgrViewModel), "OtherFilename OtherRefreshCommand FenvalixFilename FenvalixFilterCommand OtherGridItemsSet SelectedOtherGridItem SelectedOtherGridItems AutoUIDMatchCommand AdvancedOptionsCommand ShowLeftDetailsCommand ShowDetailsComparisonCommand MergeAllToFenvalixCommand SelectedMergeToFenvalixCommand RuleItems ImportCommand ExportCommand FenvalixGridItemsSet SelectedFenvalixGridItem SelectedFenvalixGridItems DeleteRightItemCommand ShowRightDetailsCommand UpdateMatchedIDsCommand UpdateVitalsCommand ChooseColumnsCommand GEDCOMAccumulateMode CloseCommand DoBackup"),
            ("ReportPreviewView", typeof(ReportPreviewViewModel), ""),
            ("MediaToolView", typeof(MediaToolViewModel), "RegenThumbnailCommand RemoveMediaCommand SearchForMissingCommand ReTestFileLocCommand StopSearchCommand MediaItems SelectedMediaItems OpenExpanded SelectedMediaItem MediaInfoCommand DisplayMode"),
            ("BulkEditorView", typeof(BulkEditorViewModel), "UserIDChecked FixedDocText UserFld1Checked UserField1Label FixedUFld1Text UserFld2Checked UserField2Label FixedUFld2Text SrcChgChecked SourcesList DocSrcTypeSelection RepositoryList SourceReposSelection"),
            ("SubjectComparerView", typeof(SubjectComparerViewModel), "MergeSubjectsCommand SubjectItems SelectedSubjects"),
            ("EarlyCensusWorksheet", typeof(EarlyCensusViewModel), "SidePanelWidth SubjTreeHgt CensusListSource FamilyTreeViewSource InclAssociates InclExternal"),
            ("MediaGalleryViewer", typeof(MediaGalleryViewModel), ""),
            ("BackupToolView", typeof(BackupViewModel), "PerformBackupCommand FilePath SelectFileCommand BUFolderPath SelectArchiveFolderCommand PerformCompactionCommand ArchiveFilePath SelectArchiveFileCommand ExtractionFolderPath SelectExtractionFolderCommand OpenRecoveredDB PerformRestoreCommand"),
            ("DataCleanupToolView", typeof(DataCleanupToolViewModel), "SurnamesMax SurnamesVal SurnamesVis FamilyNamesMax FamilyNamesVal FamilyNamesVis VitalsMax VitalsVal VitalsVis EventsMax EventsVal EventsVis SurnameCapsMax SurnameCapsVal SurnameCapsVis InvalidRecMax InvalidRecVal InvalidRecVis"),
            ("EventLocationEditorView", typeof(EventLocationEditorViewModel), "ReplaceLocationCommand SelectedEventLocationItem EventLocationList EditInfoRecordCommand EventLocationText SelectedIRTreeItem ListIRTree"),
            ("MediaExplorerView", typeof(MediaExplorerViewModel), "BackCommand ForwardCommand UpCommand SearchText SelectedFolderItem FileSystemSource.Source SelectedItems SelectedItem FolderContentSource DisplayFileCommand AddCheckedMediaCommand ShowSize ShowType ShowModified ShowCreated ShowAccessed"),
            ("MediaPanel", typeof(MediaPanelViewModel), "UnlinkMediaCommand IsPrimaryMedia MoveMediaUpCommand MoveMediaDownCommand SortMediaTitleCommand AddMediaCommand NewMediaCommand OpenFileSelectCommand CopyMediaCommand MediaItems SelectedMedia"),
            ("LayoutNameEditView", typeof(AnalysisViewModel), "LayoutNameText LayoutHelpText"),
            ("AdvancedSearchView", typeof(SubjectsViewModel), "SearchParametersList IsAllMatchS"),
            ("AdvancedFilterView", typeof(SubjectsViewModel), "FilterParametersList IsAllMatchF"),
            ("UserNameView", typeof(MainViewModel), "CurrentUserName UserNameCollection"),
            ("OptionsView", typeof(HomePageViewModel), "FenvalixOptionsSet"),
            ("ListEditorToolView", typeof(ListEditorToolViewModel), "MergeValuesCommand DeleteValueCommand EditItemCommand AddNewItemCommand SelectedTextItems DisplayRecordsCommand DisplayTemplatesCommand DisplayOrphanRecordsCommand DisplayDuplicateRecordsCommand RightColWidth TemplateList SelectedTemplateType ListTree SelectedListTreeItem FieldsTreeEnabled ContentTextList SelectedTextItem"),
            ("ResearcherView", typeof(ResearcherViewModel), "ResearcherSet SetCurrentResearcherCommand SelectedResearcherItem"),
            ("ProjectEditorView", typeof(ProjectEditorViewModel), "ShowHidden RunReportCommand ExportRecordCommand SaveResearchCommand CancelResearchEditCommand"),
            ("ObjectiveEditorView", typeof(ObjectiveEditorViewModel), "ProjectList SelectedProject ObjectiveData.TITLE ShowHidden RunReportCommand ExportRecordCommand NewResearchCommand SaveResearchCommand CancelResearchEditCommand"),
            ("TargetSubjectsView", typeof(ObjectiveEditorViewModel), "AddTargetCommand EditTargetCommand RemoveTargetCommand SelectedTarget ResearchTargets DetailsText"),
            ("TaskEditorView", typeof(TaskEditorViewModel), "ProjectList SelectedProject ObjectiveList SelectedObjective TaskData.TITLE RunReportCommand ExportRecordCommand NewResearchCommand DeleteTaskCommand SaveResearchCommand CancelResearchEditCommand"),
            ("SourceEditorView", typeof(SourceEditorViewModel), "RepositoryList SelectedRepositoryID EditRepositoryCommand NewRepositoryCommand LaunchReposURLCommand SourceTemplatesList SelectedSrcTemplateCode URLAutoFillList SourceURL LaunchQuickURLCommand DetailOverride RunReportCommand ExportRecordCommand SaveSourceCommand CancelSourceEditCommand SourceCapture SourceRemarks"),
            ("SourcePanelView", typeof(SourcePanelViewModel), "SourcesList SelectedSourceID ApplyPrevSourceCommand NewSourceCopyCommand RepositoryList SelectedRepositoryID EditRepositoryCommand NewRepositoryCommand LaunchReposURLCommand SourceTemplatesList SelectedSrcTemplateCode SourceMediaLinks SelectedSourceMedia OpenFileSelectCommand ViewMediaCommand EditMediaCommand CopyMediaCommand UnlinkMediaCommand URLAutoFillList SourceURL LaunchQuickURLCommand DetailOverride ApplySourceDetailsCommand SourceCapture SourceRemarks"),
            ("NewSubjectView", typeof(NewSubjectViewModel), "SubjectTypes SelectedSubjectType SubjectModel"),
            ("SubjectPanel", typeof(SidePanelViewModel), "SelectedSubject"),
            ("EventsPanel", typeof(SidePanelViewModel), "EventItemsSet SelectedEvent SelectedEvents AddEventCommand AddEventPersonCommand RemoveEventCommand ManageEventPersonCommand AutoGenEventsCommand UpdateSubjectVitalEvents RemoveEventPersonCommand MoveEventUpCommand MoveEventDownCommand DuplicateEventCommand MoveEvtPersonUpCommand MoveEvtPersonDownCommand ApplySourceDetailCommand OpenEventMemoPopupCommand"),
            ("FamilyPanel", typeof(SidePanelViewModel), "FamilyItemsSet SelectedFamily SelectedFamilys AddFamilyCommand AddFamilyMemberCommand RemoveFamilyCommand ManageFamilyMembersCommand AutoGenFamiliesCommand RemoveFamilyMemberCommand MoveFamilyUpCommand MoveFamilyDownCommand MoveFamMemberUpCommand MoveFamMemberDownCommand OpenFamilyMemoPopupCommand"),
            ("TemplateEditor/TemplatesMainView", typeof(Fenvalix.MainApp.TemplateEditor.TemplatesMainViewModel), ""),
            ("TemplateEditor/SourceTemplateView", typeof(Fenvalix.MainApp.TemplateEditor.SourceTemplateViewModel), "SourceTemplateCollection SelectedSourceTemplate CiteFieldTypeCollection SourceTypesModel.SourceTypes CurrentSourceTemplate.SOURCETYPECODE CategoriesModel.Categories CurrentSourceTemplate.CATEGORYCODE CategoryFormsModel.CategoryForms CurrentSourceTemplate.CATEGORYFORMCODE SourceFieldDescCollection SaveSourceTemplate CancelSourceTemplate SaveCFieldDescs CancelCFieldDescs SelectedInfoType SelectedSourceFieldDesc AddDescriptor RemoveDescriptor DeleteSourceTemplate DeleteSourceFieldDesc"),
            ("TemplateEditor/TemplateView", typeof(Fenvalix.MainApp.TemplateEditor.TemplateViewModel), "NavItemsCollection SelectedItem AddTemplate DeleteTemplate MoveTemplateUp MoveTemplateDown AddTemplateGroup DuplicateTemplateAsNew FillTemplate RebuildAllColSetsCommand GenUniqueID CloseEditors InsertNewFieldInAll"),
            ("AdvancedOptions", typeof(AdvancedOptionsViewModel), "AdvancedAltIDImportActive AdvancedAltIDImportList AdvancedAltIDImportSelection AdvancedAltIDExportActive AdvancedAltIDExportList AdvancedAltIDExportSelection ExportUIDs"),
            ("AnalysisView", typeof(AnalysisViewModel), "ViewNavigation SelectedTreeItem AddCopyLayoutCommand EditLayoutCommand MoveLayoutUpCommand MoveLayoutDownCommand RemoveLayoutCommand SetLayoutAsDefaultCommand DrillDownActive ShowFieldsListCommand ExportAnalysisCommand ResetDefaultLayoutCommand OpenEarlyCensusWorksheetCommand"),
            ("BulkEditConflictsView", typeof(BulkEditorViewModel), "ConflictsHeader ConflictsList SelectedConflicts"),
            ("ClzRatingEdit", null, ""),
            ("ColumnChooserView", typeof(NavigatedViewModel<>), "ColumnSettings"),
            ("CompositeView", typeof(NavigatedViewModel<>), "SelectedCompItems SelectedCompItem GridItemsSet"),
            ("DataTransferConflictView", typeof(DataTransferMgrViewModel), "Conflicts ConflictAction"),
            ("dbupgradealert", null, ""),
            ("DetailComparisonView", typeof(DataTransferMgrViewModel), "LDetailRecordsList LDetailLinksList RDetailRecordsList RDetailLinksList LinkButtonCommand"),
            ("DetailedSummaryView", typeof(DataTransferMgrViewModel), "DetailRecordsList DetailLinksList"),
            ("DocCommonView", null, ""),
            ("DocDetailView", null, ""),
            ("DocSubjectsPanel", typeof(SubjectEditorViewModel), "DocNamesList"),
            ("documentselectorview", null, ""),
            ("DocumentsView", typeof(DocumentsViewModel), "ViewNavigation SelectedTreeItem AddToFavoritesCommand RemoveFromFavoritesCommand"),
            ("DrillDownView", typeof(AnalysisViewModel), "SelectedCompItems SelectedCompItem DrillDownItemsSet"),
            ("emptyview", null, ""),
            ("EventDetailsPanel", typeof(SubjectEditorViewModel), "SelectedEvent EventItemsSet MoveEventUpCommand MoveEventDownCommand MoveEvtPersonUpCommand MoveEvtPersonDownCommand OpenEventMemoPopupCommand"),
            ("EventsFamiliesMissingView", typeof(ExtTransferViewModel), "ContinueToExportCommand GoToEditorCommand CancelExportCommand"),
            ("ExportSettings", typeof(ExtTransferViewModel), "IncludeCensusEvents IncludeResidenceEvents ApplyCensusSummaryToAll IncludeSourceDetails IncludeSourceDetailMedia IncludeEventMedia IncludeEventSubjectAKAs IncludeSubjectMedia OnlyIncludeSupportedVitals IncludeInfoRecURL UpdateProgramOptions"),
            ("FamilyDetailsPanel", typeof(SubjectEditorViewModel), "SelectedFamily FamilyItemsSet MoveFamilyUpCommand MoveFamilyDownCommand MoveFamMemberUpCommand MoveFamMemberDownCommand OpenFamilyMemoPopupCommand"),
            ("FamilyGroupView", null, ""),
            ("FenvalixSplashScreen", null, ""),
            ("fieldcopierview", null, ""),
            ("FormInfoView", typeof(FormInfoViewModel), "ChangeViewCommand"),
            ("FormStyleView", typeof(FormStyleViewModel), "FormFields OpenMediaPanelCommand"),
            ("FormSubjectListView", typeof(FormInfoViewModel), "SubjectCollection SelectedSubject"),
            ("gedcomdesignationview", null, ""),
            ("GridInfoView", null, ""),
            ("GridStylePageView", typeof(GridStylePageViewModel), "ContentDataSet SelectedSubject"),
            ("GridStyleView", null, ""),
            ("GroupDetailsPanel", null, ""),
            ("InfoDocumentView", typeof(InfoViewModel), "InfoRecCount MediaDocLinks DocsWithMediaLinks MediaCount PhotosCount"),
            ("InfoGridView", typeof(SubjectEditorViewModel), "BestFitColumnsCommand"),
            ("InfoProjectView", typeof(InfoViewModel), "ProjectCount ResearchObjCount ResearchObjMetCount ResearchTaskCount ResearchTasksCompleted TasksCompletedPercent ResearchTasksHidden"),
            ("InfoReposView", typeof(InfoViewModel), "RepositoryCount MediaReposLinks ReposWithMediaLinks"),
            ("InfoSourceView", typeof(InfoViewModel), "SourceCount SrcUsedCount SrcUsedPercent SrcCitedPercent CitingDocs MediaSrcLinks SrcWithMediaLinks"),
            ("InfoSubjectView", typeof(InfoViewModel), "SubjectCount PeopleCount BusinessCount BuildingsCount ShipsCount ArtifactsCount SurnameCount EventsCount FamilyCount"),
            ("LicenseInfoView", typeof(LicenseInfoViewModel), "SerialNumber CopyToClipboardCommand UpdateStatus StatusVis ShowShopLink NewSerialText ApplyNewSerialNumberCommand"),
            ("LinkDetailsPanel", null, ""),
            ("LinkSubjectSelectorView", typeof(SubjectSelectorViewModel), "AddSubjectCommand ShowTargetedSubjects"),
            ("ListEditorConfirmView", typeof(ListEditorToolViewModel), "SkipConfirmation ActionDescription"),
            ("ListEditorEditView", typeof(ListEditorToolViewModel), "ContentEditTitle ContentEditHeading ContentEditText ContentEditUseHeading"),
            ("ListEditorMergeView", typeof(ListEditorToolViewModel), "ActionDescription SelectedTextItems SelectedMergeItem"),
            ("ListEditorUsingRecords", typeof(ListEditorToolViewModel), "CurrentRecordUseList"),
            ("ListEditorUsingTemplates", typeof(ListEditorToolViewModel), "CurrentTemplateUseList"),
            ("MainGridView", typeof(NavigatedViewModel<>), "SelectedGridItems SelectedGridItem GridItemsSet"),
            ("MediaEditorView", typeof(SourcePanelViewModel), "SrcMediaLink.Media.TITLE SrcMediaLink.Media.FILEPATH SrcMediaLink.Media.TAGS SrcMediaLink.MediaLink.DESCRIPTION SrcMediaLink.MediaLink.USESYSTEMVIEWER SrcMediaLink.IsPrimary SrcMediaLink.DisplayOnEdit"),
            ("MediaInfoView", typeof(MediaToolViewModel), "MediaInfoSource"),
            ("MediaPathSelectorView", typeof(MediaToolViewModel), "MissingFileName Folders SelectedFolder"),
            ("MediaViewerView", null, ""),
            ("MemoEditorView", null, ""),
            ("MergeWizardView", typeof(MergeWizardViewModel), "Pages"),
            ("MRUToolView", null, ""),
            ("NewsItemPage", null, ""),
            ("objectiveselectorview", typeof(ObjectiveSelectorViewModel), "ShowHidden"),
            ("OrphanSubjectsView", typeof(DocumentsViewModel), "OrphanSubjectsText OrphanSubjects"),
            ("ParticipantManagerView", typeof(SidePanelViewModel), "Participants"),
            ("pdfview", null, ""),
            ("PivotGridView", typeof(AnalysisViewModel), "GridItemsSet"),
            ("PlanningPanelView", typeof(PlanningPanelViewModel), "NewObjectiveCommand NewTaskCommand BestFitColumnsCommand SelectedPlanningItem TaskList"),
            ("PlanningView", typeof(PlanningViewModel), "ViewNavigation SelectedTreeItem"),
            ("reportselectorview", typeof(ReportSelectorViewModel), "ReportItemsSet SelectedReportItem"),
            ("ReportsView", typeof(ReportsViewModel), "ViewNavigation SelectedTreeItem"),
            ("RepositoriesView", typeof(RepositoriesViewModel), "ViewNavigation SelectedTreeItem"),
            ("RepositoryView", typeof(RepositoryViewModel), "RepositoryData.HOMEPAGEURL LaunchURLCommand"),
            ("researchimportwizardview", typeof(DataTransferMgrViewModel), "Pages SelectedWizardPage EnableBack EnableNext EnableFinish"),
            ("ResearchTaskPanel", null, ""),
            ("ResetFileLocationView", typeof(ResetFileLocationViewModel), "OpenFileSelectCommand FilePath"),
            ("riwizpage1", typeof(DataTransferMgrViewModel), "CreateNewProject ProjectTitle ProjectList SelectedProject"),
            ("riwizpage2", typeof(DataTransferMgrViewModel), "ObjectiveTitle OnlyCreateObjectivesUndocumentedSource UseExistingObjectives"),
            ("riwizpage3", typeof(DataTransferMgrViewModel), "TaskTitle SourceList"),
            ("riwizpage4", typeof(DataTransferMgrViewModel), "ProjectText ObjectiveCountText"),
            ("riwizpage5", typeof(DataTransferMgrViewModel), "ProjectText ObjectiveCountText"),
            ("riwizpage6", typeof(DataTransferMgrViewModel), "ProjectText ObjectiveCountText"),
            ("SourcesView", typeof(SourcesViewModel), "ViewNavigation SelectedTreeItem"),
            ("splitter", null, ""),
            ("spreadsheetview", null, ""),
            ("SubjectEditorView", typeof(SubjectEditorViewModel), "SubjInfoViewHgt SubjectTabsHgt SubjTabCtrlWidth SubjectDataModel.SUBJECT.SUBJECTTYPE SubjectDataModel.SUBJECT.Name1 SubjectDataModel.SUBJECT.Name2 SubjectDataModel.SUBJECT.Name3 SubjectDataModel.SUBJECT.Name4 SubjectDataModel.SUBJECT.ENTITYTYPE DropListPersonSurname DropListPersonGiven DropListPersonPrefix DropListPersonSuffix DropListBusinessOwner DropListBusinessType DropListBuildingStreet DropListBuildingFormerSt DropListBuildingType DropListShipReg DropListShipOwner DropListShipType DropListArtifactMaker DropListArtifactOrigOwner DropListArtifactCurOwner DropListArtifactType SubjectDataModel.SUBJECT.SEX SubjectDataModel.SUBJECT.OTHERSURNAMES UserField1HdrText SubjectDataModel.SUBJECT.ALTFIELD1 UserField2HdrText SubjectDataModel.SUBJECT.ALTFIELD2 SubjectDataModel.SUBJECT.URL LaunchSubjectURLCommand SubjTabItems LinkDocSubjCommand UnlinkDocSubjCommand NewSubjectCommand DeleteSubjectCommand RunReportCommand ExportRecordCommand SaveSubjectCommand CancelSubjectEditCommand"),
            ("SubjectsView", typeof(SubjectsViewModel), "ViewNavigation SelectedTreeItem"),
            ("SynchronizationView", typeof(SynchronizationViewModel), "RefPath SyncIDTypes RefIDTypeSelection TargetPath TargetIDTypeSelection InclPeople InclSources InclRepositories InclInfoRecs GoBtnText"),
            ("TargetSubjectsView", typeof(SubjectEditorViewModel), "AddTargetCommand EditTargetCommand RemoveTargetCommand SelectedTarget ResearchTargets DetailsText"),
            ("TemplateEditor/BlankEditView", null, ""),
            ("TemplateEditor/BlankEditView2", null, ""),
            ("TemplateEditor/CitationCategoriesView", typeof(TemplateEditor.SourceTemplateViewModel), "SelectedSourceType SourceTypesModel.SourceTypes SaveSourceTypes CancelSourceTypes SelectedCategory CategoriesModel.Categories SaveCategories CancelCategories SelectedCategoryForm CategoryFormsModel.CategoryForms SaveCategoryForms CancelCategoryForms DeleteSourceType DeleteCategory DeleteCategoryForm"),
            ("TemplateEditor/EventsEditorView", typeof(TemplateEditor.EventsRolesViewModel), "DeleteEventType SaveEventTypes CancelEventTypes EventTypesCollection SelectedEventType DeleteRole SaveRoles CancelRoles RolesCollection SelectedRole"),
            ("TemplateEditor/formdemoview", typeof(TemplateEditor.TEInfoDescFormViewModel), "FormFields"),
            ("TemplateEditor/InfoClassEditorView", typeof(TemplateEditor.InfoClassViewModel), "InformationClass.CLASSNAME"),
            ("TemplateEditor/InfoClassSideView", typeof(TemplateEditor.InfoClassSideViewModel), "NavItemsCollection SelectedInfoTypeItem C3Fields SelectedC3Field NewFieldWithInfoType NewFieldWithC3Field AssignInfoType AssignC3Field"),
            ("TemplateEditor/InfoClassView", typeof(TemplateEditor.InfoClassViewModel), "SelectedItem InfoClassItemsCollection AddInfoType AddInfoClass DeleteInfoItem MoveItemUp MoveItemDown"),
            ("TemplateEditor/InfoTypeEditorView", typeof(TemplateEditor.InfoClassViewModel), "InformationType.LABEL InformationType.REPORTINGLABEL InformationType.INFOTYPECODE InformationType.HELPTEXT InformationType.SAMPLEINPUT InformationType.VALIDATION InformationType.VALUETYPE ValueTypes InformationType.MAXTEXTWIDTH InformationType.CONTROLTYPE ControlTypes InformationType.CONTROLWIDTH InformationType.BASELANGUAGE LanguageTypes InformationType.REPORTINGPRIORITY ReportPriorityTypes InformationType.TEXTALIGN TextAlignmentTypes InformationType.TABLENAMEID LookupTableList InformationType.SORTTYPE SortValueTypes InformationType.CONTENTTYPE ContentTypes InformationType.USAGECATEGORY UsageCategories SaveEdit CancelEdit"),
            ("TemplateEditor/NewsView", typeof(TemplateEditor.NewsViewModel), "LoadDirectorCommand SaveDirectorCommand DeleteNewsItemCommand NewsItems NewsItem"),
            ("TemplateEditor/PivotUpdater", null, ""),
            ("TemplateEditor/PlaceFormatView", typeof(TemplateEditor.PlaceFormatViewModel), "SavePlaceFormats CancelPlaceFormats SelectedPlaceFormat PlaceFormatCollection SavePlaceTypeLinks CancelPlaceTypeLinks SelectedPlaceTypeLink PlaceTypeLinkCollection PlaceInfoTypeCollection SelectedInfoType AddLink RemoveLink DeletePlaceFormats DeletePlaceTypeLinks"),
            ("TemplateEditor/TEInfoDescFormView", typeof(TemplateEditor.TEInfoDescFormViewModel), "ValidateCellCommand SelectedFieldModel FieldsCollection AddNewField DeleteField"),
            ("TemplateEditor/TEInfoDescGridPageView", typeof(TemplateEditor.TEInfoDescGridPageViewModel), "SaveHdrEdit AddChildHdrRowCommand SplitBandHeaderCommand JoinBandHeadersCommand DeleteHdrRowCommand SplitHeaderForColumnCommand VerticalText DeleteColumnCommand ExtendAllColHeightsCommand RetrackAllColHeightsCommand ColumnsCollection AddNewColumnCommand"),
            ("TemplateEditor/TemplateCommonView", null, ""),
            ("TemplateEditor/templatedetailsview", typeof(TemplateEditor.TemplateDetailsViewModel), "AddNewPageCommand Panels"),
            ("TemplateEditor/templateeditview", typeof(TemplateEditor.TemplateViewModel), "Template.TITLE Template.TEMPLATECODE Template.HELPTEXT Template.ISMULTISUBJTYPE Template.SUBJECTTYPE SubjectTypes Template.EVENTTYPECODE EventTypes Template.PLACEFORMATCODE PlaceFormatTypes Template.FORMATTYPE DocDetailFormats Template.C3DOCTYPE C3DocTypes Template.SHORTLABEL Template.LANGUAGE LanguageTypes Template.DEFAULTCITETEMPLATE SourceTemplates BuildColSetCommand SaveEdit CancelEdit"),
            ("TemplateEditor/TemplateFillList", typeof(TemplateEditor.TemplateFillListViewModel), "TemplatesList SelectedItem IncludeDocument IncludeDetails OKFill"),
            ("TemplateEditor/TemplateGroupColumnBldr", typeof(TemplateEditor.TemplateGroupColumnBldrViewModel), "ColumnSettings"),
            ("TemplateEditor/TemplateGroupEditView", typeof(TemplateEditor.TemplateViewModel), "TemplateGroup.GROUPTITLE TemplateGroup.SHORTLABEL TemplateGroup.HELPTEXT TemplateGroup.IMAGEINDEX FlagImages TemplateGroup.NAVIGATIONCLASS NavigationClasses TemplateGroup.GROUPCLASS GroupClasses BuildColSetCommand"),
            ("TemplateSelectorView", typeof(TemplateSelectorViewModel), "ViewNavigation SelectedTargetTemplate IsOKEnabled"),
            ("textview", null, ""),
            ("TimelineView", typeof(SubjectComparerViewModel), "TimeLineSource"),
            ("ToolPanelView", typeof(NavigatedViewModel<>), "ShowHidden OpenMediaViewCommand ShowGroupByCommand SelectedOptionID SearchOptionsList SelectedConditionID ConditionsList SearchText SimpleSearchCommand AdvancedSearchCommand SimpleFilterCommand AdvancedFilterCommand ClearFilterCommand ClearSearchCommand ExpandAllCommand CollapseAllCommand ToggleCompositeCommand"),
            ("UpdatePageView", typeof(ReportPreviewViewModel), "CancelPageSettingNotifications"),
            ("V3to4UpgradeView", typeof(V3to4UpgradeViewModel), "FilepathText ProgressText DocMessage PBarDocLblVis PBarDocMax PBarDocValue PBarDocVis PBar1Max PBar1Value PBar2Max PBar2Value MessageList UpgradeFenvalix3DBCommand CancelUpgradeCommand"),
            ("ViewerPopupWindow", null, ""),
            ("WizPage1", typeof(MergeWizardViewModel), "ErrorMsg1 ErrorMsg2 ErrorMsg3 ConflictList"),
            ("WizPage2", typeof(MergeWizardViewModel), "Page2Text Selections SelectedItem"),
            ("WizPage3", typeof(MergeWizardViewModel), "DisplayInEditor ShowNoConflictsMsg FieldConflicts ShowConflictsList"),
            ("WorkbookOutputView", typeof(WorkbookOutputViewModel), "RecordTitle"),
        };

        /// <summary>
        /// Views whose view model their code-behind sets, their XAML creates (TemplateGroupColumnBldr),
        /// the view hosting them gives, or the code opening them (AnalysisViewModel, NavigatedViewModel)
        /// hands over.
        /// </summary>
        static readonly string[] GivenDataContext = { "MainWindow", "HomePageView", "HelpView", "MediaPanel", "LayoutNameEditView", "AdvancedSearchView", "AdvancedFilterView", "UserNameView", "OptionsView",
            "SourcesView", "DocumentsView", "SubjectsView", "RepositoriesView", "PlanningView", "ReportsView",
            "AnalysisView", "ColumnChooserView", "CompositeView", "DocSubjectsPanel", "DrillDownView", "EventDetailsPanel", "ExportSettings", "FamilyDetailsPanel", "FormInfoView", "FormSubjectListView",
            "GridStylePageView", "InfoDocumentView", "InfoGridView", "InfoProjectView", "InfoReposView", "InfoSourceView", "InfoSubjectView", "LinkSubjectSelectorView", "MainGridView",
            "MergeWizardView", "objectiveselectorview", "ParticipantManagerView", "PivotGridView", "PlanningPanelView", "RepositoryView", "TargetSubjectsView", "TemplateSelectorView",
            "TimelineView", "ToolPanelView", "V3to4UpgradeView", "TemplateEditor/InfoClassEditorView", "TemplateEditor/InfoTypeEditorView", "TemplateEditor/TEInfoDescFormView",
            "MediaPathSelectorView",
            "TemplateEditor/TEInfoDescGridPageView", "TemplateEditor/templateeditview", "TemplateEditor/TemplateGroupColumnBldr", "TemplateEditor/TemplateGroupEditView",
            "FormStyleView", "TemplateEditor/formdemoview", "MediaEditorView",
            "ProjectEditorView", "ObjectiveEditorView", "TaskEditorView", "SourceEditorView", "SourcePanelView", "EventsPanel" };

        /// <summary>
        /// Named controls that no member of the view model (or code-behind) can show or run, with why.
        /// </summary>
        static readonly Dictionary<string, string> NothingToBind = new Dictionary<string, string>
        {
            // The other radio button of a pair whose first one binds the flag (UpdateProgramOptions,
            // ShowTargetedSubjects, CreateNewProject); the group clears the flag when it is chosen.
            { "ExportSettings", "templateBtn" },
            { "LinkSubjectSelectorView", "allRB" },
            { "riwizpage1", "existingProjRB" },
            // The menu of the grid's context items; there is no command to run.
            { "InfoGridView", "genContext" },
            { "PlanningPanelView", "genContext" },
            // Its command takes the ID of the card last clicked, which only the code-behind knows;
            // the card's check box runs it.
            { "MediaPanel", "displayMenuItem" },
            // No member expands all, finds, or turns the selected columns into separate fields.
            { "ExtTransferView", "expandfolders" },
            { "TargetSubjectsView", "FindBtn" },
            { "TemplateEditor/TEInfoDescGridPageView", "AllNewColBtn" },
            // It lays out a pivot's fields, on no data.
            { "TemplateEditor/PivotUpdater", "PivotControl" },
        };

        /// <summary>The member a dotted path names, through the members' types; null if one is missing.</summary>
        static PropertyInfo Member(Type model, string path)
        {
            // Starts as null, so an empty path (Split gives a single "") or a null model also
            // yields null.
            PropertyInfo member = null;
            // Each segment is looked up on the type of the previous segment's property.
            foreach (string name in path.Split('.'))
            {
                // Once a segment is missing, model becomes null and every later lookup gives null,
                // so one missing link nulls the result. For example, "SrcMediaLink.Media.TITLE" on
                // SourcePanelViewModel finds SrcMediaLink, then Media on its type, then TITLE on
                // Media's type. An open generic such as NavigatedViewModel<> still exposes its
                // declared properties.
                member = model?.GetProperty(name);
                model = member?.PropertyType;
            }
            // Returns the last segment's property. Callers use only whether it is null, not its
            // type.
            return member;
        }

        /// <summary>
        /// Checks both directions between files and rows: every view file must have a row, and
        /// every row's XAML must take its view model from the locator and bind the listed members
        /// and commands.
        /// </summary>
        [Fact]
        public void EveryViewGetsItsViewModelAndBindsWhatItsRowNames()
        {
            var faults = new List<string>();
            // Read once because the path mapping below measures lengths against this exact string.
            string src = SourceFolder();
            // Views are the XAML files whose root is neither a ResourceDictionary nor an
            // Application; each file is parsed twice for that test. The mapping drops src plus its
            // separator from the front and ".xaml" from the end. For example, src "/r/src" and
            // file "/r/src/TemplateEditor/NewsView.xaml" give "TemplateEditor/NewsView".
            // Backslashes are turned into slashes so the names match the rows on Windows.
            var views = XamlFiles().Where(f => XDocument.Load(f).Root.Name.LocalName != "ResourceDictionary" && XDocument.Load(f).Root.Name.LocalName != "Application")
                .Select(f => f.Substring(src.Length + 1, f.Length - src.Length - 6).Replace('\\', '/'));
            // Except compares ordinally, so a row's name must match the file name's case exactly.
            // For example, "dbupgradealert" has to stay lower case. A row whose file is missing
            // fails in Xaml instead, with FileNotFoundException.
            faults.AddRange(views.Except(Views.Select(v => v.View)).Select(v => v + " has no row"));
            // Rows are checked in table order. A view listed twice, with different models, is
            // checked once for each.
            foreach (var (view, model, binds) in Views)
            {
                // Read from the source tree every time, so a change to a view shows up on the next
                // run without a build.
                string xaml = Xaml(view);
                // Only rows with a model and outside GivenDataContext must get that model from the
                // locator. Null rows and given views skip this part but still go through the
                // command and member checks below.
                if (model != null && !GivenDataContext.Contains(view))
                {
                    // The DataContext is looked for on the root element only, not on inner
                    // elements.
                    XElement root = XDocument.Parse(xaml).Root;
                    // Handles the property-element form, <X.DataContext><Binding
                    // .../></X.DataContext>. Its first such element must hold at most one child,
                    // because SingleOrDefault throws on several.
                    XElement binding = root.Elements().FirstOrDefault(e => e.Name.LocalName.EndsWith(".DataContext"))?.Elements().SingleOrDefault();
                    // The attribute form on the root takes precedence and is parsed with
                    // LocatorNames. Otherwise the single Binding child counts only when its Source
                    // is exactly the Locator resource, and its Path is then the name. Any other
                    // DataContext leaves the name null.
                    string locatorName = root.Attribute("DataContext") != null ? LocatorNames((string)root.Attribute("DataContext")).FirstOrDefault()
                        : (string)binding?.Attribute("Source") == "{StaticResource Locator}" ? (string)binding.Attribute("Path") : null;
                    // The locator property's type must equal the row's model exactly, so a
                    // property typed as a base class or interface fails.
                    if (locatorName == null || typeof(ViewModelLocator).GetProperty(locatorName)?.PropertyType != model)
                        faults.Add(view + " gets no " + model.Name + " from the locator");
                }
                // A grid's row menu items get the menu's GridCellMenuInfo as DataContext, not the view
                // model: they reach it through its View (View.DataContext.X), and only they do.
                var menuBindings = XDocument.Parse(xaml).Descendants().Where(e => e.Name.LocalName.EndsWith(".RowCellMenuCustomizations")).Descendants().Attributes().Where(a => a.Value.StartsWith("{Binding")).ToList();
                // Inside RowCellMenuCustomizations, every binding attribute must start with
                // View.DataContext, with or without "Path=". A binding straight to a model member
                // would resolve against the menu's own DataContext and show nothing.
                faults.AddRange(menuBindings.Where(a => !Regex.IsMatch(a.Value, @"^\{Binding (Path=)?View\.DataContext\.")).Select(a => view + "." + a.Parent.Attribute(X + "Name")?.Value + " binds " + a.Value + ", not through its View"));
                // Compares the number of View.DataContext bindings in the whole text with the
                // number inside row menus. For example, 3 in the text and 2 in menus means one
                // sits elsewhere, where View means something else.
                if (Regex.Matches(xaml, @"\{Binding (Path=)?View\.DataContext\.").Count != menuBindings.Count(a => a.Value.Contains("View.DataContext.")))
                    faults.Add(view + " binds View.DataContext outside a row menu");
                // Collects the first word of every Command binding, after an optional "Path=" and
                // "View.DataContext.". It checks that word directly on the model, not through a
                // dotted path, and includes commands inside templates.
                foreach (string command in Regex.Matches(xaml, @"Command=""\{Binding (?:Path=)?(?:View\.DataContext\.)?(\w+)").Cast<Match>().Select(m => m.Groups[1].Value))
                    if (!typeof(ICommand).IsAssignableFrom(model?.GetProperty(command)?.PropertyType))
                        faults.Add(view + " binds " + command + ", no command of " + (model?.Name ?? "its row's view model"));
                // An empty Binds string yields no names, so such a row only goes through the
                // locator and command checks.
                foreach (string name in binds.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                    if (Member(model, name) == null || !Regex.IsMatch(xaml, @"\{Binding (Path=)?((View\.)?DataContext\.)?" + Regex.Escape(name) + @"\b(?!\.)"))
                        faults.Add(view + " does not bind " + name);
            }
            // Lists every view's problems together in one failure message.
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        /// <summary>
        /// Control kinds are compared by local element name only, whatever their XML namespace.
        /// These show collections, so they are joined through ItemsSource or DataSource.
        /// </summary>
        static readonly string[] Lists = { "GridControl", "TreeListControl", "TreeViewControl", "ListBox", "ListView", "DataGrid", "ListBoxEdit", "PivotGridControl", "GanttControl" };
        /// <summary>
        /// Kinds joined through a bound Command or IsChecked, a click handler, IsCancel, or code
        /// that sets one of these.
        /// </summary>
        static readonly string[] Buttons = { "Button", "SimpleButton", "BarButtonItem", "BarSplitButtonItem", "BarCheckItem" };
        /// <summary>
        /// Kinds joined by binding their value or selection, by a change handler, or by code-behind
        /// that reads or sets the value.
        /// </summary>
        static readonly string[] Inputs = { "TextBox", "TextEdit", "ClzTextEdit", "ClzFlexTextEdit", "ComboBox", "ComboBoxEdit", "ClzAutoCompleteEdit", "ClzFlexAutoCompleteEdit",
            "AutoSuggestEdit", "ButtonEdit", "DateEdit", "SpinEdit", "MemoEdit", "PasswordBox", "CheckBox", "CheckEdit", "RadioButton", "SearchControl", "BarEditItem", "RatingEdit" };

        /// <summary>
        /// Each named grid, input and button of a view (outside templates, whose controls belong to a
        /// row) is joined: a grid shows a bound collection, a button runs a bound command or a
        /// handler, an input binds its value or has a handler; or the code (its code-behind, or the
        /// code that binds it) does so. Otherwise it is in NothingToBind.
        /// </summary>
        [Fact]
        public void EveryNamedGridInputAndButtonIsJoined()
        {
            // Used only to find the C# files, which sit beside the views under the same src tree.
            string src = SourceFolder();
            // Every C# file under src is read once and reused for every view.
            string[] code = Directory.GetFiles(src, "*.cs", SearchOption.AllDirectories).Select(File.ReadAllText).ToArray();
            // Joined so SetInCode can find a SetBinding call in any file, not only the view's
            // code-behind.
            string allCode = string.Join("\n", code);
            var faults = new List<string>();
            // Only rows of Views are checked, so a view file without a row is caught by the
            // previous test instead.
            foreach (var (view, _, _) in Views)
            {
                // Read through Xaml, so a row whose file is missing throws here as well.
                XElement root = XDocument.Parse(Xaml(view)).Root;
                // Takes the last segment of the x:Class value. For example,
                // "Fenvalix.MainApp.TemplateEditor.NewsView" gives "NewsView". A view without
                // x:Class gives null and an empty code-behind.
                string className = ((string)root.Attribute(XName.Get("Class", "http://schemas.microsoft.com/winfx/2006/xaml")))?.Split('.').Last();
                // Code-behind is every file declaring "partial class" with that name. The \b keeps
                // NewsView from matching NewsViewModel, because no word boundary falls between
                // "View" and "Model".
                string behind = string.Join("\n", code.Where(c => className != null && Regex.IsMatch(c, @"partial class " + className + @"\b")));
                // unbound stays null for views with no entry. One entry per view is possible, so
                // several names would have to share one space-separated value.
                NothingToBind.TryGetValue(view, out string unbound);
                foreach (XElement e in root.Descendants())
                {
                    // Only elements with an x:Name are checked; local name decides the kind.
                    string name = (string)e.Attribute(XName.Get("Name", "http://schemas.microsoft.com/winfx/2006/xaml")), kind = e.Name.LocalName;
                    // Skips controls inside any ancestor whose name ends in Template, or inside a
                    // Style, because those repeat per row or item and bind to the row's data.
                    if (name == null || e.Ancestors().Any(a => a.Name.LocalName.EndsWith("Template") || a.Name.LocalName == "Style")) continue;
                    // True when any of the given attributes starts with "{Binding".
                    bool Bound(params string[] attributes) => attributes.Any(a => ((string)e.Attribute(a))?.StartsWith("{Binding") == true);
                    // True when any of the given attributes is present at all, such as a Click
                    // handler name.
                    bool Has(params string[] attributes) => attributes.Any(a => e.Attribute(a) != null);
                    // Searches the code-behind for the name, optional closing parentheses (as
                    // after a cast), a dot and one of the members. For example,
                    // "((GridControl)grid).ItemsSource" counts. With assigned it also needs "=" or
                    // "+=" next, not "==". So "grid.ItemsSource = list" and "btn.Click += OnClick"
                    // count, while "grid.ItemsSource == null" does not.
                    bool Code(string members, bool assigned = false) => Regex.IsMatch(behind, @"\b" + name + @"\)*\.(" + members + @")\b" + (assigned ? @"\s*\+?=(?!=)" : ""));
                    // Searches all code for "name.SetBinding(...XxxProperty" or for a SetBinding
                    // call whose first argument is the name. With an empty property, any
                    // dependency property counts.
                    bool SetInCode(string property) => Regex.IsMatch(allCode, @"\b" + name + @"\.SetBinding\([\w.]*" + property + @"Property|SetBinding\(" + name + @"\b");
                    bool joined;
                    // Each kind is judged only by the ways listed for it; an element of any other
                    // kind is skipped without a check.
                    if (Lists.Contains(kind))
                        joined = Bound("ItemsSource", "DataSource") || Code("ItemsSource|DataSource", true) || SetInCode("ItemsSource");
                    else if (Buttons.Contains(kind))
                        joined = Bound("Command", "IsChecked") || Has("Click", "ItemClick") || (string)e.Attribute("IsCancel") == "True" || Code("Click|ItemClick|Command", true);
                    else if (Inputs.Contains(kind))
                        joined = Bound("Text", "EditValue", "IsChecked", "SelectedItem", "SelectedValue", "SelectedIndex", "SearchText") || Has("Checked", "EditValueChanged", "TextChanged", "SelectionChanged")
                            || Code("Text|EditValue|IsChecked|SelectedItem|SelectedValue|SelectedIndex") || SetInCode("");
                    else continue;
                    // The name must be one of the space-separated names listed for this view.
                    bool listed = unbound != null && unbound.Split(' ').Contains(name);
                    // Both cases are reported: a control neither joined nor listed, and a control
                    // that is listed although it is joined, which would leave a stale entry in
                    // NothingToBind.
                    if (joined == listed)
                        faults.Add(view + "." + name + (listed ? " is joined, yet listed in NothingToBind" : ": a " + kind + " left unbound"));
                }
            }
            // Lists every view's problems together in one failure message.
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        /// <summary>
        /// Ties the main window's tab order to the numbering of EClzScreenTypes, which
        /// SelectedTabIndex selects through.
        /// </summary>
        [Fact]
        public void MainWindowHostsEachScreenInTheTabOfItsScreenType()
        {
            // Single requires exactly one DXTabControl anywhere in MainWindow.
            XElement tabs = XDocument.Parse(Xaml("MainWindow")).Descendants().Single(e => e.Name.LocalName == "DXTabControl");
            // The tab control's selected index must come straight from the view model's
            // SelectedTabIndex.
            Assert.Equal("{Binding SelectedTabIndex}", (string)tabs.Attribute("SelectedIndex"));
            // Maps each screen type to the view its tab must hold.
            var screens = new Dictionary<EClzScreenTypes, string>
            {
                { EClzScreenTypes.Home, "HomePageView" }, { EClzScreenTypes.Planning, "PlanningView" }, { EClzScreenTypes.Repositories, "RepositoriesView" },
                { EClzScreenTypes.Sources, "SourcesView" }, { EClzScreenTypes.Information_Records, "DocumentsView" }, { EClzScreenTypes.Subjects, "SubjectsView" },
                { EClzScreenTypes.Reports, "ReportsView" }, { EClzScreenTypes.Analysis, "AnalysisView" },
            };
            // Sorts the screens by their enum values and compares with the tabs' children in
            // document order. Each tab must hold exactly one element, whose name is the view; an
            // empty tab gives null. Assert.Equal on sequences also requires exactly these eight
            // tabs. For example, the screen with the lowest value must sit in the first tab.
            Assert.Equal(screens.OrderBy(s => (int)s.Key).Select(s => s.Value), tabs.Elements().Select(tab => tab.Elements().SingleOrDefault()?.Name.LocalName));
        }

        /// <summary>
        /// SimpleIoc with what ViewModelLocator's static constructor registers, read from that
        /// constructor's IL (running it asks WPF's DesignerProperties whether the designer runs) and
        /// registered in the same order; DesignDataService, registered only in the designer, is left
        /// out. The ConfigService is not built: its constructor reads the user's saved options and
        /// applies their theme through WPF's Application.Current; the program's ConfigService over
        /// fresh options stands in (MasterDatabaseTests.Config). Then a new database is made.
        /// </summary>
        SimpleIoc LocatorOnNewDatabase(out List<Type[]> registrations)
        {
            // The static constructor is where the locator registers its classes, so its IL lists
            // them in call order.
            ConstructorInfo cctor = typeof(ViewModelLocator).TypeInitializer;
            // Raw IL bytes of the static constructor's body; tokens inside them are resolved
            // against the same module.
            byte[] il = cctor.GetMethodBody().GetILAsByteArray();
            registrations = new List<Type[]>();
            // Every byte offset is tried. The condition i + 4 < length keeps the four token bytes
            // after an opcode inside the array.
            for (int i = 0; i + 4 < il.Length; i++)
            {
                // call or callvirt of a generic method instance (a MethodSpec token, table 0x2B)
                if ((il[i] != 0x28 && il[i] != 0x6F) || il[i + 4] != 0x2B) continue;
                // The four bytes after the opcode are the metadata token, read little-endian as
                // ECMA-335 stores it, and ResolveMethod turns it into the generic instance that
                // was called.
                MethodBase method = cctor.Module.ResolveMethod(BitConverter.ToInt32(il, i + 1));
                // Only SimpleIoc.Register calls are kept. Their generic arguments are either the
                // class alone, or the service type followed by the class.
                if (method.DeclaringType == typeof(SimpleIoc) && method.Name == "Register")
                    registrations.Add(method.GetGenericArguments());
            }
            // The last generic argument is always the class built, so this drops the designer-only
            // registrations whatever service type they use.
            registrations.RemoveAll(r => r.Last() == typeof(DesignDataService));

            // A new container rather than a shared one, so each test builds its own instances.
            var ioc = new SimpleIoc();
            // Code that asks CommonServiceLocator's ServiceLocator.Current for a service now gets
            // this container.
            ServiceLocator.SetLocatorProvider(() => ioc);
            // Replays each registration by reflection in its original order. It picks the Register
            // overload with the same number of generic arguments and no parameters, so [service,
            // class] calls Register<TService, TClass>(). Single throws if no overload or several
            // fit.
            foreach (Type[] r in registrations)
                typeof(SimpleIoc).GetMethods().Single(m => m.Name == "Register" && m.GetGenericArguments().Length == r.Length && m.GetParameters().Length == 0).MakeGenericMethod(r).Invoke(ioc, null);

            // The container's registry and default key are private fields, reached here by
            // reflection.
            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            // The instance cache, keyed first by service type, then by key.
            var instances = (Dictionary<Type, Dictionary<string, object>>)typeof(SimpleIoc).GetField("_instancesRegistry", flags).GetValue(ioc);
            // Read from the container rather than written out, so the entry below uses the same
            // key that GetInstance looks up without a key.
            string key = (string)typeof(SimpleIoc).GetField("_defaultKey", flags).GetValue(ioc);
            // A transparent proxy from MasterDatabaseTests.Dialogs, typed as
            // IFenvalixDialogService, for the config object's dialogs.
            var dialogs = (IFenvalixDialogService)new MasterDatabaseTests.Dialogs().GetTransparentProxy();
            // Puts a config built by MasterDatabaseTests.Config over the temp folder into the
            // cache under the default key. This is done after replaying the registrations, so the
            // IConfigService entry holds this object and the ConfigService constructor does not
            // run.
            instances[typeof(IConfigService)] = new Dictionary<string, object> { { key, MasterDatabaseTests.Config(dir, dialogs) } };

            // Resolved only after the config entry is in place. It is kept in the field so Dispose
            // can close its connection.
            data = ioc.GetInstance<IDataService>();
            // The new file is made inside this test's temp folder; the test fails at once if
            // creation returns false.
            Assert.True(data.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            // Returned so callers resolve their view models from the same container that holds the
            // open database.
            return ioc;
        }

        /// <summary>
        /// Registered classes whose constructors need WPF itself, which does not run under Mono, with
        /// what they touch.
        /// </summary>
        static readonly Dictionary<Type, string> NeedWpf = new Dictionary<Type, string>
        {
            { typeof(MainViewModel), "DesignerProperties.GetIsInDesignMode" },
            { typeof(AnalysisViewModel), "GridLength (saved panel sizes)" },
            { typeof(SubjectEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(ProjectEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(ObjectiveEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(TaskEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(SourceEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(RepositoryEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(DocumentEditorViewModel), "GridLength (saved panel sizes)" },
            { typeof(EarlyCensusViewModel), "GridLength (saved panel sizes)" },
            { typeof(FormInfoViewModel), "creates a UserControl" },
            { typeof(Fenvalix.MainApp.TemplateEditor.InfoClassViewModel), "creates a ContentControl" },
            { typeof(V3to4UpgradeViewModel), "a list of MsgListItem, a ListBoxItem" },
            { typeof(ListEditorToolViewModel), "Application.Current" },
            { typeof(InfoViewModel), "Application.Current" },
            { typeof(EventLocationEditorViewModel), "Application.Current" },
            { typeof(MediaExplorerViewModel), "Mouse.OverrideCursor = Cursors.Wait" },
        };

        /// <summary>
        /// Builds every registered class on a new database, and expects exactly the classes in
        /// NeedWpf to fail.
        /// </summary>
        [Fact]
        public void SimpleIocBuildsEveryClassTheLocatorRegistersOnANewDatabase()
        {
            // The registrations list is reused below, so the classes tried are exactly those the
            // locator registers.
            SimpleIoc ioc = LocatorOnNewDatabase(out List<Type[]> registrations);

            var faults = new List<string>();
            // Grouped by the first generic argument, the service type or the class itself, keeping
            // the first registration of each. A type registered twice is therefore built once, as
            // its earliest registration.
            foreach (Type[] r in registrations.GroupBy(r => r[0]).Select(g => g.First()))
            {
                // The class actually constructed is the last generic argument, whichever Register
                // form was used.
                Type built = r.Last();
                try
                {
                    // IsAssignableFrom(expected, actual) passes when the resolved object is of
                    // that class or derives from it.
                    Assert.IsAssignableFrom(built, ioc.GetInstance(r[0]));
                    // A class in NeedWpf that now builds is reported, so the table lists only
                    // classes that still fail.
                    if (NeedWpf.ContainsKey(built))
                        faults.Add(built.Name + " builds after all");
                }
                catch (Exception e)
                {
                    while (e.InnerException != null) e = e.InnerException;
                    // The WPF reference assemblies have empty bodies and incomplete types.
                    if (!NeedWpf.ContainsKey(built) || !(e is InvalidProgramException || e is TypeLoadException))
                        faults.Add(built.Name + ": " + e.GetType().Name + " " + e.Message);
                }
            }
            // Lists every class that failed unexpectedly, or that built although listed, in one
            // message.
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        /// <summary>
        /// Checks that the researcher panel's view model shows the researchers stored in the
        /// database that is open.
        /// </summary>
        [Fact]
        public void ResearcherPanelListsTheResearchersOfTheOpenFile()
        {
            // The registrations are not needed here, only the container on the new database.
            SimpleIoc ioc = LocatorOnNewDatabase(out _);
            // Both researchers are inserted before the panel is resolved, and in reverse
            // alphabetical order.
            data.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Bob Jones" });
            data.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Ann Smith" });
            // Resolved from the container that holds the open database, so the panel reads the
            // same file.
            var panel = ioc.GetInstance<ResearcherViewModel>();

            // The home page's Links button sends this, then shows ExternalFilesView (WPF), which
            // holds ResearcherView and sends it again when loaded.
            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");

            // Checked after the message, so the set is judged as refreshed. The names come back in
            // alphabetical order, not in the order they were inserted.
            Assert.Equal(new[] { "Ann Smith", "Bob Jones" }, panel.ResearcherSet.Select(r => r.NAME));
        }
    }
}
