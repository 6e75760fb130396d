using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The starting rows of the master database, read as the screens and editors read them on a new
    /// file made by CreateNewDatabase. The screens are the view models ViewModelLocator registers;
    /// where the program goes on through MainViewModel and a WPF editor view (RecordEditRequested,
    /// the editor views' Initialize), the tests make the calls beneath them in the same order.
    /// </summary>
    [Collection("DataAccess")]
    public class StartingRowsTests : NewFileTests
    {
        readonly List<EditRecordRequestMessage> requests = new List<EditRecordRequestMessage>();
        readonly List<object> screens = new List<object>();

        public StartingRowsTests() : base("fenvalix-rows-", "family.clz")
        {
            Messenger.Default.Register<EditRecordRequestMessage>(this, requests.Add);
        }

        public override void Dispose()
        {
            Messenger.Default.Unregister(this);
            // The screens registered for the messenger's messages (a later test's shutdown question).
            foreach (object screen in screens) Messenger.Default.Unregister(screen);
            base.Dispose();
        }

        /// <summary>
        /// What the SelectedTreeItem setter keeps before its ProcessViewNavigation, which builds the
        /// WPF grid views (MainGridView) and cannot run here.
        /// </summary>
        internal static void Select<T>(NavigatedViewModel<T> screen, NavTreeModel node)
        {
            typeof(NavigatedViewModel<T>).GetField("_SelectedTreeItem", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(screen, node);
        }

        /// <summary>
        /// The New command's step after ExtractGridColumnDetails, which reads the WPF grid.
        /// </summary>
        static void New<T>(NavigatedViewModel<T> screen)
        {
            typeof(NavigatedViewModel<T>).GetMethod("AddNewItem", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(screen, null);
        }

        [Fact]
        public void PlanningTreeHasItsNodesAndANewProjectIsSaved()
        {
            var planning = new PlanningViewModel(service, dialogs, config, media, null);
            screens.Add(planning);
            planning.GetNavData(false);
            Assert.Equal(new[] { Constants.PROJECTS_GROUP, Constants.RESEARCH_OBJECTIVES_GROUP, Constants.RESEARCH_TASKS_GROUP },
                planning.ViewNavigation.Select(n => n.ItemID));

            Select(planning, planning.ViewNavigation[0]);
            // RefreshDataList and GetGridList, as the screen loads its list.
            service.RefreshPlanningList(EListControlTypes.Grid, Constants.PROJECTS_GROUP);
            planning.GridItemsSet = service.GetPlanningListItems();
            Assert.True(planning.NewItemCommand.CanExecute(null));
            New(planning);
            EditRecordRequestMessage request = requests.Single();
            Assert.Equal(EOverlayScreenType.Project, request.RecordClass);

            // The project editor (its constructor sets WPF sizes): OpenProject() for a new project,
            // then the title typed, then ExecuteSaveResearch.
            service.CreateNewProject(true);
            service.GetCurrentProject().TITLE = "Smith family";
            service.SaveCurrentProject();

            service.RefreshPlanningList(EListControlTypes.Grid, Constants.PROJECTS_GROUP);
            Assert.Equal("Smith family", service.GetPlanningListItems().Single().ProjectTitle);
        }

        [Fact]
        public void SourcesTreeOffersTheSourceTypesAndTwoNewSourcesAreListed()
        {
            var sources = new SourcesViewModel(service, dialogs, config, media, null);
            screens.Add(sources);
            sources.GetNavData(false);
            NavTreeModel book = sources.ViewNavigation.Single(n => n.ItemID == Constants.SOURCE_TEMPLATE_BOOK);
            Assert.Equal("Book", book.Caption);
            Assert.False(string.IsNullOrEmpty(book.DefaultGridColumns));

            Select(sources, book);
            foreach (string title in new[] { "Parish register", "County history" })
            {
                New(sources);
                EditRecordRequestMessage request = requests.Last();
                Assert.Equal(EOverlayScreenType.Source, request.RecordClass);
                // The source editor (its constructor sets WPF sizes): OpenSource(template), the title
                // typed, then ExecuteSaveSource.
                Assert.NotNull(service.CreateNewCurrentSource(request.RecordType));
                service.GetCurrentSource().SOURCETITLE = title;
                service.SaveCurrentSource();
            }

            // RefreshDataList (the list of the selected source type, then of all sources) and
            // GetGridList; the busy indicator around them sets the WPF cursor.
            service.RefreshSourceList(book.ItemID, EListControlTypes.Grid, service.GetCurrentExtFileID());
            Assert.Equal(new[] { "County history", "Parish register" }, service.GetSourceGridList().Select(s => s.SOURCETITLE).OrderBy(t => t));
            service.RefreshSourceList(sources.ViewNavigation.Single(n => n.ItemID == Constants.ALL_SOURCES).ItemID, EListControlTypes.Grid, service.GetCurrentExtFileID());
            Assert.Equal(2, service.GetSourceGridList().Count);
        }

        [Fact]
        public void DocumentsTreeOffersATemplateAndANewRecordSavesAFieldValue()
        {
            var documents = new DocumentsViewModel(service, dialogs, config, media, null);
            screens.Add(documents);
            documents.GetNavData(false);
            NavTreeModel marriage = documents.ViewNavigation.Single(n => n.ItemID == Constants.VITAL_RECS_GROUP).SubGroups.Single();
            Assert.Equal(Constants.DOC_MARRIAGE_TEMPLATECODE, marriage.ItemID);
            Assert.False(marriage.IsGroupItem);

            Select(documents, marriage);
            New(documents);
            EditRecordRequestMessage request = requests.Single();
            Assert.Equal(EOverlayScreenType.Document, request.RecordClass);

            // The information record editor (its constructor sets WPF sizes): OpenDocument(template),
            // a description typed, then ExecuteSaveDocument. (The template's field rows are not
            // read here: each field model starts with a WPF Thickness.)
            var record = service.CreateNewDocument(request.RecordType.Value);
            Assert.Equal(Constants.MARRIAGE_EVENTTYPE, record.EVENTTYPECODE);
            record.DESCRIPTION = "Banns read three times";
            service.SaveCurrentDocument();

            Fenvalix.DataAccess.DOCUMENT saved = service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.DOCUMENT>().Single();
            Assert.Equal(Constants.DOC_MARRIAGE_TEMPLATECODE, saved.TEMPLATECODE);
            Assert.Equal("Banns read three times", saved.DESCRIPTION);
            // RefreshDataList and GetGridList for the template's node.
            service.RefreshDocumentsList(EListControlTypes.Grid, marriage.ParentItemID, marriage.ItemID);
            Assert.Equal(Constants.DOC_MARRIAGE_TEMPLATECODE, service.GetGridListItems().Single().TEMPLATECODE);
        }

        [Fact]
        public void RepositoriesListShowsBothOfTwo()
        {
            foreach (string name in new[] { "County archive", "State library" })
            {
                // The repository editor (its constructor sets WPF sizes): OpenRepository(0), the name
                // typed, then its save.
                service.CreateNewRepository();
                service.GetCurrentRepository().REPOSITORYNAME = name;
                service.SaveCurrentRepository();
            }

            var repositories = new RepositoriesViewModel(service, dialogs, config, media, null);
            screens.Add(repositories);
            repositories.GetNavData(false);
            Select(repositories, repositories.ViewNavigation.Single());
            Assert.True(repositories.NewItemCommand.CanExecute(null));
            // RefreshDataList and GetGridList; the busy indicator around them sets the WPF cursor.
            service.RefreshRepositoryGridList(EListControlTypes.Grid);
            Assert.Equal(new[] { "County archive", "State library" }, service.GetRepositoryGridList().Select(r => r.REPOSITORYNAME).OrderBy(n => n));
        }

        [Fact]
        public void AnalysisTreeOffersItsAnalyses()
        {
            // AnalysisViewModel.GetNavData (its constructor sets WPF sizes): the shown children of the
            // layout tree's first group. Its layout commands index them by GroupClass - 4.
            NavTreeModel layouts = service.FillLayoutTreeModel();
            Assert.Equal(new[] { ETemplateGroupClass.SourceAnlys, ETemplateGroupClass.SubjAnlys, ETemplateGroupClass.EventAnlys, ETemplateGroupClass.FamilyAnlys },
                layouts.SubGroups[0].SubGroups.Where(n => n.Show).Select(n => n.GroupClass).ToArray());
        }

        [Fact]
        public void ExternalFilesPanelRefreshes()
        {
            var panel = new ExternalFilesViewModel(service, dialogs, config, media);
            screens.Add(panel);
            // RefreshDisplay's reads; its grid columns are then set on the WPF view.
            Assert.Equal("", service.GetSpecialCustomColumns(Constants.EXTERNAL_LINKS_LIST) ?? "");
            Assert.Contains("\"FieldName\":\"SYNCFILEPATH\"", service.GetTemplateGroupDefaultColumns(Constants.EXTERNAL_LINKS_LIST));
            panel.UpdatePrimaryValue(service.GetPrimaryExternalID(), false);
            Assert.Empty(panel.ExtFilesSet);
            Assert.Empty(dialogProxy.Calls);
        }
    
        [Fact]
        public void SourceCitationReadsTheSourceFieldsByTheirInfoTypes()
        {
            var source = service.CreateNewCurrentSource(Constants.SOURCE_TEMPLATE_BOOK);
            source.SourceContentRecs.Add(new Fenvalix.DataService.Wrappers.SOURCEFIELDCONTENTVM(new Fenvalix.Models.SOURCEFIELDCONTENT { INFOTYPECODE = Constants.SOURCE_PUBLYEAR_INFOTYPECODE, FIELDVALUE = "1851" }));
            source.SourceContentRecs.Add(new Fenvalix.DataService.Wrappers.SOURCEFIELDCONTENTVM(new Fenvalix.Models.SOURCEFIELDCONTENT { INFOTYPECODE = Constants.SOURCE_VOLUMENUMBER_INFOTYPECODE, FIELDVALUE = "2" }));

            CSource citation = new SourceService(dialogs, config, media, service).BuildCSource(source);
            Assert.Equal("1851", citation.Year);
            Assert.Equal("2", citation.VolumeNumber);
        }
    }
}
