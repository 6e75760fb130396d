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
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-views-" + Guid.NewGuid().ToString("N"));
        IDataService data;

        public ViewBindingTests()
        {
            Directory.CreateDirectory(dir);
            Messenger.Default = new Messenger();
        }

        public void Dispose()
        {
            // CloseFenvalixDatabase pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            data?.GetDataAccess()?.GetSQLiteConnection()?.Dispose();
            Messenger.Default = new Messenger();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        /// <summary>
        /// 008's source folder: above this file as the compiler saw it, else above the test output
        /// or the working folder.
        /// </summary>
        static string SourceFolder([CallerFilePath] string thisFile = "")
        {
            foreach (string start in new[] { Path.GetDirectoryName(thisFile), AppDomain.CurrentDomain.BaseDirectory, Directory.GetCurrentDirectory() })
                for (var d = string.IsNullOrEmpty(start) ? null : new DirectoryInfo(start); d != null; d = d.Parent)
                    if (File.Exists(Path.Combine(d.FullName, "008_FenvalixMainApp", "src", "MainWindow.xaml")))
                        return Path.Combine(d.FullName, "008_FenvalixMainApp", "src");
            throw new DirectoryNotFoundException("008_FenvalixMainApp/src");
        }

        static IEnumerable<string> XamlFiles() => Directory.GetFiles(SourceFolder(), "*.xaml", SearchOption.AllDirectories);

        static string Xaml(string view) => File.ReadAllText(Path.Combine(SourceFolder(), view + ".xaml"));

        // A locator binding as an attribute, {Binding X, Source={StaticResource Locator}}, or as an element.
        static readonly Regex LocatorBinding = new Regex(@"\{Binding (?:Path=)?(\w+), Source=\{StaticResource Locator\}\}|<Binding Path=""(\w+)"" Source=""\{StaticResource Locator\}"" */>");

        static IEnumerable<string> LocatorNames(string xaml) => LocatorBinding.Matches(xaml).Cast<Match>().Select(m => m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value);

        [Fact]
        public void LocatorBindingsNameLocatorPropertiesAndNoViewCreatesAViewModelWithoutAParameterlessConstructor()
        {
            var faults = new List<string>();
            foreach (string file in XamlFiles())
            {
                string xaml = File.ReadAllText(file), name = Path.GetFileName(file);
                int uses = Regex.Matches(xaml, @"StaticResource Locator\}").Count;
                List<string> names = LocatorNames(xaml).ToList();
                if (names.Count != uses)
                    faults.Add(name + ": a locator binding in another form");
                faults.AddRange(names.Where(n => typeof(ViewModelLocator).GetProperty(n) == null).Select(n => name + ": no locator property " + n));

                foreach (XElement e in XDocument.Parse(xaml).Descendants().Where(e => e.Name.NamespaceName.StartsWith("clr-namespace:") && e.Name.LocalName.EndsWith("ViewModel")))
                {
                    string ns = e.Name.NamespaceName.Substring("clr-namespace:".Length).Split(';')[0];
                    Type type = typeof(ViewModelLocator).Assembly.GetType(ns + "." + e.Name.LocalName);
                    if (type == null || type.GetConstructor(Type.EmptyTypes) == null)
                        faults.Add(name + ": creates " + e.Name.LocalName + ", which has no parameterless constructor");
                }
            }
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        /// <summary>
        /// The views issue 19 names, the view model each gets and what the issue has it bind. A view
        /// gets its view model through the locator property its XAML sets as DataContext, except the
        /// views in GivenDataContext.
        /// </summary>
        static readonly (string View, Type Model, string Binds)[] Views =
        {
            ("MainWindow", typeof(MainViewModel), "SelectedTabIndex HelpCommand MainScreenVisibility OverlayScreenVisibility PlanningTabEnabled ReposTabEnabled SourcesTabEnabled InformationTabEnabled SubjectsTabEnabled ReportsTabEnabled AnalysisTabEnabled"),
            ("HomePageView", typeof(HomePageViewModel), "NewFenvalixDBCommand OpenFenvalixDBCommand ResetFenvalixDBCommand CloseApplicationCommand ShowRecentCommand ShowInfoCommand ShowExternalLinkCommand ShowOptionsCommand ShowToolsCommand ShowHelpCommand"),
            ("HelpView", typeof(HomePageViewModel), "ShowSupportCommand ShowGettingStartedCommand ShowVideosCommand ShowTutorialsCommand ShowUpdateHistoryCommand ShowSelfServeCommand EmailSupportCommand"),
            ("RecentsView", typeof(HomePageViewModel), "OpenRecentDBCommand RemoveFileCommand"),
            ("ToolsView", typeof(ToolsViewModel), "BackupToolCommand"),
            ("UpdateToolView", typeof(UpdateToolViewModel), "AutoCheckUpdates"),
            ("DocumentEditorView", typeof(DocumentEditorViewModel), "RunReportCommand ExportRecordCommand NewDocumentCommand SaveDocumentCommand CancelDocumentEditCommand"),
            ("ExtTransferView", typeof(ExtTransferViewModel), ""),
            ("ReportEditorView", typeof(ReportEditorViewModel), ""),
            ("RepositoryEditorView", typeof(RepositoryEditorViewModel), "RunReportCommand ExportRecordCommand SaveRepositoryCommand CancelRepositoryEditCommand"),
            ("RepositoryEditor", typeof(RepositoryViewModel), ""),
            ("InfoView", typeof(InfoViewModel), ""),
            ("ExternalFilesView", typeof(ExternalFilesViewModel), "CreateNewLinkCommand CreateNewGedcomCommand"),
            ("DataTransferMgrView", typeof(DataTransferMgrViewModel), ""),
            ("ReportPreviewView", typeof(ReportPreviewViewModel), ""),
            ("MediaToolView", typeof(MediaToolViewModel), "RegenThumbnailCommand RemoveMediaCommand SearchForMissingCommand ReTestFileLocCommand StopSearchCommand MediaItems SelectedMediaItems"),
            ("BulkEditorView", typeof(BulkEditorViewModel), ""),
            ("SubjectComparerView", typeof(SubjectComparerViewModel), ""),
            ("EarlyCensusWorksheet", typeof(EarlyCensusViewModel), ""),
            ("MediaGalleryViewer", typeof(MediaGalleryViewModel), ""),
            ("BackupToolView", typeof(BackupViewModel), "PerformBackupCommand"),
            ("DataCleanupToolView", typeof(DataCleanupToolViewModel), ""),
            ("EventLocationEditorView", typeof(EventLocationEditorViewModel), "ReplaceLocationCommand"),
            ("MediaExplorerView", typeof(MediaExplorerViewModel), ""),
            ("MediaPanel", typeof(MediaPanelViewModel), "UnlinkMediaCommand"),
            ("LayoutNameEditView", typeof(AnalysisViewModel), "LayoutNameText LayoutHelpText"),
            ("AdvancedSearchView", typeof(SubjectsViewModel), "SearchParametersList IsAllMatchS"),
            ("AdvancedFilterView", typeof(SubjectsViewModel), "FilterParametersList IsAllMatchF"),
            ("UserNameView", typeof(MainViewModel), "CurrentUserName UserNameCollection"),
            ("OptionsView", typeof(HomePageViewModel), "FenvalixOptionsSet"),
            ("ListEditorToolView", typeof(ListEditorToolViewModel), "MergeValuesCommand DeleteValueCommand EditItemCommand AddNewItemCommand SelectedTextItems DisplayRecordsCommand DisplayTemplatesCommand DisplayOrphanRecordsCommand DisplayDuplicateRecordsCommand"),
            ("ResearcherView", typeof(ResearcherViewModel), "ResearcherSet SetCurrentResearcherCommand"),
            ("ProjectEditorView", typeof(ProjectEditorViewModel), "RunReportCommand ExportRecordCommand SaveResearchCommand CancelResearchEditCommand"),
            ("ObjectiveEditorView", typeof(ObjectiveEditorViewModel), "RunReportCommand ExportRecordCommand NewResearchCommand SaveResearchCommand CancelResearchEditCommand"),
            ("TaskEditorView", typeof(TaskEditorViewModel), "RunReportCommand ExportRecordCommand NewResearchCommand SaveResearchCommand CancelResearchEditCommand"),
            ("SourceEditorView", typeof(SourceEditorViewModel), "RepositoryList SelectedRepositoryID EditRepositoryCommand NewRepositoryCommand SourceTemplatesList SelectedSrcTemplateCode RunReportCommand ExportRecordCommand SaveSourceCommand CancelSourceEditCommand"),
            ("SourcePanelView", typeof(SourcePanelViewModel), "SourcesList SelectedSourceID RepositoryList SelectedRepositoryID EditRepositoryCommand NewRepositoryCommand SourceTemplatesList SelectedSrcTemplateCode"),
            ("NewSubjectView", typeof(NewSubjectViewModel), "SubjectTypes SelectedSubjectType SubjectModel"),
            ("SubjectPanel", typeof(SidePanelViewModel), "SelectedSubject"),
            ("EventsPanel", typeof(SidePanelViewModel), "EventItemsSet SelectedEvent SelectedEvents AddEventCommand AddEventPersonCommand"),
            ("FamilyPanel", typeof(SidePanelViewModel), "FamilyItemsSet SelectedFamily SelectedFamilys AddFamilyCommand"),
            ("TemplateEditor/TemplatesMainView", typeof(Fenvalix.MainApp.TemplateEditor.TemplatesMainViewModel), ""),
            ("TemplateEditor/SourceTemplateView", typeof(Fenvalix.MainApp.TemplateEditor.SourceTemplateViewModel), "SourceTemplateCollection SelectedSourceTemplate CiteFieldTypeCollection SourceFieldDescCollection SaveSourceTemplate CancelSourceTemplate SaveCFieldDescs CancelCFieldDescs"),
            ("TemplateEditor/TemplateView", typeof(Fenvalix.MainApp.TemplateEditor.TemplateViewModel), "NavItemsCollection SelectedItem AddTemplate DeleteTemplate MoveTemplateUp MoveTemplateDown"),
        };

        /// <summary>
        /// Views whose view model their code-behind sets, the view hosting them gives, or the code
        /// opening them (AnalysisViewModel, NavigatedViewModel) hands over.
        /// </summary>
        static readonly string[] GivenDataContext = { "MainWindow", "HomePageView", "HelpView", "MediaPanel", "LayoutNameEditView", "AdvancedSearchView", "AdvancedFilterView", "UserNameView", "OptionsView",
            "ProjectEditorView", "ObjectiveEditorView", "TaskEditorView", "SourceEditorView", "SourcePanelView", "EventsPanel" };

        [Fact]
        public void NamedViewsGetTheirViewModelAndBindOnlyItsCommands()
        {
            var faults = new List<string>();
            foreach (var (view, model, binds) in Views)
            {
                string xaml = Xaml(view);
                if (!GivenDataContext.Contains(view))
                {
                    XElement root = XDocument.Parse(xaml).Root;
                    XElement binding = root.Elements().FirstOrDefault(e => e.Name.LocalName.EndsWith(".DataContext"))?.Elements().SingleOrDefault();
                    string locatorName = root.Attribute("DataContext") != null ? LocatorNames((string)root.Attribute("DataContext")).FirstOrDefault()
                        : (string)binding?.Attribute("Source") == "{StaticResource Locator}" ? (string)binding.Attribute("Path") : null;
                    if (locatorName == null || typeof(ViewModelLocator).GetProperty(locatorName)?.PropertyType != model)
                        faults.Add(view + " gets no " + model.Name + " from the locator");
                }
                foreach (string command in Regex.Matches(xaml, @"Command=""\{Binding (?:Path=)?(\w+)").Cast<Match>().Select(m => m.Groups[1].Value))
                    if (!typeof(ICommand).IsAssignableFrom(model.GetProperty(command)?.PropertyType))
                        faults.Add(view + " binds " + command + ", no command of " + model.Name);
                foreach (string name in binds.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                    if (model.GetProperty(name) == null || !Regex.IsMatch(xaml, @"\{Binding (Path=)?" + name + @"\b"))
                        faults.Add(view + " does not bind " + name);
            }
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        [Fact]
        public void MainWindowHostsEachScreenInTheTabOfItsScreenType()
        {
            XElement tabs = XDocument.Parse(Xaml("MainWindow")).Descendants().Single(e => e.Name.LocalName == "DXTabControl");
            Assert.Equal("{Binding SelectedTabIndex}", (string)tabs.Attribute("SelectedIndex"));
            var screens = new Dictionary<EClzScreenTypes, string>
            {
                { EClzScreenTypes.Home, "HomePageView" }, { EClzScreenTypes.Planning, "PlanningView" }, { EClzScreenTypes.Repositories, "RepositoriesView" },
                { EClzScreenTypes.Sources, "SourcesView" }, { EClzScreenTypes.Information_Records, "DocumentsView" }, { EClzScreenTypes.Subjects, "SubjectsView" },
                { EClzScreenTypes.Reports, "ReportsView" }, { EClzScreenTypes.Analysis, "AnalysisView" },
            };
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
            ConstructorInfo cctor = typeof(ViewModelLocator).TypeInitializer;
            byte[] il = cctor.GetMethodBody().GetILAsByteArray();
            registrations = new List<Type[]>();
            for (int i = 0; i + 4 < il.Length; i++)
            {
                // call or callvirt of a generic method instance (a MethodSpec token, table 0x2B)
                if ((il[i] != 0x28 && il[i] != 0x6F) || il[i + 4] != 0x2B) continue;
                MethodBase method = cctor.Module.ResolveMethod(BitConverter.ToInt32(il, i + 1));
                if (method.DeclaringType == typeof(SimpleIoc) && method.Name == "Register")
                    registrations.Add(method.GetGenericArguments());
            }
            registrations.RemoveAll(r => r.Last() == typeof(DesignDataService));

            var ioc = new SimpleIoc();
            ServiceLocator.SetLocatorProvider(() => ioc);
            foreach (Type[] r in registrations)
                typeof(SimpleIoc).GetMethods().Single(m => m.Name == "Register" && m.GetGenericArguments().Length == r.Length && m.GetParameters().Length == 0).MakeGenericMethod(r).Invoke(ioc, null);

            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            var instances = (Dictionary<Type, Dictionary<string, object>>)typeof(SimpleIoc).GetField("_instancesRegistry", flags).GetValue(ioc);
            string key = (string)typeof(SimpleIoc).GetField("_defaultKey", flags).GetValue(ioc);
            var dialogs = (IFenvalixDialogService)new MasterDatabaseTests.Dialogs().GetTransparentProxy();
            instances[typeof(IConfigService)] = new Dictionary<string, object> { { key, MasterDatabaseTests.Config(dir, dialogs) } };

            data = ioc.GetInstance<IDataService>();
            Assert.True(data.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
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

        [Fact]
        public void SimpleIocBuildsEveryClassTheLocatorRegistersOnANewDatabase()
        {
            SimpleIoc ioc = LocatorOnNewDatabase(out List<Type[]> registrations);

            var faults = new List<string>();
            foreach (Type[] r in registrations.GroupBy(r => r[0]).Select(g => g.First()))
            {
                Type built = r.Last();
                try
                {
                    Assert.IsAssignableFrom(built, ioc.GetInstance(r[0]));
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
            Assert.True(faults.Count == 0, string.Join(Environment.NewLine, faults));
        }

        [Fact]
        public void ResearcherPanelListsTheResearchersOfTheOpenFile()
        {
            SimpleIoc ioc = LocatorOnNewDatabase(out _);
            data.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Bob Jones" });
            data.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Ann Smith" });
            var panel = ioc.GetInstance<ResearcherViewModel>();

            // The home page's Links button sends this, then shows ExternalFilesView (WPF), which
            // holds ResearcherView and sends it again when loaded.
            Messenger.Default.Send("REFRESH THE EXTERNAL FILES LIST");

            Assert.Equal(new[] { "Ann Smith", "Bob Jones" }, panel.ResearcherSet.Select(r => r.NAME));
        }
    }
}
