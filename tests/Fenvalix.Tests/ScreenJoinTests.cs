using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Input;
using System.Xml.Linq;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The screens joined to their view models: each test reaches the view model's members
    /// through the bindings of the view's XAML (read from the source tree), on a new file made by
    /// CreateNewDatabase with input the test makes. Where a handler needs WPF (the views themselves,
    /// wait cursors, progress messages that pump WPF), the calls beneath it are made in its order.
    /// </summary>
    [Collection("DataAccess")]
    public class ScreenJoinTests : NewFileTests
    {
        public ScreenJoinTests() : base("fenvalix-join-", "join.clz", freshMessenger: true) { }

        /// <summary>
        /// The member of the view model that the named control of a view binds with the attribute,
        /// and the object holding it (a dotted path goes through the members).
        /// </summary>
        static (object Owner, PropertyInfo Member) Bound(object model, string view, string control, string attribute)
        {
            string[] names = ViewBindingTests.Bound(ViewBindingTests.Element(view, control), attribute).Split('.');
            foreach (string name in names.Take(names.Length - 1))
                model = model.GetType().GetProperty(name).GetValue(model);
            return (model, model.GetType().GetProperty(names.Last()));
        }

        static object Get(object model, string view, string control, string attribute)
        {
            var (owner, member) = Bound(model, view, control, attribute);
            return member.GetValue(owner);
        }

        internal static void Set(object model, string view, string control, string attribute, object value)
        {
            var (owner, member) = Bound(model, view, control, attribute);
            member.SetValue(owner, value);
        }

        internal static object Call(object o, string name, params object[] args)
        {
            try { return o.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Invoke(o, args); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        static object Field(object o, string name) => o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);

        static void SetField(object o, string name, object value) => o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(o, value);

        static List<string> Names(IEnumerable persons) => persons.Cast<DTMGridModelVM>().Select(p => p.NameCol2 + " " + p.NameCol1).OrderBy(n => n).ToList();

        /// <summary>
        /// The transfer manager on a GEDCOM file as TransferJobTests opens it (DataTransferMgrView's
        /// set-up beneath its WPF steps). Two of the persons its left grid lists are selected in that
        /// grid; the Import button's command can run. Beneath the command (ExecuteImportCommand,
        /// PerformDataImport's rules from the inclusion tree's rule items, then ExecuteActualImport,
        /// whose temporary copy, cursors and status messages are WPF or the user's folders):
        /// SetupImportFromExternal's queueing of the selected persons and DoImportFromExternal's
        /// subjects step in one transaction, the link record saved; then the grids are reloaded.
        /// </summary>
        [Fact]
        public void TransferGridListsAGedcomFilesPersonsAndTheImportButtonBringsInTheTwoSelected()
        {
            string path = Path.Combine(dir, "tree.ged");
            File.WriteAllText(path, string.Join("\r\n", new[] {
                "0 HEAD", "1 SOUR TEST", "1 GEDC", "2 VERS 5.5.1", "2 FORM LINEAGE-LINKED", "1 CHAR UTF-8",
                "0 @I1@ INDI", "1 NAME John /Smith/", "1 SEX M", "0 @I2@ INDI", "1 NAME Mary /Jones/", "1 SEX F",
                "0 @I3@ INDI", "1 NAME William /Smith/", "1 SEX M", "0 TRLR", "" }));
            var manager = new DataTransferMgrViewModel(service, dialogs, config, media, new BackupService(dialogs))
            {
                OtherFilename = path, OtherFileType = EFileInterfaceType.GEDCOM, FenvalixFilename = service.GetDbPath()
            };
            var external = new ExtDataService(dialogs, service, config, media);
            SetField(external, "_fileType", EFileInterfaceType.GEDCOM);
            SetField(external, "_externalFilePath", path);
            external.ResetTransferStructures(false, true, manager, false);
            Assert.True(external.CreateExternalDBAccess(EFileInterfaceType.GEDCOM, false, path));
            SetField(manager, "_ExtDataService", external);
            Assert.False(manager.Initialize());
            Assert.Contains("Cursors:get_Wait", dialogProxy.Calls.Single()); // the RootRecordType setter's wait cursor
            dialogProxy.Calls.Clear();
            SetField(manager, "_rootRecordType", ESyncType.Subject);
            Call(manager, "ResetGridData");

            const string view = "DataTransferMgrView";
            var persons = (IEnumerable)Get(manager, view, "leftGrid", "ItemsSource");
            Assert.Equal(new[] { "John Smith", "Mary Jones", "William Smith" }, Names(persons));
            var selected = (IList)Get(manager, view, "leftGrid", "SelectedItems");
            foreach (DTMGridModelVM person in persons.Cast<DTMGridModelVM>().Where(p => p.NameCol1 == "Smith"))
                selected.Add(person);
            Assert.True(((ICommand)Get(manager, view, "importBtn", "Command")).CanExecute(null));

            var ruleSet = (ObservableCollection<RecordRule>)Get(manager, view, "incTree", "ItemsSource");
            var rules = new TransferRules { SelectingType = ESyncType.Subject, RuleSet = ruleSet, AlwaysIncludeReposForSources = ruleSet[0].SubRules[0].IsChecked, AlwaysIncludeMedia = ruleSet[1].IsChecked };
            SetField(external, "_ImportResearchPlanningItems", ruleSet[0].SubRules[1].IsChecked);
            foreach (DTMGridModelVM person in manager.SelectedOtherGridItems)
            {
                ((FenvalixTransferObjects)Field(external, "_subjectTransfers")).AddObject(person.ID, true, "", 0);
                if (ruleSet[0].IsChecked)
                    Call(external, "ExpandExternalSubjectWithSources", rules, person.ID, true);
            }
            service.GetDataAccess().BeginTransaction();
            Assert.True((bool)Call(external, "DoSubjectsImport", 0.0, 50.0, rules.AlwaysIncludeMedia));
            service.SaveExternalLinkModel(external.GetExternalLinkModelVM());
            service.GetDataAccess().CloseTransaction(true);
            Call(manager, "ResetFenvalixGridData");

            Assert.Equal(new[] { "John Smith", "William Smith" }, Names((IEnumerable)Get(manager, view, "rightGrid", "ItemsSource")));
            Assert.Equal(2, service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.SUBJECT>().Count());
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// Two linked files, listed by the external files screen's refresh (RefreshDisplay, when the
        /// links page opens, sets up its WPF grid's columns, then calls UpdatePrimaryValue, made
        /// here); the second is chosen in the list and the Set Primary item's handler runs the command.
        /// </summary>
        [Fact]
        public void ExternalFileChosenInTheListIsSetPrimary()
        {
            long researcher = service.GetCurrentResearcher().RESEARCHERID;
            foreach (var (file, type) in new[] { ("tree.ged", EFileInterfaceType.GEDCOM), ("tree.rmtree", EFileInterfaceType.RootsMagic) })
                service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.EXTERNALSYNCFILE
                {
                    SYNCFILEPATH = Path.Combine(dir, file), SYNCFILETYPE = (long)type, CREATEDBYID = researcher, UPDATEDBYID = researcher,
                    CREATEDDATE = DateTime.Now.ToUniversalTime(), UPDATEDDATE = DateTime.Now.ToUniversalTime()
                });
            var files = new ExternalFilesViewModel(service, dialogs, config, media);
            files.UpdatePrimaryValue(service.GetPrimaryExternalID(), false);

            const string view = "ExternalFilesView";
            var list = ((IEnumerable)Get(files, view, "ExtFilesGrid", "ItemsSource")).Cast<ExtFileListItemModel>().ToList();
            Assert.Equal(new[] { "tree.ged", "tree.rmtree" }, list.Select(f => f.SYNCFILENAME));
            Set(files, view, "ExtFilesGrid", "SelectedItem", list[1]);
            // setPrimary_ItemClick
            Assert.True(files.SetPrimaryLinkCommand.CanExecute(null));
            files.SetPrimaryLinkCommand.Execute(null);

            Assert.Equal(list[1].SYNCFILEID, service.GetPrimaryExternalID());
            Assert.Equal(new[] { false, true }, files.ExtFilesSet.Select(f => f.IsPrimary));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// A file whose stored primary link is another Fenvalix file, listed by the external files
        /// screen's refresh (UpdatePrimaryValue, made here as above): the researcher at work stays
        /// the current one, whose ID the records written next carry.
        /// </summary>
        [Fact]
        public void ExternalFilesRefreshWithAFenvalixFilePrimaryKeepsTheCurrentResearcher()
        {
            long researcher = service.GetCurrentResearcher().RESEARCHERID;
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.EXTERNALSYNCFILE
            {
                SYNCFILEPATH = Path.Combine(dir, "other.clz"), SYNCFILETYPE = (long)EFileInterfaceType.Fenvalix, CREATEDBYID = researcher, UPDATEDBYID = researcher,
                CREATEDDATE = DateTime.Now.ToUniversalTime(), UPDATEDDATE = DateTime.Now.ToUniversalTime()
            });
            service.SetPrimaryExternalID(service.GetExternalLinksList().Single().SYNCFILEID);
            var files = new ExternalFilesViewModel(service, dialogs, config, media);
            files.UpdatePrimaryValue(service.GetPrimaryExternalID(), false);

            Assert.Equal(researcher, service.GetCurrentResearcher().RESEARCHERID);
        }

        /// <summary>
        /// A repository with two linked media files, opened in its editor (OpenRepository's load),
        /// whose MediaLinksLoadedMessage the media panel takes (RepositoryDataLoaded, made here up to
        /// the grouped view it builds over the links for its grid, which is WPF's CollectionViewSource).
        /// The first file is selected in the grid and the Unlink item's command removes it; the
        /// editor's save keeps the other.
        /// </summary>
        [Fact]
        public void TwoMediaFilesListedAndTheSelectedOneUnlinked()
        {
            long id = Insert(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Record Office" })[0];
            string[] paths = { Path.Combine(dir, "baptism.txt"), Path.Combine(dir, "burial.txt") };
            for (int i = 0; i < paths.Length; i++)
            {
                long file = Insert(new Fenvalix.DataAccess.MEDIA { FILEPATH = paths[i], MEDIATYPE = (int)EMediaType.Text, TITLE = Path.GetFileName(paths[i]), THUMBNAIL = new byte[0] })[0];
                Insert(new Fenvalix.DataAccess.OWNERMEDIALINK { ATTACHID = id, ATTACHTYPE = (long)EMediaOwnerType.REPOSITORY, MEDIAID = file, SEQUENCENO = i });
            }
            REPOSITORYVM repository = service.LoadCurrentRepository(id);
            var panel = new MediaPanelViewModel(service, dialogs, media, config) { PanelOwnerType = EMediaOwnerType.REPOSITORY };
            SetField(panel, "_RecordID", (long?)service.GetCurrentRepository().REPOSITORYID);
            panel.MediaLinks = repository.ReposMediaLinks;
            panel.PrimaryVisibility = false;
            panel.SelectedMedia = null;

            Assert.Equal(paths, panel.MediaLinks.Select(l => l.Media.FILEPATH));
            Set(panel, "MediaPanel", "mediaGrid", "SelectedItem", panel.MediaLinks[0]);
            var unlink = (ICommand)Get(panel, "MediaPanel", "unlinkMenuItem", "Command");
            Assert.True(unlink.CanExecute(null));
            unlink.Execute(null);
            service.SaveCurrentRepository();

            Assert.Equal(new[] { paths[1] }, service.LoadCurrentRepository(id).ReposMediaLinks.Select(l => l.Media.FILEPATH));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// The same repository's links loaded into the panel in read-only mode (the loaded message's
        /// ReadOnlyMode, set here as EditorDataLoaded sets it): the Unlink item's command is off.
        /// </summary>
        [Fact]
        public void ReadOnlyRecordsMediaLinkCannotBeUnlinked()
        {
            long id = Insert(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Record Office" })[0];
            long file = Insert(new Fenvalix.DataAccess.MEDIA { FILEPATH = Path.Combine(dir, "baptism.txt"), MEDIATYPE = (int)EMediaType.Text, TITLE = "baptism.txt", THUMBNAIL = new byte[0] })[0];
            Insert(new Fenvalix.DataAccess.OWNERMEDIALINK { ATTACHID = id, ATTACHTYPE = (long)EMediaOwnerType.REPOSITORY, MEDIAID = file, SEQUENCENO = 0 });
            REPOSITORYVM repository = service.LoadCurrentRepository(id);
            var panel = new MediaPanelViewModel(service, dialogs, media, config) { PanelOwnerType = EMediaOwnerType.REPOSITORY };
            panel.MediaLinks = repository.ReposMediaLinks;
            panel.ReadOnlyMode = true;

            Set(panel, "MediaPanel", "mediaGrid", "SelectedItem", panel.MediaLinks[0]);
            Assert.False(((ICommand)Get(panel, "MediaPanel", "unlinkMenuItem", "Command")).CanExecute(null));
        }

        long[] Insert<T>(params T[] records) => records.Select(r => service.GetDataAccess().InsertRecord(r)).ToArray();

        /// <summary>
        /// The overview opened, then Sources picked: the Sources button's IsChecked binding sets
        /// FocusDataType through its converter. InfoViewModel's constructor reads saved WPF sizes
        /// (ViewBindingTests.NeedWpf), so it runs on an unmade instance. InfoView's constructor sets
        /// up the supported views, whose types are WPF views: their entries are given here in
        /// SetupSupportedViews' order, by name, before anything loads WPF's controls. Its Loaded
        /// handler loads the data. The converter's ConvertBack names WPF's Binding.DoNothing, whose
        /// static constructor throws here: the value it gives a check is made here. Showing the focus
        /// type's view (ViewVM.NavigateExecute names UserControl, whose WPF bases Mono cannot load)
        /// throws, all before it done: the entry it shows is read as the setter reads it.
        /// </summary>
        [Fact]
        public void SourcesPickedOnTheOverviewOpensTheSourcesView()
        {
            var views = new ObservableCollection<ViewVM>(new[] { "InfoSubjectView", "InfoDocumentView", "InfoSourceView", "InfoReposView", "InfoProjectView" }.Select(name => new ViewVM { ViewDisplay = name }));
            var overview = (InfoViewModel)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(InfoViewModel));
            Assert.Throws<TargetInvocationException>(() => typeof(InfoViewModel).GetConstructors().Single().Invoke(overview, new object[] { service, dialogs, config }));
            overview.SupportedViews = views;
            Assert.IsType<TypeLoadException>(Record.Exception(() => overview.LoadData())); // the Loaded handler
            Assert.Equal("InfoSubjectView", overview.SupportedViews[(int)overview.FocusDataType].ViewDisplay);

            var subjects = ViewBindingTests.Choice("InfoView", "SubjRB", typeof(InfoViewModel));
            Assert.True((bool)subjects.Converter.Convert(overview.FocusDataType, typeof(bool?), subjects.Parameter, null));
            var sources = ViewBindingTests.Choice("InfoView", "SrcRB", typeof(InfoViewModel));
            Assert.IsType<TypeLoadException>(Record.Exception(() => sources.Bound.SetValue(overview, Enum.Parse(sources.Bound.PropertyType, sources.Parameter))).InnerException);

            Assert.Equal("InfoSourceView", overview.SupportedViews[(int)overview.FocusDataType].ViewDisplay);
            Assert.Equal("% of Sources", overview.SourceInfoSeries.Single().Category);
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// Two media files in the media tool: one in the test's folder, one on a network share that
        /// is not there. MediaToolView's constructor gives the display mode list the modes of
        /// EDisplaySelection in their order; Show missing files only is picked there. The tree's
        /// rebuild (RebuildMediaTree) names a Dispatcher.Invoke that Mono's WindowsBase lacks, so it
        /// throws, all before it done: its steps without a display to restore are made here, in its
        /// order. The tree places a file under its folders as Windows paths (MONO_IOMAP reads the
        /// share's backslashes): above a Linux folder it finds no root, so the tree of all the
        /// media (BuildTree's, when the view opens), which places the file in the test's folder, is
        /// not made here.
        /// </summary>
        [Fact]
        public void ShowMissingFilesOnlyListsOnlyTheRecordsWhoseFileIsGone()
        {
            string kept = Path.Combine(dir, "baptism.txt"), gone = @"\\nas\photos\burial.txt";
            File.WriteAllText(kept, "baptism");
            foreach (string path in new[] { kept, gone })
                Insert(new Fenvalix.DataAccess.MEDIA { FILEPATH = path, MEDIATYPE = (int)EMediaType.Text, TITLE = Path.GetFileName(path), THUMBNAIL = new byte[0] });
            var tool = new MediaToolViewModel(service, dialogs, config, media);
            const string view = "MediaToolView";

            Array modes = Enum.GetValues(typeof(MediaToolViewModel.EDisplaySelection));
            var e = Assert.Throws<TargetInvocationException>(() => Set(tool, view, "displayModeListbox", "SelectedIndex", Array.IndexOf(modes, MediaToolViewModel.EDisplaySelection.ShowMissingFilesOnly)));
            Assert.IsType<MissingMethodException>(e.InnerException);
            Assert.Equal((int)MediaToolViewModel.EDisplaySelection.ShowMissingFilesOnly, tool.DisplayMode);
            var tree = new MediaCollection(service);
            foreach (var record in service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.MEDIA>().OrderBy(m => m.FILEPATH))
                if (record.MEDIATYPE != 1 && !(record.FILEPATH ?? "").ToLower().StartsWith("http"))
                    tree.AddMedia(record, tool.DisplayMode == (int)MediaToolViewModel.EDisplaySelection.ShowMissingFilesOnly);
            SetField(tool, "_mediaItems", tree);

            var files = ((IEnumerable<MediaTreeRecord>)Get(tool, view, "gridControl", "ItemsSource")).Where(r => r.LocType == EMediaTreeRecType.File);
            Assert.Equal(new[] { gone }, files.Select(r => r.FilePath));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// The media tool's search for missing files in a folder that exists (the test's): the scan's
        /// work (bgMediaFileScanWorker_DoWork, run by the worker that DoAsyncSearch starts after its
        /// folder dialog, which is WPF) checks the folder's path and goes on to scan it, with no
        /// warning.
        /// </summary>
        [Fact]
        public void SearchForMissingFilesScansAFolderThatExists()
        {
            var tool = new MediaToolViewModel(service, dialogs, config, media);
            SetField(tool, "_SearchFolder", dir);
            SetField(tool, "bgMediaFileScanWorker", new System.ComponentModel.BackgroundWorker { WorkerSupportsCancellation = true });
            var work = new System.ComponentModel.DoWorkEventArgs(null);
            Call(tool, "bgMediaFileScanWorker_DoWork", null, work);

            Assert.Empty(dialogProxy.Calls);
            Assert.False(work.Cancel);
            Assert.NotNull(work.Result);
        }

        /// <summary>
        /// Bulk edit of two of three information records (DocumentsViewModel.BulkEditItem): the
        /// editor's view (WPF) sets the editor up for records, the personal file ID box is checked and
        /// the ID typed; after OK, BulkEditItem writes it on each selected record that has none.
        /// </summary>
        [Fact]
        public void BulkEditorWritesAUserIDOnTheTwoSelectedRecords()
        {
            long[] records = Insert(new[] { "Baptism", "Marriage", "Burial" }.Select(d => new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = d, TEMPLATECODE = Constants.DOC_GENERIC_TEMPLATECODE }).ToArray());
            var selected = records.Take(2).Select(r => new DocListItemModel { ID = r, DOCUMENTID = r }).ToList();
            var editor = new BulkEditorViewModel(service, dialogs, config);
            editor.SetupEditType(ENavigation_Class.ncDocument);
            editor.RecordCount = selected.Count;

            Set(editor, "BulkEditorView", "pfidChkBox", "IsChecked", true);
            Set(editor, "BulkEditorView", "pfidTxt", "Text", " PF-1851 ");
            Assert.True(editor.CanExit());
            if (editor.UserIDChecked && editor.FixedDocText != null)
                foreach (DocListItemModel record in selected.Where(d => string.IsNullOrEmpty(d.ALTERNATEID)))
                    service.UpdateDocumentBulkEditUserID(record.DOCUMENTID, editor.FixedDocText.Trim(), 0);

            Assert.Equal(new[] { "PF-1851", "PF-1851", null }, records.Select(r => service.GetDataAccess().GetRecord<Fenvalix.DataAccess.DOCUMENT>(r).USERFILEID));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// Bulk edit of two of three sources (SourcesViewModel.BulkEditItem): the editor is set up for
        /// sources, the repository chosen in its combo from the list the combo shows; after OK, the
        /// repository is set on each selected source that has none.
        /// </summary>
        [Fact]
        public void BulkEditorSetsARepositoryOnTheTwoSelectedSources()
        {
            long repository = Insert(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Record Office" })[0];
            long[] sources = Insert(new[] { "Parish register", "Census 1851", "Directory" }.Select(t => new Fenvalix.DataAccess.SOURCE { SOURCETITLE = t }).ToArray());
            var selected = sources.Take(2).Select(s => new SourceListItemModel { ID = s, SOURCEID = s }).ToList();
            var editor = new BulkEditorViewModel(service, dialogs, config);
            editor.SetupEditType(ENavigation_Class.ncSource);
            editor.RecordCount = selected.Count;

            var choices = ((IEnumerable)Get(editor, "BulkEditorView", "reposCombo", "ItemsSource")).Cast<IndexedNameListItem>();
            Set(editor, "BulkEditorView", "reposCombo", "EditValue", choices.Single(r => r.Name == "County Record Office"));
            Assert.True(editor.CanExit());
            long? chosen = ((IndexedNameListItem)editor.SourceReposSelection)?.ID;
            foreach (SourceListItemModel source in selected.Where(s => s.REPOSITORYID <= 0 || s.REPOSITORYID == chosen))
                service.UpdateSourceReposID(source.SOURCEID, chosen.GetValueOrDefault());

            Assert.Equal(new long?[] { repository, repository, null }, sources.Select(s => service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SOURCE>(s).REPOSITORYID));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// Bulk repository change of three sources as the sources grid lists them, two already on
        /// another repository (SourcesViewModel.BulkEditItem, made here beneath its two WPF dialogs in
        /// its order): the conflicts view, on the editor's view model as the editor's view, lists the
        /// two; the second is ticked in its check-box selector column (the grid's selected items),
        /// and after OK it and the source without a repository change. Then, on three more, OK with
        /// nothing ticked changes only the source without one.
        /// </summary>
        [Fact]
        public void BulkRepositoryChangeOverwritesOnlyTheTickedConflict()
        {
            long[] repositories = Insert(new[] { "County Record Office", "Diocesan Archive" }.Select(n => new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = n }).ToArray());
            var editor = new BulkEditorViewModel(service, dialogs, config);
            const string view = "BulkEditConflictsView";
            foreach (bool tick in new[] { true, false })
            {
                long[] sources = Insert(new long?[] { null, repositories[1], repositories[1] }.Select(r => new Fenvalix.DataAccess.SOURCE { SOURCETITLE = "Register", REPOSITORYID = r }).ToArray());
                service.RefreshSourceList(null, EListControlTypes.Grid, service.GetCurrentExtFileID());
                var items = service.GetSourceGridList().Where(s => sources.Contains(s.SOURCEID)).OrderBy(s => s.SOURCEID).ToList();
                editor.SetupEditType(ENavigation_Class.ncSource);
                editor.RecordCount = items.Count;
                var choices = ((IEnumerable)Get(editor, "BulkEditorView", "reposCombo", "ItemsSource")).Cast<IndexedNameListItem>();
                Set(editor, "BulkEditorView", "reposCombo", "EditValue", choices.Single(r => r.Name == "County Record Office"));
                Assert.True(editor.CanExit());

                var chosen = (IndexedNameListItem)editor.SourceReposSelection;
                var accepted = items.Where(s => s.REPOSITORYID <= 0 || s.REPOSITORYID == chosen.ID).ToList();
                var conflicts = items.Except(accepted).ToList();
                editor.ConflictsList = new ObservableCollection<BulkEditConflictModel>(conflicts.Select((s, i) => new BulkEditConflictModel
                    { ID = s.ID, NavClass = ENavigation_Class.ncSource, OrigValue = s.REPOSITORYNAME, NewValue = chosen.Name, ItemPsn = i }));
                editor.SelectedConflicts = null;
                var rows = ((IEnumerable)Get(editor, view, "conflictsGrid", "ItemsSource")).Cast<BulkEditConflictModel>().ToList();
                var columns = ViewBindingTests.Element(view, "conflictsGrid").Descendants().Where(e => e.Name.LocalName == "GridColumn").Select(c => (string)c.Attribute("FieldName"));
                Assert.Equal(new object[] { sources[2], "Diocesan Archive", "County Record Office" }, columns.Select(f => typeof(BulkEditConflictModel).GetProperty(f).GetValue(rows[1])));
                if (tick)
                    ((IList)Get(editor, view, "conflictsGrid", "SelectedItems")).Add(rows[1]);
                accepted.AddRange(editor.SelectedConflicts.Cast<BulkEditConflictModel>().Select(c => conflicts[c.ItemPsn]));
                foreach (SourceListItemModel source in accepted)
                    service.UpdateSourceReposID(source.SOURCEID, chosen.ID);

                Assert.Equal(new long?[] { repositories[0], repositories[1], repositories[tick ? 0 : 1] }, sources.Select(s => service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SOURCE>(s).REPOSITORYID));
            }
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// The main screens' navigation trees, on a file with a marriage and a burial
        /// record and a layout saved under the subject analysis. Each node the Information screen's
        /// tree lists (its ItemsSource, children by its ChildrenPath) is selected as its two-way
        /// SelectedItem binding does (StartingRowsTests.Select: the setter's ProcessViewNavigation
        /// builds WPF views) and RefreshDataList's refresh shows the node's records. The tree's menu
        /// items, with the selected node as parameter, add a template to the favourites and remove it
        /// and refuse its group; the analysis tree's items copy, rename, move up and remove a layout
        /// and refuse to remove a built-in analysis; FindBtn's drop-down reaches the advanced search,
        /// which finds by two criteria, and FilterBtn leaves the grid one record. Where a handler
        /// needs WPF the calls beneath it are made in its order; the results are read back from the
        /// file.
        /// </summary>
        [Fact]
        public void NavigationTreesListTheirNodesRecordsKeepFavouritesAndLayoutsAndTheFindDropDownSearchesByTwoCriteria()
        {
            var records = new[] { (Description: "Smith banns", Template: Constants.DOC_MARRIAGE_TEMPLATECODE), (Description: "Smith grave", Template: Constants.DOC_BURIAL_TEMPLATECODE) };
            foreach (var record in records)
                Insert(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = record.Description, TEMPLATECODE = record.Template });
            NavTreeModel subjects = service.FillLayoutTreeModel().SubGroups[0].SubGroups.Single(n => n.GroupClass == ETemplateGroupClass.SubjAnlys);
            Insert(new Fenvalix.DataAccess.PIVOTLAYOUT { TEMPLATEGROUPCODE = UniqueID.NewID(), GROUPTITLE = "Census years", USERDEFINED = 1, SHOW = 1, NAVIGATIONCLASS = (int)subjects.NavClass,
                LEVEL = 3, SORTORDER = 0, PARENTGROUPCODE = subjects.ItemID, GROUPCLASS = (int)subjects.GroupClass });

            const string view = "DocumentsView";
            var documents = new DocumentsViewModel(service, dialogs, config, media, null);
            documents.GetNavData(false); // DbPathChange, when the file opens
            Assert.Equal(nameof(DocumentsViewModel.SelectedTreeItem), ViewBindingTests.Bound(ViewBindingTests.Element(view, "DocNavTree"), "SelectedItem"));
            string children = (string)ViewBindingTests.Element(view, "DocNavTree").Attribute("ChildrenPath");
            IEnumerable<NavTreeModel> Tree(IEnumerable nodes) => nodes.Cast<NavTreeModel>().SelectMany(n => new[] { n }.Concat(Tree((IEnumerable)n.GetType().GetProperty(children).GetValue(n))));
            List<string> Show(NavTreeModel node)
            {
                StartingRowsTests.Select(documents, node);
                // RefreshDisplay's RefreshDataList, then the list's handler OnListDataUpdated (which
                // then shows the WPF grid view).
                service.RefreshDocumentsList(EListControlTypes.Grid, node.IsGroupItem ? node.ItemID : node.ParentItemID, node.IsGroupItem ? 0 : node.ItemID);
                documents.GridItemsSet = (ObservableCollection<DocListItemModel>)Call(documents, "GetGridList");
                return documents.GridItemsSet.Select(d => d.DESCRIPTION).ToList();
            }
            // The overview group's RefreshDisplay shows no list (DisplayOverviewGroup).
            foreach (NavTreeModel node in Tree((IEnumerable)Get(documents, view, "DocNavTree", "ItemsSource")).Where(n => n.ItemID != Constants.DOCUMENT_OVERVIEW_GROUP))
                Assert.Equal(records.Where(r => node.ItemID == Constants.ALL_DOCUMENTS || Tree(new[] { node }).Any(n => n.ItemID == r.Template)).Select(r => r.Description), Show(node));

            NavTreeModel marriage = Tree(documents.ViewNavigation).Single(n => n.ItemID == Constants.DOC_MARRIAGE_TEMPLATECODE);
            foreach (var (item, favourites) in new[] { ("addFavoriteMenuItem", new[] { "Marriage Record" }), ("removeFavoriteMenuItem", new string[0]) })
            {
                var command = (ICommand)Get(documents, view, item, "Command");
                StartingRowsTests.Select(documents, documents.ViewNavigation.Single(n => n.ItemID == marriage.ParentItemID));
                Assert.False(command.CanExecute(Get(documents, view, item, "CommandParameter")));
                StartingRowsTests.Select(documents, marriage);
                command.Execute(Get(documents, view, item, "CommandParameter"));
                var reopened = new DocumentsViewModel(service, dialogs, config, media, null);
                reopened.GetNavData(false);
                Assert.Equal(favourites, reopened.ViewNavigation.Single(n => n.ItemID == Constants.FAVORITE_RECS_GROUP).SubGroups.Select(n => n.Caption));
            }

            // The tool panel has the screen's view model; FindBtn's drop-down item runs
            // ExecuteAdvSearchCommand. Beneath its wait cursor and dialog (WPF): on the list of all
            // records, RefreshDisplay's search options from the node's visible columns (Newtonsoft
            // cannot read the layout's WPF enums under Mono: the fields the search reads are taken from
            // its JSON), BuildSearchParameterList, two criteria entered in the dialog's grid, then
            // BuildMatchedRows' test of each row (it marks them on the WPF grid).
            Assert.Contains(ViewBindingTests.Element("ToolPanelView", "FindBtn").Descendants(), e => (string)e.Attribute(ViewBindingTests.X + "Name") == "AdvancedSearchBtn");
            NavTreeModel all = documents.ViewNavigation.Single(n => n.ItemID == Constants.ALL_DOCUMENTS);
            Show(all);
            documents.SupportedViews.Add(new ViewVM { ViewDisplay = "MainGridView" }); // the grid view, made when the screen first shows
            Assert.True(((ICommand)Get(documents, "ToolPanelView", "AdvancedSearchBtn", "Command")).CanExecute(null));
            documents.GridColumnSettings = new ObservableCollection<MainGridColumnSettings>(Newtonsoft.Json.Linq.JObject.Parse(all.DefaultGridColumns)["Columns"].Select(c => new MainGridColumnSettings
                { FieldName = (string)c["FieldName"], HeaderText = (string)c["HeaderText"], Visible = (bool?)c["Visible"] == true, ToolPanelConditionType = (int?)c["ToolPanelConditionType"] ?? 0 }));
            documents.RebuildSearchOptionsList();
            Call(documents, "BuildSearchParameterList");
            documents.IsAllMatchS = true;
            foreach (var (field, text) in new[] { ("DESCRIPTION", "banns"), ("TEMPLATETITLE", "Marriage") })
            {
                SearchParameterItem criterion = documents.SearchParametersList.Single(p => p.MappingName == field);
                criterion.SearchText = text;
                criterion.Include = true;
            }
            Assert.Equal(new[] { "Smith banns" }, documents.GridItemsSet.Where(d => (bool)Call(documents, "MatchTestSearch", d)).Select(d => d.DESCRIPTION));
            // A condition's position in the list is the match type that TestParamItem casts it to.
            foreach (var (type, match) in new (EToolPanelConditionTypes, Type)[] { (EToolPanelConditionTypes.String, typeof(EStringSearchTypes)), (EToolPanelConditionTypes.Year, typeof(EYearSearchTypes)), (EToolPanelConditionTypes.Numeric, typeof(ENumericSearchTypes)), (EToolPanelConditionTypes.Boolean, typeof(EBooleanSearchTypes)) })
            {
                var labels = (List<string>)typeof(NavigatedViewModel<DocListItemModel>).GetMethod("GetConditionsList", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(documents, new object[] { type });
                Assert.Equal(labels.Select((label, position) => EnumLabelExt.GetLabel((Enum)Enum.ToObject(match, position))), labels);
            }

            // FilterBtn with "banns" typed under the description (the first condition, Contains): beneath its DoFilter (wait cursor,
            // WPF grid updates), ProcessFilterParameters, BuildMatchedRows' test of each row (the
            // grid's row handle taken as its index) and PerformFilterAction; the grid then shows the
            // rows let through by the CustomRowFilterCommand that RegisterEvents gave it
            // (MainGridView.SetupFilter).
            Set(documents, "ToolPanelView", "CboxSearchOptions", "EditValue", ((IList<OptionListItem>)Field(documents, "_OptionItemList")).ToList().FindIndex(o => o.MappingName == "DESCRIPTION"));
            Set(documents, "ToolPanelView", "TboxFieldValue", "EditValue", "banns");
            Assert.True(((ICommand)Get(documents, "ToolPanelView", "FilterBtn", "Command")).CanExecute(null));
            typeof(NavigatedViewModel<DocListItemModel>).GetMethod("ProcessFilterParameters", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(documents, null);
            for (int row = 0; row < documents.GridItemsSet.Count; row++)
                if (documents.GridItemsSet[row].IsFilterMatch = (bool)Call(documents, "MatchTestFilter", documents.GridItemsSet[row]))
                    documents.MatchedRows.Add(row, row);
            Call(documents, "PerformFilterAction", true);
            bool Shown(DocListItemModel d) { var row = new DevExpress.Mvvm.Xpf.RowFilterArgs { Item = d }; documents.CustomRowFilterCommand.Execute(row); return row.Visible != false; }
            Assert.Equal(new[] { "Smith banns" }, documents.GridItemsSet.Where(Shown).Select(d => d.DESCRIPTION));
            // The composite tree (CompositeView.SetupFilter's CustomNodeFilterCommand) filters each
            // record's node, then the nodes under it: those of the shown record are shown too.
            var nodes = documents.GridItemsSet.SelectMany(d => new[] { new DevExpress.Mvvm.Xpf.NodeFilterArgs { Item = d, Path = new object[1] }, new DevExpress.Mvvm.Xpf.NodeFilterArgs { Item = d, Path = new object[2] } }).ToList();
            nodes.ForEach(documents.CustomNodeFilterCommand.Execute);
            Assert.Equal(new[] { "Smith banns", "Smith banns" }, nodes.Where(n => n.Visible != false).Select(n => ((DocListItemModel)n.Item).DESCRIPTION));

            // The analysis screen: its constructor makes the commands, then reads saved WPF sizes
            // (ViewBindingTests.NeedWpf), so it is run on an unmade instance. Each layout handler but
            // Remove first reads the live layout from the WPF pivot (ExtractGridColumnDetails): the
            // calls after it are made here.
            const string layouts = "AnalysisView";
            var analysis = (AnalysisViewModel)System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(AnalysisViewModel));
            Assert.Throws<TargetInvocationException>(() => typeof(AnalysisViewModel).GetConstructors().Single().Invoke(analysis, new object[] { service, dialogs, config, media, null, null }));
            analysis.GetNavData(false);
            NavTreeModel branch = analysis.ViewNavigation.Single(n => n.ItemID == subjects.ItemID), saved = branch.SubGroups.Single();
            ICommand Menu(string item, NavTreeModel node, bool allowed = true)
            {
                StartingRowsTests.Select(analysis, node);
                var command = (ICommand)Get(analysis, layouts, item, "Command");
                Assert.Equal(allowed, command.CanExecute(Get(analysis, layouts, item, "CommandParameter")));
                return command;
            }
            List<string> Layouts() => service.FillLayoutTreeModel().SubGroups[0].SubGroups.Single(n => n.ItemID == subjects.ItemID).SubGroups.Select(n => n.Caption).ToList();
            Menu("copyLayoutMenuItem", saved); // ExecuteAddCopyLayoutCommand
            NavTreeModel copy = saved.CloneFavorite();
            copy.UserDefined = true;
            copy.Level = 3;
            copy.SortOrder = branch.SubGroups.Count;
            service.GetDataAccess().SaveUserLayout(copy);
            branch.SubGroups.Add(copy);
            Menu("renameLayoutMenuItem", copy); // ExecuteEditLayoutCommand, its dialog's name typed over, OK
            analysis.LayoutNameText = copy.Caption;
            Set(analysis, "LayoutNameEditView", "layoutNameBox", "Text", "Census years from 1851");
            copy.Caption = analysis.LayoutNameText;
            service.GetDataAccess().SaveUserLayout(copy);
            Menu("moveLayoutUpMenuItem", copy); // ExecuteMoveLayoutUpCommand: the two layouts swap places
            saved.SortOrder = 1;
            service.GetDataAccess().SaveUserLayout(saved);
            copy.SortOrder = 0;
            service.GetDataAccess().SaveUserLayout(copy);
            branch.SubGroups.Move(1, 0);
            Assert.Equal(new[] { "Census years from 1851", "Census years" }, Layouts());
            Menu("removeLayoutMenuItem", branch, false); // a built-in analysis
            // Its last step selects the first analysis again: the setter saves the WPF pivot's layout
            // (whose failure it reports) and shows the analysis in the WPF views.
            Assert.Throws<TypeLoadException>(() => Menu("removeLayoutMenuItem", copy).Execute(copy));
            Assert.Equal(new[] { "Census years" }, Layouts());
            Assert.Contains("saving the grid column configuration", dialogProxy.Calls.Single());
        }

        /// <summary>
        /// An information record editor's form (FormStyleView, Document level) cleaned up as the view's
        /// "DOCUMENT BEING DESTROYED" handler does (the view is WPF: its call on the view model is made
        /// here), then a field typed into the form of the record opened next: its change message
        /// (FormFieldModel.ChangeProcessing) reaches no handler of the cleaned form.
        /// </summary>
        [Fact]
        public void FieldTypedAfterAFormIsCleanedUpIsNotPostedToThatForm()
        {
            var form = new FormStyleViewModel(service, config, dialogs, media) { ViewModelLevel = ETemplateLevelType.Document, ViewModelEditorContext = EEditorContext.Document };
            form.Cleanup();
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);

            Messenger.Default.Send(new FormFieldChangeMessage { ID = 1, Value = "Smith", Level = ETemplateLevelType.Document, EditorContext = EEditorContext.Document, valueType = EInfoValueType.String });
        }
    }
}
