/*
 * Builds the application's dependency-injection container and makes its contents available to XAML
 * bindings. The static constructor sets up the container in this order: it points
 * CommonServiceLocator at SimpleIoc.Default, registers the core services, chooses an IDataService
 * implementation from design mode and DB_PROVIDER, registers the domain services and then
 * registers the view models. Each instance property reads its type through ServiceLocator.Current
 * every time it is read, so every locator instance created from XAML uses the one shared
 * container. CleanTemplateModels removes the registrations of the template-editor view models and
 * can register them again, which changes what the template properties resolve.
 */
using CommonServiceLocator;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using Fenvalix.MainApp.TemplateEditor;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// This class contains static references to all the view models in the
    /// application and provides an entry point for the bindings.
    /// </summary>
    public class ViewModelLocator
    {
        //Should we use SQLite (true) or MS Jet?
        public const DBProviderType DB_PROVIDER = DBProviderType.SQLite;

        /// <summary>
        /// Initializes a new instance of the ViewModelLocator class.
        /// </summary>
        public ViewModelLocator()
        {
        }

        //Registers the services and ViewModels
        static ViewModelLocator()
        {  
            //register the SimpleIoc as the ServiceLocatorProvider for the CommonLibrary
            ServiceLocator.SetLocatorProvider(() => SimpleIoc.Default);

            //Register core services
            SimpleIoc.Default.Register<IConfigService, ConfigService>();
            // The core services are registered first and bound through their interfaces. The
            // DialogSvc, ConfigSvc, BackupSvc and MediaSvc properties below each return whichever
            // class is bound here, for example FenvalixDialogService for IFenvalixDialogService.
            SimpleIoc.Default.Register<IFenvalixDialogService, FenvalixDialogService>();
            SimpleIoc.Default.Register<IBackupService, BackupService>();
            SimpleIoc.Default.Register<IMediaService, MediaService>();
            SimpleIoc.Default.Register<ILicenseService, LicenseService>();

            // IsInDesignMode is read only once, because a static constructor runs once per
            // application domain. A designer session therefore gets DesignDataService as its
            // IDataService, and the SQLite branch below is never reached.
            if (DesignerHelper.IsInDesignMode)
            {
                // In design mode the designer gets DesignDataService for IDataService, so
                // design-time views do not open the SQLite store.
                SimpleIoc.Default.Register<IDataService, DesignDataService>();
            }
            else
            {
                // DB_PROVIDER is a const, so this test is settled at compile time. Other code that
                // reads the constant gets the value compiled in and does not trigger this static
                // constructor.
                if (DB_PROVIDER == DBProviderType.SQLite)
                    SimpleIoc.Default.Register<IDataService, SQLiteDataService>();
            }

            // Register the service
            SimpleIoc.Default.Register<INewsService, NewsService>();
            // These domain services come after the IDataService choice in source order. Each
            // interface is bound to one concrete class, and only IReportService has a matching
            // property on this locator.
            SimpleIoc.Default.Register<IEventService, EventService>();
            SimpleIoc.Default.Register<IPeopleService, PeopleService>();
            SimpleIoc.Default.Register<ISourceService, SourceService>();
            SimpleIoc.Default.Register<IFamilyService, FamilyService>();
            // The class is written as ReportService.ReportService because the imported
            // Fenvalix.ReportService namespace has the same name as the class. The qualifier
            // selects the class inside that namespace.
            SimpleIoc.Default.Register<IReportService, ReportService.ReportService>();
            SimpleIoc.Default.Register<IAnalysisService, AnalysisService>();
            SimpleIoc.Default.Register<IExtDataService, ExtDataService>();
            SimpleIoc.Default.Register<INewsService, NewsService>();

            // Register the ViewModels
            SimpleIoc.Default.Register<MainViewModel>();
            // These are the page view models. Each one has a matching property ending in Page in
            // the binding region below, for example SourcesViewModel through SourcesPage.
            SimpleIoc.Default.Register<PlanningViewModel>();
            SimpleIoc.Default.Register<RepositoriesViewModel>();
            SimpleIoc.Default.Register<SourcesViewModel>();
            SimpleIoc.Default.Register<DocumentsViewModel>();
            SimpleIoc.Default.Register<SubjectsViewModel>();
            SimpleIoc.Default.Register<ReportsViewModel>();
            SimpleIoc.Default.Register<AnalysisViewModel>();

            // These are the panel, editor, selector and wizard view models. Several of them are
            // read through properties whose names differ from their types, so a binding must use
            // the property name and not the type name.
            SimpleIoc.Default.Register<SubjectSelectorViewModel>();
            SimpleIoc.Default.Register<PlanningPanelViewModel>();
            SimpleIoc.Default.Register<SubjectEditorViewModel>();
            SimpleIoc.Default.Register<DocumentSelectorViewModel>();
            SimpleIoc.Default.Register<NewSubjectViewModel>();
            SimpleIoc.Default.Register<ExternalFilesViewModel>();
            SimpleIoc.Default.Register<MergeWizardViewModel>();
            SimpleIoc.Default.Register<TemplateSelectorViewModel>();
            SimpleIoc.Default.Register<DataTransferMgrViewModel>();
            SimpleIoc.Default.Register<ObjectiveSelectorViewModel>();
            SimpleIoc.Default.Register<ProjectEditorViewModel>();
            SimpleIoc.Default.Register<ObjectiveEditorViewModel>();
            SimpleIoc.Default.Register<TaskEditorViewModel>();
            SimpleIoc.Default.Register<SourceEditorViewModel>();
            SimpleIoc.Default.Register<RepositoryEditorViewModel>();
            SimpleIoc.Default.Register<ReportEditorViewModel>();
            SimpleIoc.Default.Register<ReportPreviewViewModel>();
            SimpleIoc.Default.Register<DocumentEditorViewModel>();
            SimpleIoc.Default.Register<FormInfoViewModel>();
            SimpleIoc.Default.Register<FormStyleViewModel>();
            SimpleIoc.Default.Register<GridStyleViewModel>();
            SimpleIoc.Default.Register<GridStylePageViewModel>();
            SimpleIoc.Default.Register<SidePanelViewModel>();
            // ATMOverrideViewModel is read through ATMOverrideContext. Like the other view models
            // in this block, it is registered without an interface.
            SimpleIoc.Default.Register<ATMOverrideViewModel>();
            SimpleIoc.Default.Register<SourcePanelViewModel>();
            SimpleIoc.Default.Register<MediaPanelViewModel>();
            SimpleIoc.Default.Register<MediaViewerViewModel>();
            SimpleIoc.Default.Register<RepositoryViewModel>();
            SimpleIoc.Default.Register<V3to4UpgradeViewModel>();
            SimpleIoc.Default.Register<HomePageViewModel>();
            SimpleIoc.Default.Register<AdvancedOptionsViewModel>();
            SimpleIoc.Default.Register<ExtTransferViewModel>();
            SimpleIoc.Default.Register<ToolsViewModel>();
            // ResearcherViewModel is the last entry in this group and is read through
            // ResearcherPanelContext.
            SimpleIoc.Default.Register<ResearcherViewModel>();

            //Maint Tools
            SimpleIoc.Default.Register<BulkEditorViewModel>();
            // The maintenance tool view models are read through the SideTools properties and
            // through LicenseInfoContext, InfoOverviewContext, ResetPathContext and
            // WrkbookOutputContext. Several of those property names differ from their type names.
            SimpleIoc.Default.Register<BackupViewModel>();
            SimpleIoc.Default.Register<ListEditorToolViewModel>();
            SimpleIoc.Default.Register<MediaToolViewModel>();
            SimpleIoc.Default.Register<MRUToolViewModel>();
            SimpleIoc.Default.Register<UpdateToolViewModel>();
            SimpleIoc.Default.Register<DataCleanupToolViewModel>();
            SimpleIoc.Default.Register<LicenseInfoViewModel>();
            SimpleIoc.Default.Register<ResetFileLocationViewModel>();
            SimpleIoc.Default.Register<InfoViewModel>();
            SimpleIoc.Default.Register<SynchronizationViewModel>();
            // WorkbookOutputViewModel is reached through the property spelled
            // WrkbookOutputContext, so a binding path must use that spelling.
            SimpleIoc.Default.Register<WorkbookOutputViewModel>();

            //Report Support
            SimpleIoc.Default.Register<ReportSelectorViewModel>();

            // Template Editor ViewModels
            SimpleIoc.Default.Register<TemplatesMainViewModel>(); 
            // TemplateViewModel through InfoClassSideViewModel are the fifteen types that
            // CleanTemplateModels unregisters and, when reset is true, registers again in this
            // same order. TemplatesMainViewModel, registered just above, is not touched by that
            // method.
            SimpleIoc.Default.Register<TemplateViewModel>();
            SimpleIoc.Default.Register<BlankEditViewModel>();
            SimpleIoc.Default.Register<TemplateFillListViewModel>();
            SimpleIoc.Default.Register<TemplateGroupColumnBldrViewModel>(); 
            SimpleIoc.Default.Register<BlankEditViewModel2>();
            SimpleIoc.Default.Register<TemplateDetailsViewModel>();
            SimpleIoc.Default.Register<TemplateCommonViewModel>(); 
            SimpleIoc.Default.Register<EventsRolesViewModel>();
            SimpleIoc.Default.Register<InfoClassViewModel>();
            SimpleIoc.Default.Register<PlaceFormatViewModel>();
            SimpleIoc.Default.Register<SourceTemplateViewModel>();
            SimpleIoc.Default.Register<TEInfoDescGridPageViewModel>();
            SimpleIoc.Default.Register<TEInfoDescFormViewModel>();
            // NewsViewModel is a view model registered without an interface and is separate from
            // the INewsService binding made earlier. It is one of the types that
            // CleanTemplateModels removes.
            SimpleIoc.Default.Register<NewsViewModel>();
            SimpleIoc.Default.Register<InfoClassSideViewModel>();

            //Results
            SimpleIoc.Default.Register<AnalysisViewModel>();
            // The result view models are read through the Subpages properties.
            // EventLocationEditorViewModel is the exception: it is read through
            // EventLocationEditorContext among the template properties, but CleanTemplateModels
            // does not touch it.
            SimpleIoc.Default.Register<EarlyCensusViewModel>();
            SimpleIoc.Default.Register<MediaGalleryViewModel>();
            SimpleIoc.Default.Register<MediaExplorerViewModel>();
            SimpleIoc.Default.Register<SubjectComparerViewModel>();
            SimpleIoc.Default.Register<EventLocationEditorViewModel>();
        }

        #region Binding Properties - Method for accessing the VMs from XAML
                
        //Main VM
        public MainViewModel MainVM
        {
            get
            {
                // ServiceLocator.Current calls the provider delegate set in the static constructor
                // on every access. That delegate returns SimpleIoc.Default, so each read of this
                // property goes to the container again.
                return ServiceLocator.Current.GetInstance<MainViewModel>();
            }
        }

        //Dialog Service
        public IFenvalixDialogService DialogSvc
        {
            get
            {
                // A binding on this property receives the service through its interface, so it
                // only sees what IFenvalixDialogService declares. The concrete class is chosen by
                // the registration in the static constructor.
                return ServiceLocator.Current.GetInstance<IFenvalixDialogService>();
            }
        }

        //Config Service
        public IConfigService ConfigSvc
        {
            get
            {
                // This resolves IConfigService, which is bound to ConfigService among the core
                // services.
                return ServiceLocator.Current.GetInstance<IConfigService>();
            }
        }

        //Backup Service
        public IBackupService BackupSvc
        {
            get
            {
                return ServiceLocator.Current.GetInstance<IBackupService>();
            }
        }

        //Media Service
        public IMediaService MediaSvc
        {
            get
            {
                return ServiceLocator.Current.GetInstance<IMediaService>();
            }
        }

        //Report Service
        public IReportService ReportSvc
        {
            get
            {
                // This resolves IReportService, which is bound to ReportService.ReportService.
                // IDataService and the other domain services have no property on this class.
                return ServiceLocator.Current.GetInstance<IReportService>();
            }
        }

        //Data Panels
        public ExternalFilesViewModel ExternalFilesPanelContext
        {
            get
            {
                // ExternalFilesViewModel is read under a name ending in PanelContext, which
                // follows the Data Panels grouping rather than the type name.
                return ServiceLocator.Current.GetInstance<ExternalFilesViewModel>();
            }
        }

        //Templates
        public TemplateSelectorViewModel TemplateSelectorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TemplateSelectorViewModel>();
            }
        }
        /// <summary>
        /// This resolves RepositoryViewModel. That is a separate registration from
        /// RepositoriesViewModel, which RepositoriesPage reads.
        /// </summary>
        public RepositoryViewModel RepositoryPanelContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<RepositoryViewModel>();
            }
        }

        //Pages
        public PlanningViewModel PlanningPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<PlanningViewModel>();
            }
        }
        public RepositoriesViewModel RepositoriesPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<RepositoriesViewModel>();
            }
        }
        public SourcesViewModel SourcesPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SourcesViewModel>();
            }
        }
        public DocumentsViewModel DocumentsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<DocumentsViewModel>();
            }
        }
        public SubjectsViewModel SubjectsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SubjectsViewModel>();
            }
        }
        public ReportsViewModel ReportsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ReportsViewModel>();
            }
        }
        public AnalysisViewModel AnalysisPage
        {
            get
            {
                // AnalysisDataContext further down reads the same AnalysisViewModel type, so both
                // properties go through the same registration.
                return ServiceLocator.Current.GetInstance<AnalysisViewModel>();
            }
        }

        //Subpages
        public EarlyCensusViewModel EarlyCensusContext
        {
            get
            {
                // EarlyCensusViewModel was registered in the Results group of the static
                // constructor. The same is true of the three properties that follow.
                return ServiceLocator.Current.GetInstance<EarlyCensusViewModel>();
            }
        }
        public MediaGalleryViewModel MediaGalleryContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MediaGalleryViewModel>();
            }
        }
        public MediaExplorerViewModel MediaExplorerContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MediaExplorerViewModel>();
            }
        }
        public SubjectComparerViewModel SubjectComparerContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SubjectComparerViewModel>();
            }
        }

        //Side Panels
        public DocumentEditorViewModel DocumentEditorContext
        {
            get
            {
                // DocumentEditorViewModel and SubjectEditorViewModel are read here under the Side
                // Panels grouping, although they are registered in the general view-model block.
                return ServiceLocator.Current.GetInstance<DocumentEditorViewModel>();
            }
        }
        public SubjectEditorViewModel SubjectEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SubjectEditorViewModel>();
            }
        }

        public DocumentSelectorViewModel DocumentSelectorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<DocumentSelectorViewModel>();
            }
        }
        public NewSubjectViewModel NewSubjectContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<NewSubjectViewModel>();
            }
        }
        public MergeWizardViewModel MergeWizardContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MergeWizardViewModel>();
            }
        }
        
        /// <summary>
        /// Despite its name, this property resolves PlanningPanelViewModel, so a binding must use
        /// this name to reach that type.
        /// </summary>
        public PlanningPanelViewModel TaskPanelContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<PlanningPanelViewModel>();
            }
        }
        /// <summary>
        /// This resolves ObjectiveSelectorViewModel. The property name shortens Selector to Select.
        /// </summary>
        public ObjectiveSelectorViewModel ObjectiveSelectContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ObjectiveSelectorViewModel>();
            }
        }
        public AdvancedOptionsViewModel AdvancedOptionsContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<AdvancedOptionsViewModel>();
            }
        }
        
        public BulkEditorViewModel BulkEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<BulkEditorViewModel>();
            }
        }
        /// <summary>
        /// This is the second property for AnalysisViewModel, alongside AnalysisPage, and both read
        /// the same type from the container.
        /// </summary>
        public AnalysisViewModel AnalysisDataContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<AnalysisViewModel>();
            }
        }
       
        public ProjectEditorViewModel ProjectEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ProjectEditorViewModel>();
            }
        }
        public ObjectiveEditorViewModel ObjectiveEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ObjectiveEditorViewModel>();
            }
        }
        public TaskEditorViewModel TaskEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TaskEditorViewModel>();
            }
        }

        //Importers & Exports
        public ExtTransferViewModel ExtTransferContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ExtTransferViewModel>();
            }
        }

        //Tools
        public ToolsViewModel MaintToolPanelContext
        {
            get
            {
                // The name MaintToolPanelContext resolves ToolsViewModel, which is registered in
                // the general view-model block and not among the maintenance tools.
                return ServiceLocator.Current.GetInstance<ToolsViewModel>();
            }
        }

        //Researcher
        public ResearcherViewModel ResearcherPanelContext
        {
            get
            {
                // This resolves ResearcherViewModel. The editor properties that follow also sit
                // under the Researcher grouping, but they resolve their own separate types.
                return ServiceLocator.Current.GetInstance<ResearcherViewModel>();
            }
        }
        public SourceEditorViewModel SourceEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SourceEditorViewModel>();
            }
        }
        public RepositoryEditorViewModel RepositoryEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<RepositoryEditorViewModel>();
            }
        }
        public ReportEditorViewModel ReportEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ReportEditorViewModel>();
            }
        }

        /// <summary>
        /// The name says viewer, but the type resolved is ReportPreviewViewModel.
        /// </summary>
        public ReportPreviewViewModel ReportViewerContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ReportPreviewViewModel>();
            }
        }

        public FormInfoViewModel FormInfoContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<FormInfoViewModel>();
            }
        }
        /// <summary>
        /// This resolves SidePanelViewModel. SourcePanelContext and MediaSidePanelContext below
        /// resolve their own separate panel types.
        /// </summary>
        public SidePanelViewModel DocSidePanelContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SidePanelViewModel>();
            }
        }
        public SourcePanelViewModel SourcePanelContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SourcePanelViewModel>();
            }
        }
        public ATMOverrideViewModel ATMOverrideContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ATMOverrideViewModel>();
            }
        }
        public DataTransferMgrViewModel DataTransferMgrContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<DataTransferMgrViewModel>();
            }
        }
        /// <summary>
        /// This resolves ResetFileLocationViewModel, which is registered with the maintenance
        /// tools.
        /// </summary>
        public ResetFileLocationViewModel ResetPathContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ResetFileLocationViewModel>();
            }
        }
        public MediaPanelViewModel MediaSidePanelContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MediaPanelViewModel>();
            }
        }
        public FormStyleViewModel FormStyleContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<FormStyleViewModel>();
            }
        }
        /// <summary>
        /// This resolves InfoViewModel. It is different from InfoClassViewModel, which
        /// CleanTemplateModels manages.
        /// </summary>
        public InfoViewModel InfoOverviewContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<InfoViewModel>();
            }
        }
        public GridStyleViewModel GridStyleContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<GridStyleViewModel>();
            }
        }
        /// <summary>
        /// This resolves GridStylePageViewModel. GridStyleContext above resolves
        /// GridStyleViewModel, a separate registration.
        /// </summary>
        public GridStylePageViewModel GridPageContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<GridStylePageViewModel>();
            }
        }
        public MediaViewerViewModel MediaViewerContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MediaViewerViewModel>();
            }
        }
        /// <summary>
        /// The name LinkSelectionContext resolves SubjectSelectorViewModel.
        /// </summary>
        public SubjectSelectorViewModel LinkSelectionContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SubjectSelectorViewModel>();
            }
        }
        public V3to4UpgradeViewModel V3to4UpgradeContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<V3to4UpgradeViewModel>();
            }
        }
        /// <summary>
        /// HomePageViewContext resolves HomePageViewModel, which is registered near the end of the
        /// general view-model block.
        /// </summary>
        public HomePageViewModel HomePageViewContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<HomePageViewModel>();
            }
        }

        //SideTools
        public BackupViewModel BackupToolContext
        {
            get
            {
                // BackupViewModel, the view model, is a separate type from the IBackupService that
                // BackupSvc returns.
                return ServiceLocator.Current.GetInstance<BackupViewModel>();
            }
        }
        public SynchronizationViewModel SynchronizationContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SynchronizationViewModel>();
            }
        }
        public ListEditorToolViewModel ListEditorToolContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<ListEditorToolViewModel>();
            }
        }
        public MediaToolViewModel MediaToolContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MediaToolViewModel>();
            }
        }
        public MRUToolViewModel MRUToolContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<MRUToolViewModel>();
            }
        }
        public UpdateToolViewModel UpdateToolContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<UpdateToolViewModel>();
            }
        }

        public DataCleanupToolViewModel DataCleanupToolContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<DataCleanupToolViewModel>();
            }
        }
        public LicenseInfoViewModel LicenseInfoContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<LicenseInfoViewModel>();
            }
        }

        /// <summary>
        /// The property name is spelled Wrkbook while the type is WorkbookOutputViewModel. XAML
        /// binding paths must match this spelling.
        /// </summary>
        public WorkbookOutputViewModel WrkbookOutputContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<WorkbookOutputViewModel>();
            }
        }
        
        //report Support
        public ReportSelectorViewModel ReportSelectorContext
        {
            get
            {
                // ReportSelectorViewModel is the only type registered under the Report Support
                // heading.
                return ServiceLocator.Current.GetInstance<ReportSelectorViewModel>();
            }
        }

        //Template Editor Items
        public TemplatesMainViewModel TemplatesMainContext
        {
            get
            {
                // CleanTemplateModels does not unregister TemplatesMainViewModel, so this property
                // keeps resolving whatever value reset is given.
                return ServiceLocator.Current.GetInstance<TemplatesMainViewModel>();
            }
        }

        //Template VMs
        public TemplateViewModel TemplatePage
        {
            get
            {
                // After CleanTemplateModels(true), this read resolves the newly made registration.
                // Any view that already holds an object from an earlier read keeps that object,
                // because the method does not touch views.
                return ServiceLocator.Current.GetInstance<TemplateViewModel>();
            }
        }
        public TemplateFillListViewModel TemplateFillListVM
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TemplateFillListViewModel>();
            }
        }
        public BlankEditViewModel BlankTemplateEditor
        {
            get
            {
                return ServiceLocator.Current.GetInstance<BlankEditViewModel>();
            }
        }
        public TemplateGroupColumnBldrViewModel TemplateColBldrVM
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TemplateGroupColumnBldrViewModel>();
            }
        }
        public BlankEditViewModel2 BlankTemplateEditor2
        {
            get
            {
                return ServiceLocator.Current.GetInstance<BlankEditViewModel2>();
            }
        }
        /// <summary>
        /// Despite the name EventsPage, this property resolves EventsRolesViewModel, one of the
        /// fifteen types that CleanTemplateModels manages.
        /// </summary>
        public EventsRolesViewModel EventsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<EventsRolesViewModel>();
            }
        }
        public InfoClassViewModel InfoClassPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<InfoClassViewModel>();
            }
        }
        public PlaceFormatViewModel PlaceFormatEditor
        {
            get
            {
                return ServiceLocator.Current.GetInstance<PlaceFormatViewModel>();
            }
        }
        public SourceTemplateViewModel SourceTemplateEditor
        {
            get
            {
                return ServiceLocator.Current.GetInstance<SourceTemplateViewModel>();
            }
        }
        public TEInfoDescFormViewModel InfoDescFormEditor
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TEInfoDescFormViewModel>();
            }
        }
        /// <summary>
        /// This property is placed among the template properties, but its type is registered in the
        /// Results group and is absent from CleanTemplateModels, so it stays resolvable after that
        /// method runs.
        /// </summary>
        public EventLocationEditorViewModel EventLocationEditorContext
        {
            get
            {
                return ServiceLocator.Current.GetInstance<EventLocationEditorViewModel>();
            }
        }
        public TEInfoDescGridPageViewModel InfoDescGridPageEditor
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TEInfoDescGridPageViewModel>();
            }
        }
        public TemplateCommonViewModel TemplateCommonPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TemplateCommonViewModel>();
            }
        }
        public TemplateDetailsViewModel TemplateDetailsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<TemplateDetailsViewModel>();
            }
        }
        /// <summary>
        /// This resolves the NewsViewModel view model, not the INewsService registration. Its
        /// availability follows the reset flag passed to CleanTemplateModels.
        /// </summary>
        public NewsViewModel NewsPage
        {
            get
            {
                return ServiceLocator.Current.GetInstance<NewsViewModel>();
            }
        }
        public InfoClassSideViewModel InfoClassSideContext
        {
            get
            {
                // InfoClassSideViewModel is the last type in CleanTemplateModels' lists, and this
                // property is the last binding in the region.
                return ServiceLocator.Current.GetInstance<InfoClassSideViewModel>();
            }
        }

        #endregion Binding Properties - Method for accessing the VMs from XAML

        //Remove template models from memory - called in cleanup to make sure things are fresh 
        //AND in Add-Template when a new template is added to repository
        public static void CleanTemplateModels(bool reset)
        {
            // Every screen model of the template editor is unregistered here. MainViewModel, which
            // MainVM gives the main window, is not one of them. With reset false, none of these
            // types is registered again by this method. Each binding property that resolves one of
            // them then has no registration to resolve until something registers the type again.
            SimpleIoc.Default.Unregister<TemplateViewModel>();
                        
            // Because this is a static method, its first call triggers the static constructor if
            // that has not yet run. The fifteen registrations it removes are therefore in place
            // before they are removed.
            SimpleIoc.Default.Unregister<BlankEditViewModel>();
            SimpleIoc.Default.Unregister<TemplateFillListViewModel>();
            SimpleIoc.Default.Unregister<TemplateGroupColumnBldrViewModel>();
            SimpleIoc.Default.Unregister<BlankEditViewModel2>();
            SimpleIoc.Default.Unregister<TemplateDetailsViewModel>();
            SimpleIoc.Default.Unregister<TemplateCommonViewModel>();
            SimpleIoc.Default.Unregister<EventsRolesViewModel>();
            SimpleIoc.Default.Unregister<InfoClassViewModel>();
            SimpleIoc.Default.Unregister<PlaceFormatViewModel>();
            SimpleIoc.Default.Unregister<SourceTemplateViewModel>();
            SimpleIoc.Default.Unregister<TEInfoDescGridPageViewModel>();
            SimpleIoc.Default.Unregister<TEInfoDescFormViewModel>();
            SimpleIoc.Default.Unregister<NewsViewModel>();
            // All fifteen types are unregistered before the reset branch runs. As a result, no
            // registration from before the call remains when the branch registers the types again.
            SimpleIoc.Default.Unregister<InfoClassSideViewModel>();

            // When reset is true, the same fifteen types are registered again in the order the
            // static constructor used. For example, CleanTemplateModels(true) followed by a read
            // of TemplatePage resolves TemplateViewModel from the new registration.
            if (reset)
            {
                //These VMs are re-registered when a new template
                //is created and selected - reset flag is toggled
                SimpleIoc.Default.Register<TemplateViewModel>();
                                
                SimpleIoc.Default.Register<BlankEditViewModel>();
                SimpleIoc.Default.Register<TemplateFillListViewModel>();
                SimpleIoc.Default.Register<TemplateGroupColumnBldrViewModel>();
                SimpleIoc.Default.Register<BlankEditViewModel2>();
                SimpleIoc.Default.Register<TemplateDetailsViewModel>();
                SimpleIoc.Default.Register<TemplateCommonViewModel>();
                SimpleIoc.Default.Register<EventsRolesViewModel>();
                SimpleIoc.Default.Register<InfoClassViewModel>();
                SimpleIoc.Default.Register<PlaceFormatViewModel>();
                SimpleIoc.Default.Register<SourceTemplateViewModel>();
                SimpleIoc.Default.Register<TEInfoDescGridPageViewModel>();
                SimpleIoc.Default.Register<TEInfoDescFormViewModel>();
                SimpleIoc.Default.Register<NewsViewModel>();
                SimpleIoc.Default.Register<InfoClassSideViewModel>();
            }
        }

        /// <summary>
        /// This static method has an empty body. Calling it triggers the static constructor if that
        /// has not yet run and changes nothing else.
        /// </summary>
        public static void Cleanup()
        {
        }

        /// <summary>
        /// The enum is nested inside the locator, so other code names it
        /// ViewModelLocator.DBProviderType. Only the SQLite member has a registration branch in the
        /// static constructor.
        /// </summary>
        public enum DBProviderType
        {
            /// <summary>
            /// With DB_PROVIDER set to MS_Jet and design mode off, the static constructor registers
            /// no IDataService.
            /// </summary>
            MS_Jet,
            SQLite
        }
    }
}
