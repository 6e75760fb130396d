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
    /// The screens joined to their view models (issue 28): each test reaches the view model's members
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

        long[] Insert<T>(params T[] records) => records.Select(r => service.GetDataAccess().InsertRecord(r)).ToArray();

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
    }
}
