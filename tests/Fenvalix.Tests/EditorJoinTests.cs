using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Input;
using System.Xml.Linq;
using Dapper;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The editors joined to their view models, on a new file made by CreateNewDatabase:
    /// each button, combo box and name box is reached through what the view's XAML binds it to, on
    /// the view model the program gives that view. WPF does not run under Mono: where a step needs
    /// it, the test makes the calls beneath it in the handler's order.
    /// </summary>
    [Collection("DataAccess")]
    public partial class EditorJoinTests : NewFileTests
    {
        const BindingFlags Members = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

        public EditorJoinTests() : base("fenvalix-editors-", "family.clz", freshMessenger: true) { }

        static object Get(object model, string property) => model.GetType().GetProperty(property).GetValue(model);

        /// <summary>
        /// The command a view's button runs on its view model; a grid's row menu item reaches the view
        /// model through the menu's View.DataContext.
        /// </summary>
        internal static ICommand Button(object model, string view, string button) => (ICommand)Get(model, ViewBindingTests.Bound(ViewBindingTests.Element(view, button), "Command").Replace("View.DataContext.", ""));

        /// <summary>The entry of a view's combo box shown as name, chosen: its value (or itself) written where the box's EditValue goes.</summary>
        static void Choose(object model, string view, string combo, string name)
        {
            XElement box = ViewBindingTests.Element(view, combo);
            object item = ((IEnumerable)Get(model, ViewBindingTests.Bound(box, "ItemsSource"))).Cast<object>().Single(i => (string)Get(i, (string)box.Attribute("DisplayMember")) == name);
            model.GetType().GetProperty(ViewBindingTests.Bound(box, "EditValue")).SetValue(model, box.Attribute("ValueMember") == null ? item : Get(item, (string)box.Attribute("ValueMember")));
        }

        /// <summary>The box under a label of a view's person panel.</summary>
        static XElement PersonBox(string view, string label)
        {
            XElement panel = XDocument.Parse(ViewBindingTests.Xaml(view)).Descendants().Single(e => (string)e.Attribute(ViewBindingTests.X + "Key") == "PersonSubject");
            return panel.Descendants().Single(e => (string)e.Attribute("Text") == label).ElementsAfterSelf().First();
        }

        /// <summary>
        /// Text typed into the box under a label of a view's person panel (the new-subject dialog's
        /// unless named): written where the box's EditValue goes on what the panel shows.
        /// </summary>
        static void Enter(object shown, string label, string text, string view = "NewSubjectView")
        {
            string[] path = ViewBindingTests.Bound(PersonBox(view, label), "EditValue").Split('.');
            object owner = path.Take(path.Length - 1).Aggregate(shown, Get);
            owner.GetType().GetProperty(path.Last()).SetValue(owner, text);
        }

        /// <summary>
        /// An editor view model whose constructor first reads its saved panel sizes into WPF
        /// GridLengths (ViewBindingTests.NeedWpf), made without that constructor and given what the
        /// rest of it gives: the base constructor, the services (and the partner services given), the
        /// commands the test runs made from the handlers the constructor names, and commands that do
        /// nothing for the others, which the steps here only re-query.
        /// </summary>
        T Editor<T>(object[] partners = null, params (string Command, string Execute, string CanExecute)[] commands)
        {
            var editor = (T)FormatterServices.GetUninitializedObject(typeof(T));
            typeof(T).BaseType.GetConstructor(Members, null, Type.EmptyTypes, null).Invoke(editor, null);
            object[] services = new object[] { service, dialogs, config, media }.Concat(partners ?? new object[0]).ToArray();
            foreach (FieldInfo field in typeof(T).GetFields(Members).Where(f => f.FieldType.IsInterface && services.Any(f.FieldType.IsInstanceOfType)))
                field.SetValue(editor, services.First(field.FieldType.IsInstanceOfType));
            foreach (PropertyInfo other in typeof(T).GetProperties().Where(p => p.PropertyType.Name.StartsWith("DelegateCommand")))
                other.SetValue(editor, Activator.CreateInstance(other.PropertyType, null, null, null));
            foreach (var (command, execute, canExecute) in commands)
            {
                PropertyInfo property = typeof(T).GetProperty(command);
                ParameterInfo[] handlers = property.PropertyType.GetConstructors().Single().GetParameters();
                property.SetValue(editor, Activator.CreateInstance(property.PropertyType, Delegate.CreateDelegate(handlers[0].ParameterType, editor, typeof(T).GetMethod(execute, Members)),
                    Delegate.CreateDelegate(handlers[1].ParameterType, editor, typeof(T).GetMethod(canExecute, Members)), null));
            }
            return editor;
        }

        /// <summary>
        /// The projects screen's New twice, each title typed and saved by the Save button. The
        /// editor's steps need WPF (OpenProject's grid Bindings, and the column layout the save
        /// handler reads from the WPF grid first), so the calls beneath them are made in their
        /// order: OpenProject's new project (CreateNewProject, saved at once), then
        /// ExecuteSaveResearch's save and clear.
        /// </summary>
        [Fact]
        public void TwoNewProjectsAreSavedByTheSaveButton()
        {
            Assert.Equal(nameof(ProjectEditorViewModel.SaveResearchCommand), ViewBindingTests.Bound(ViewBindingTests.Element("ProjectEditorView", "saveBtn"), "Command"));
            var saved = new List<string>();
            foreach (string title in new[] { "Smith family", "Jones family" })
            {
                service.CreateNewProject(true);
                service.GetCurrentProject().TITLE = title;
                service.SaveCurrentProject();
                saved.Add(title + " (" + service.GetCurrentProject().PROJECTID + ")");
                service.ClearCurrentProject();
            }

            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));
            Assert.Equal(saved.OrderBy(n => n), service.ProjectNameList().Select(p => p.Name).OrderBy(n => n));
        }

        /// <summary>
        /// A new repository (RepositoryEditorView's Loaded: OpenRepository), its name typed, saved by
        /// its Save button; then a new source, that repository and a source type chosen in its combo
        /// boxes, its capture text and remarks typed into their tabs, saved by its Save button. The source editor's steps need WPF (OpenSource's list
        /// Bindings, and the column layout its save handler reads from the WPF grid first): the
        /// calls beneath them are made in their order (the new source, the loaded message that fills
        /// the combo boxes; the save). Under Mono a source type's field rows cannot be built (each
        /// starts with a WPF Thickness): the data service reports that for the chosen type.
        /// </summary>
        [Fact]
        public void RepositoryAndSourceWithItsRepositoryAndTypeAreSavedByTheirSaveButtons()
        {
            var repositoryEditor = Editor<RepositoryEditorViewModel>(null, ("SaveRepositoryCommand", "ExecuteSaveRepository", "CanSaveRepository"));
            repositoryEditor.OpenRepository();
            repositoryEditor.RepositoryData.REPOSITORYNAME = "County Record Office";
            Button(repositoryEditor, "RepositoryEditorView", "saveBtn").Execute(null);
            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));

            var sourceEditor = Editor<SourceEditorViewModel>();
            service.CreateNewCurrentSource(Constants.ALL_SOURCES);
            typeof(SourceEditorViewModel).GetMethod("DataLoadedMonitor", Members).Invoke(sourceEditor, new object[] { new EditorDataLoadedMessage { EditorContext = EEditorContext.Source } });
            var type = sourceEditor.SourceTemplatesList.First(t => t.ID != Constants.ALL_SOURCES);
            Choose(sourceEditor, "SourceEditorView", "sourcetypesCombo", type.Name);
            Choose(sourceEditor, "SourceEditorView", "reposCombo", "County Record Office");
            ScreenJoinTests.Set(sourceEditor, "SourceEditorView", "captureTextEditor", "EditValue", "Vol. 2, p. 14");
            ScreenJoinTests.Set(sourceEditor, "SourceEditorView", "remarksTextEditor", "EditValue", "Water-damaged");
            Assert.Equal(nameof(SourceEditorViewModel.SaveSourceCommand), ViewBindingTests.Bound(ViewBindingTests.Element("SourceEditorView", "saveBtn"), "Command"));
            service.SaveCurrentSource();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var stored = service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SOURCE>(service.GetCurrentSource().SOURCEID);
            Assert.Equal(service.GetRepositoriesList().Single(r => r.Name == "County Record Office").ID, stored.REPOSITORYID);
            Assert.Equal(type.ID, stored.SOURCETEMPLATECODE);
            Assert.Equal(new[] { "Vol. 2, p. 14", "Water-damaged" }, new[] { stored.BULKCAPTURE, stored.REMARKS });
        }

        /// <summary>
        /// A new repository (RepositoryEditorView's Initialize for the new item: OpenRepository(0)),
        /// its name typed, saved by its Save button: the record change message the screens hear
        /// carries it as new.
        /// </summary>
        [Fact]
        public void NewRepositorySavedByItsSaveButtonIsReportedAsNew()
        {
            var changes = new List<RecordChangeMessage>();
            Messenger.Default.Register<RecordChangeMessage>(this, changes.Add);
            var repositoryEditor = Editor<RepositoryEditorViewModel>(null, ("SaveRepositoryCommand", "ExecuteSaveRepository", "CanSaveRepository"));
            repositoryEditor.OpenRepository(0);
            repositoryEditor.RepositoryData.REPOSITORYNAME = "County Record Office";
            Button(repositoryEditor, "RepositoryEditorView", "saveBtn").Execute(null);

            RecordChangeMessage change = changes.Single();
            Assert.Equal(service.GetRepositoriesList().Single().ID, change.ID);
            Assert.True(change.IsNew);
        }

        /// <summary>
        /// A saved record's Export button with its second choice (ExecuteExportRecordCmd(2)): the
        /// print record message it sends asks for a PDF, not an Excel file.
        /// </summary>
        [Fact]
        public void RecordEditorsSecondExportChoiceAsksForAPdf()
        {
            var sent = new List<PrintRecordMessage>();
            Messenger.Default.Register<PrintRecordMessage>(this, sent.Add);
            var editor = Editor<DocumentEditorViewModel>(null, ("ExportRecordCommand", "ExecuteExportRecordCmd", "CanExportRecord"));
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
            service.SaveCurrentDocument();
            editor.ExportRecordCommand.Execute(2);

            PrintRecordMessage export = sent.Single();
            Assert.True(export.ExportToPdf && !export.ExportToExcel);
        }

        /// <summary>
        /// The new-subject dialog for a person (NewSubjectView's constructor and Window_Loaded:
        /// InitLists, SelectedSubjectType, GetSubject).
        /// </summary>
        NewSubjectViewModel NewPersonDialog()
        {
            var dialog = new NewSubjectViewModel(service, dialogs, config);
            dialog.InitLists();
            dialog.SelectedSubjectType = (int)ESubjectType.Person;
            dialog.GetSubject();
            return dialog;
        }

        /// <summary>
        /// The names typed into the person panel's boxes by their labels; the save button's click
        /// refuses the dialog while its command cannot run ("A name must be entered.").
        /// </summary>
        [Fact]
        public void NewPersonIsStoredWithTheSurnameAndGivenNamesTypedUnderTheirLabelsAndNotWithoutAName()
        {
            var dialog = NewPersonDialog();
            Enter(dialog.SubjectModel, "Given names", "Mary Ann");
            Assert.False(dialog.SaveNewSubjectCommand.CanExecute(null));
            Enter(dialog.SubjectModel, "Surname", "Jones");
            dialog.SaveNewSubjectCommand.Execute(null);

            service.RefreshSubjectsList((int)ESubjectType.Standard, EListControlTypes.Grid);
            var person = service.GetSubjGridList().Single();
            Assert.Equal(new[] { "Jones", "Mary Ann" }, new[] { person.Name1, person.Name2 });
        }

        /// <summary>A person with this surname, typed into the new-subject dialog and saved.</summary>
        long NewPerson(string surname)
        {
            var dialog = NewPersonDialog();
            Enter(dialog.SubjectModel, "Surname", surname);
            dialog.SaveNewSubjectCommand.Execute(null);
            return dialog.SubjectModel.SUBJECTID;
        }

        /// <summary>
        /// A new information record opened in its editor: OpenDocument's new record and its settings
        /// (the editor's constructor and field rows need WPF).
        /// </summary>
        void NewRecord()
        {
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
        }

        /// <summary>
        /// A new information record with persons (the new-subject dialog's, with these surnames)
        /// linked to it, and the side panel view model that its editor's events and family panels
        /// both get (DocSidePanelContext), filled by the editor's loaded message. The record is
        /// opened and the persons linked as in SubjectJobTests (the editor's constructor and field
        /// rows need WPF).
        /// </summary>
        SidePanelViewModel RecordSidePanel(out EventService events, out FamilyService families, out long[] persons, params string[] surnames)
        {
            persons = surnames.Select(NewPerson).ToArray();
            events = new EventService(dialogs, config, media, service);
            families = new FamilyService(dialogs, config, media, service, events, new PeopleService(dialogs, config, media, service));
            var panel = new SidePanelViewModel(service, dialogs, media, events, families, config);
            NewRecord();
            for (int line = 1; line <= persons.Length; line++)
                service.GetCurrentDocument().DocSubjects.Add(service.LinkExistingSubjDocument(service.CurrentDocumentID(), line, persons[line - 1]));
            Messenger.Default.Send(Loaded);
            return panel;
        }

        static EditorDataLoadedMessage Loaded => new EditorDataLoadedMessage { EditorContext = EEditorContext.Document, TemplateCode = Constants.DOC_GENERIC_TEMPLATECODE };

        /// <summary>
        /// A birth and a family added on a new information record by the Add buttons of its
        /// editor's events and family panels. The Add Family button's handler pumps WPF messages
        /// and then opens the WPF participant manager: the calls beneath it. Both are read back on
        /// the person once the record is saved.
        /// </summary>
        [Fact]
        public void EventAndFamilyAddedByTheRecordSidePanelsButtonsAreSavedWithTheRecord()
        {
            var panel = RecordSidePanel(out EventService events, out FamilyService families, out long[] persons, "Jones");

            Button(panel, "EventsPanel", "addEventBtn").Execute(null);
            panel.EventItemsSet.Single().Column1Text = "Birth";
            // The birth selected in the events grid, the person in the record's subjects grid.
            panel.SelectedEvent = panel.EventItemsSet.Single();
            panel.SelectedEvents.Add(panel.SelectedEvent);
            Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = service.GetCurrentDocument().DetailContent.Records[0] });
            Button(panel, "EventsPanel", "addEventPersonBtn").Execute(null);
            Assert.Same(panel.AddFamilyCommand, Button(panel, "FamilyPanel", "addFamilyBtn"));
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            var family = families.AddNewFamily(false);
            // The participant manager's check box: the person a parent of the family.
            families.AddFamilyMember((Fenvalix.DataService.Wrappers.AssertedTargetModelVM)((FamilyGridModel)family.Model).SourceObject, persons[0], EParentChild.Parent);
            // The editor's save (PerformDocumentSave, after its checks); the person opened in the
            // subject editor (OpenSubject) with its trees.
            service.SaveCurrentDocument();
            service.LoadCurrentSubject(persons[0], ESubjectType.Person);
            events.FillSubjEventTree();
            families.FillSubjFamilyTree();

            Assert.Equal("Birth", service.GetCurrentSubject().Events.Single().TargetTitle);
            Assert.Equal(EParentChild.Parent, service.GetCurrentSubject().Families.Single().SubGroups.Single().PARENTCHILD);
        }

        /// <summary>
        /// A saved record (RecordSidePanel) naming three persons, with a birth and a baptism, each of
        /// all three, added by the events panel's Add buttons, and a family of the three made as the
        /// Add Family button makes it: the calls beneath it as above, then the tree rebuilt when the
        /// participant manager closes (ExecutesManageFamilyMemberCommand), which numbers the members.
        /// </summary>
        SidePanelViewModel SavedRecord(out EventService events, out FamilyService families, out long[] persons)
        {
            var panel = RecordSidePanel(out events, out families, out persons, "Jones", "Smith", "Brown");
            foreach (string title in new[] { "Birth", "Baptism" })
            {
                Button(panel, "EventsPanel", "addEventBtn").Execute(null);
                panel.EventItemsSet.Last().Column1Text = title;
                ChooseEvent(panel, panel.EventItemsSet.Last());
                foreach (var person in service.GetCurrentDocument().DetailContent.Records)
                {
                    Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = person });
                    Button(panel, "EventsPanel", "addEventPersonBtn").Execute(null);
                }
            }
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            var family = (Fenvalix.DataService.Wrappers.AssertedTargetModelVM)((FamilyGridModel)families.AddNewFamily(false).Model).SourceObject;
            foreach (long person in persons)
                families.AddFamilyMember(family, person, EParentChild.Parent);
            panel.FamilyItemsSet = families.GetFamilyTree(false, null, null);
            service.SaveCurrentDocument();
            return panel;
        }

        /// <summary>
        /// The family panel's Generate Families on a new record of two persons, once the participant
        /// manager has closed with no family made (Manage Members then leaves the panel with no
        /// family tree): the record's families are looked for and none found, which is said, with no
        /// error.
        /// </summary>
        [Fact]
        public void GenerateFamiliesOnARecordWithNoFamilySaysNoneWereFound()
        {
            var panel = RecordSidePanel(out _, out _, out _, "Jones", "Smith");
            panel.FamilyItemsSet = null;
            Button(panel, "FamilyPanel", "autoGenFamiliesBtn").Execute(null);

            Assert.True(dialogProxy.Calls.Last().StartsWith("ShowInfoMessage: No families could be identified."), string.Join("\n", dialogProxy.Calls));
            Assert.All(dialogProxy.Calls.Take(dialogProxy.Calls.Count - 1), c => Assert.Contains("System.Windows.Thickness", c));
        }

        static void ChooseEvent(SidePanelViewModel panel, Fenvalix.DataService.Wrappers.TreeGridRecordVM row) { panel.SelectedEvent = row; panel.SelectedEvents.Clear(); panel.SelectedEvents.Add(row); }

        static void ChooseFamilyRow(SidePanelViewModel panel, Fenvalix.DataService.Wrappers.TreeGridRecordVM row) { panel.SelectedFamily = row; panel.SelectedFamilys.Clear(); panel.SelectedFamilys.Add(row); }

        /// <summary>
        /// The right-click menus of a record's events and family panels: on a saved
        /// record with two events, each with all of its three persons, and a family of the three,
        /// the events panel's Move Person Up on the second event's second person, its Remove Person
        /// on the third and its Move Up on that event (which renumbers the events, not their
        /// persons), and the family panel's Move Member Up on the second member and Remove Person on
        /// the third, each the command its menu item binds; with nothing selected, each refuses.
        /// The record is made with the panels' Add buttons as above, saved, and opened again:
        /// OpenDocument's LoadCurrentDocument first shows a status through WPF's dispatcher, so the
        /// calls after it are made here, then the editor's loaded message, which gives the grids new
        /// trees with nothing selected. A row right-clicked is the grid's selected item and only
        /// selected item. The editor's save writes the changes and the new orders, read back from
        /// the file.
        /// </summary>
        [Fact]
        public void EventAndPersonsMovedUpAndPersonsRemovedByTheRecordSidePanelsRowMenusAreSavedWithTheRecord()
        {
            var panel = SavedRecord(out _, out FamilyService families, out long[] persons);
            long record = service.CurrentDocumentID().Value;
            var library = (DataContentLib)typeof(SQLiteDataService).GetField("DataContentLib", Members).GetValue(service);
            library.ClearCurrentDocument();
            typeof(DataContentLib).GetField("CurrentDocumentVM", Members).SetValue(library, typeof(DataContentLib).GetMethod("GetDocumentModel", Members).Invoke(library, new object[] { null, record }));
            service.GetCustomDocSettings();
            Messenger.Default.Send(Loaded);
            panel.SelectedEvents.Clear();
            panel.SelectedFamilys.Clear();

            ICommand moveUp = Button(panel, "EventsPanel", "EvtUpMenuItem"), movePersonUp = Button(panel, "EventsPanel", "EvtPerUpMenuItem"), removeEventPerson = Button(panel, "EventsPanel", "RemovePerMenuItem");
            ICommand moveMemberUp = Button(panel, "FamilyPanel", "FamPerUpMenuItem"), removeMember = Button(panel, "FamilyPanel", "RemovePerMenuItem");
            Assert.False(moveUp.CanExecute(null) || movePersonUp.CanExecute(null) || removeEventPerson.CanExecute(null) || moveMemberUp.CanExecute(null) || removeMember.CanExecute(null));
            // A person's row under the participants or members heading (line type 10) of an event or family.
            Fenvalix.DataService.Wrappers.TreeGridRecordVM Person(Fenvalix.DataService.Wrappers.TreeGridRecordVM row, long id) => row.Children.Single(c => c.ExportTypeCode == 10).Children.Single(p => p.SubjectID == id);
            var baptism = panel.EventItemsSet[1];
            ChooseEvent(panel, Person(baptism, persons[1]));
            movePersonUp.Execute(null);
            // The alternate name row under a person is no person of the event: the person items refuse it.
            ChooseEvent(panel, Person(baptism, persons[0]).Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.AkaNoteSet));
            Assert.False(movePersonUp.CanExecute(null) || removeEventPerson.CanExecute(null));
            ChooseEvent(panel, Person(baptism, persons[2]));
            removeEventPerson.Execute(null);
            ChooseEvent(panel, baptism);
            moveUp.Execute(null);
            // The members in the reopened family, in the order they were added.
            var members = panel.FamilyItemsSet.Single().Children.Single(c => c.ExportTypeCode == 10).Children.ToArray();
            ChooseFamilyRow(panel, members[1]);
            moveMemberUp.Execute(null);
            ChooseFamilyRow(panel, members[2]);
            removeMember.Execute(null);
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal(new[] { "Baptism", "Birth" }, db.Query<string>("SELECT TITLE FROM EVENT WHERE DOCUMENTID = @record ORDER BY SEQUENCENO", new { record }));
            Assert.Equal(new[] { $"Baptism {persons[1]} 1", $"Baptism {persons[0]} 2", $"Birth {persons[0]} 1", $"Birth {persons[1]} 2", $"Birth {persons[2]} 3" },
                db.Query<string>("SELECT e.TITLE || ' ' || a.SUBJECTID || ' ' || a.SEQUENCENO FROM EVENTASSERTION a JOIN EVENT e ON e.EVENTID = a.EVENTID WHERE a.DOCUMENTID = @record ORDER BY e.SEQUENCENO, a.SEQUENCENO", new { record }));
            Assert.Equal(new[] { persons[1], persons[0] }, db.Query<long>("SELECT SUBJECTID FROM FAMILYASSERTION WHERE DOCUMENTID = @record ORDER BY SEQUENCENO", new { record }));
        }

        /// <summary>
        /// The events panel's buttons on the saved record above: the birth's date and place typed
        /// into its rows and its first person marked principal (as event generation marks a record's
        /// principals; it reads the template's field rows, which need WPF), Update Vitals gives that
        /// person the birth's date and place; Remove Event on a person's row of the baptism removes
        /// the baptism. The editor's save writes both, read back from the file.
        /// </summary>
        [Fact]
        public void VitalsTakenFromTheBirthAndAnEventRemovedByTheRecordEventsPanelsButtonsAreSavedWithTheRecord()
        {
            var panel = SavedRecord(out _, out _, out long[] persons);
            long record = service.CurrentDocumentID().Value;
            var birth = panel.EventItemsSet[0];
            birth.Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailDate).Column2Text = "1850";
            birth.Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailPlaceSummary).Column2Text = "Ohio";
            ((Fenvalix.DataService.Wrappers.AssertedTargetModelVM)((EventGridModel)birth.Model).SourceObject).SubGroups[0].ISPRINCIPAL = true;
            Button(panel, "EventsPanel", "updateVitalsBtn").Execute(null);
            ChooseEvent(panel, panel.EventItemsSet[1].Children.Single(c => c.ExportTypeCode == 10).Children[2]);
            Button(panel, "EventsPanel", "removeEventBtn").Execute(null);
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal(new[] { "Birth" }, db.Query<string>("SELECT TITLE FROM EVENT WHERE DOCUMENTID = @record", new { record }));
            Assert.Equal(new[] { "1850 Ohio", " ", " " }, db.Query<string>("SELECT IFNULL(EVENT1DATE, '') || ' ' || IFNULL(EVENT1LOCATION, '') FROM SUBJECT ORDER BY SUBJECTID"));
        }

        /// <summary>
        /// The family panel's buttons on the saved record above. Manage Members opens the WPF
        /// participant manager, so the calls beneath it are made in the handler's order: the record's
        /// subjects grid has sent its rows' order once loaded; the chosen family is the target, each
        /// person's relation in it is read and the persons are put in the grid's order; the manager's
        /// OK applies each person, Brown unticked and Smith ticked as a child; the family tree is
        /// rebuilt. Then Add Member with Brown chosen in the subjects grid adds him as a child, and
        /// the record is saved; Remove Family on a member's row removes the family, saved again.
        /// </summary>
        [Fact]
        public void MembersManagedAndAddedAndTheFamilyRemovedByTheRecordFamilyPanelsButtonsAreSavedWithTheRecord()
        {
            var panel = SavedRecord(out _, out FamilyService families, out long[] persons);
            long record = service.CurrentDocumentID().Value;
            var records = service.GetCurrentDocument().DetailContent.Records;
            Messenger.Default.Send(new SubjectGridRowMapping { RowMapping = Enumerable.Range(0, 3).ToDictionary(row => row, row => persons[row]) });
            ChooseFamilyRow(panel, panel.FamilyItemsSet.Single());
            Assert.True(Button(panel, "FamilyPanel", "manageFamilyMembersBtn").CanExecute(null));
            typeof(SidePanelViewModel).GetField("_TargetATM", Members).SetValue(panel, ((FamilyGridModel)panel.SelectedFamily.Model).SourceObject);
            foreach (object person in records)
                panel.UpdateParentChildStatus(person);
            typeof(SidePanelViewModel).GetMethod("ReorderParticipants", Members).Invoke(panel, null);
            foreach (ExpandoVM person in panel.Participants)
            {
                if (person.SubjectID == persons[1]) person.ParentChild = (int)EParentChild.Child;
                panel.ApplyManagementChanges(person, person.SubjectID != persons[2], EAssertedTargetClass.Families);
            }
            panel.FamilyItemsSet = families.GetFamilyTree(false, null, null);
            Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = records[2] });
            ChooseFamilyRow(panel, panel.FamilyItemsSet.Single());
            Button(panel, "FamilyPanel", "addFamilyMemberBtn").Execute(null);
            service.SaveCurrentDocument();
            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal(new[] { $"{persons[0]} {(int)EParentChild.Parent}", $"{persons[1]} {(int)EParentChild.Child}", $"{persons[2]} {(int)EParentChild.Child}" },
                db.Query<string>("SELECT SUBJECTID || ' ' || PARENTCHILD FROM FAMILYASSERTION WHERE DOCUMENTID = @record ORDER BY SEQUENCENO", new { record }));

            ChooseFamilyRow(panel, panel.FamilyItemsSet.Single().Children.Single(c => c.ExportTypeCode == 10).Children[0]);
            Button(panel, "FamilyPanel", "removeFamilyBtn").Execute(null);
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal(0, db.ExecuteScalar<long>("SELECT COUNT(*) FROM FAMILYASSERTION WHERE DOCUMENTID = @record", new { record }));
            Assert.Equal(0, db.ExecuteScalar<long>("SELECT COUNT(*) FROM FAMILYGROUP WHERE DOCUMENTID = @record", new { record }));
        }

        /// <summary>
        /// The subject editor on a person of the saved record above, who is also named
        /// with another on a second record and is the target of a research objective. OpenSubject's
        /// SetupSupportedViews builds the WPF tab panels, so the calls before it are made here. The
        /// event and family panels show each row's texts in their columns and the rows under it; the
        /// second record chosen in its tab's grid lists its two persons in the names panel. Choosing
        /// the objective in the planning panel sends PlanningObjectiveChangeMessage, and the targets
        /// view's Add Person opens the WPF subject selector, whose Link sends AddLinkSubjectMessage:
        /// their handlers get them here. Then Move Member Down on the first member's row, and Move
        /// Member Up on the Remarks rows (line type 212) of the two members now first and third.
        /// Closing the editor saves the person (CanCloseEditor first writes the WPF panel sizes, then
        /// asks, then saves), and the family's order is read back from the file.
        /// </summary>
        [Fact]
        public void SubjectEditorShowsTheRowsNamesAndTargetsOfAPersonAndMovesAMemberByItsDetailRow()
        {
            SavedRecord(out EventService events, out FamilyService families, out long[] persons);
            long record = service.CurrentDocumentID().Value;
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
            for (int line = 1; line <= 2; line++)
                service.GetCurrentDocument().DocSubjects.Add(service.LinkExistingSubjDocument(service.CurrentDocumentID(), line, persons[line - 1]));
            service.SaveCurrentDocument();
            long document = service.CurrentDocumentID().Value;
            service.AddNewResearchTargetLink(service.CreateNewResearchObjective(service.CreateNewProject(true).PROJECTID, true).RESEARCHOBJECTIVEID, persons[0], EResearchTargetType.Person);
            var editor = Editor<SubjectEditorViewModel>(new object[] { events, families }, ("MoveFamMemberUpCommand", "ExecutesFamMemberUpCommand", "CanExecFamMemUpCmd"),
                ("MoveFamMemberDownCommand", "ExecutesFamMemberDownCommand", "CanExecFamMemDownCmd"), ("RemoveTargetCommand", "ExecuteRemoveTargetCmd", "CanRemoveTargetCommand"));
            service.LoadCurrentSubject(persons[0], ESubjectType.Person);
            events.FillSubjEventTree();
            families.FillSubjFamilyTree();
            service.GetCurrentSubject().AcceptChanges();

            // A row's text in a panel's column (its FieldName); the persons under a row's participants
            // or members heading (line type 10), reached through the tree's ChildNodesPath.
            string Text(string view, string column, object row) => (string)Get(row, (string)ViewBindingTests.Element(view, column).Attribute("FieldName"));
            IEnumerable<Fenvalix.DataService.Wrappers.TreeGridRecordVM> Under(string view, string tree, object row) =>
                ((IEnumerable)Get(row, (string)ViewBindingTests.Element(view, tree).Attribute("ChildNodesPath"))).Cast<Fenvalix.DataService.Wrappers.TreeGridRecordVM>();
            Fenvalix.DataService.Wrappers.TreeGridRecordVM[] Persons(string view, string tree, object row) => Under(view, tree, Under(view, tree, row).Single(r => r.ExportTypeCode == 10)).ToArray();
            string[] names = { "Jones", "Smith", "Brown" };
            var titles = new List<string>();
            foreach (var item in editor.EventListItems)
            {
                editor.SelectedEventItem = item;
                titles.Add(Text("EventDetailsPanel", "eColumn1", editor.EventItemsSet.Single()));
                Assert.Equal(names, Persons("EventDetailsPanel", "EventsTreeList", editor.EventItemsSet.Single()).Select(p => Text("EventDetailsPanel", "eColumn1", p)));
            }
            Assert.Equal(new[] { "Birth", "Baptism" }, titles);
            editor.SelectedFamilyItem = editor.FamilyListItems.Single();
            Assert.Equal("Jones / Smith", Text("FamilyDetailsPanel", "column2", editor.FamilyItemsSet.Single()));
            var members = Persons("FamilyDetailsPanel", "FamilyTreeList", editor.FamilyItemsSet.Single());
            Assert.Equal(names, members.Select(m => Text("FamilyDetailsPanel", "column1", m)));
            editor.SelectedGenericItem = editor.GenericListItems.Single(d => d.DOCUMENTID == document);
            var listed = (IEnumerable<Fenvalix.DataService.Wrappers.SubjectDataLinkModelVM>)Get(editor, ViewBindingTests.Bound(ViewBindingTests.Element("DocSubjectsPanel", "docSubjectList"), "ItemsSource"));
            Assert.Equal(new[] { "Jones", "Smith" }, listed.Select(n => n.SubjectName));

            typeof(SubjectEditorViewModel).GetMethod("PlanningObjectiveSelectionChange", Members).Invoke(editor, new object[] { new PlanningObjectiveChangeMessage { ObjectiveItem = editor.TaskListItems.Single() } });
            Assert.Same(editor.AddTargetCommand, Button(editor, "TargetSubjectsView", "addPerson"));
            typeof(SubjectEditorViewModel).GetMethod("AddLinkSubject", Members).Invoke(editor, new object[] { new AddLinkSubjectMessage { LinkMode = ELinkMode.ObjectiveSubject,
                SelectedGridItems = new List<SubjListItemModel> { new SubjListItemModel { SUBJECTID = persons[2], SUBJECTTYPE = (long)ESubjectType.Person } } } });
            Assert.Equal(new long?[] { persons[0], persons[2] }, editor.ResearchTargets.Select(t => t.TARGETID));
            editor.SelectedTarget = editor.ResearchTargets.Last();
            Button(editor, "TargetSubjectsView", "delSubject").Execute(null);
            Assert.Equal(persons[0], editor.ResearchTargets.Single().TARGETID);

            ICommand up = Button(editor, "FamilyDetailsPanel", "FamPerUpMenuItem"), down = Button(editor, "FamilyDetailsPanel", "FamPerDownMenuItem");
            editor.SelectedFamily = members[0];
            down.Execute(null);
            editor.SelectedFamily = members[1].Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailRemarks);
            Assert.False(up.CanExecute(null));
            editor.SelectedFamily = members[2].Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailRemarks);
            up.Execute(null);
            Assert.True(service.CurrentSubjectIsChanged());
            service.SaveCurrentSubject(null);

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal(new[] { persons[1], persons[2], persons[0] },
                service.GetDataAccess().GetSQLiteConnection().Query<long>("SELECT SUBJECTID FROM FAMILYASSERTION WHERE DOCUMENTID = @record ORDER BY SEQUENCENO", new { record }));
        }

        /// <summary>
        /// The program's one event service, once the subject editor's Move Person Down has moved the
        /// first person of the Birth of a person of the saved record above (opened as in the test
        /// above), still adds an event to the record, as the record's events panel's Add button asks
        /// it; the record's save writes it.
        /// </summary>
        [Fact]
        public void EventServiceAddsAnEventToTheRecordAfterTheSubjectEditorMovedAPerson()
        {
            SavedRecord(out EventService events, out FamilyService families, out long[] persons);
            long record = service.CurrentDocumentID().Value;
            var editor = Editor<SubjectEditorViewModel>(new object[] { events, families }, ("MoveEvtPersonDownCommand", "ExecutesEvtPersonDownCommand", "CanExecEvtPersDownCmd"));
            service.LoadCurrentSubject(persons[0], ESubjectType.Person);
            events.FillSubjEventTree();
            editor.SelectedEventItem = editor.EventListItems.First();
            editor.SelectedEvent = editor.EventItemsSet.Single().Children.Single(c => c.ExportTypeCode == 10).Children[0];
            ICommand down = Button(editor, "EventDetailsPanel", "EvtPerDownMenuItem");
            Assert.True(down.CanExecute(null));
            down.Execute(null);

            events.AddNewEvent();
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal(3, service.GetDataAccess().GetSQLiteConnection().ExecuteScalar<long>("SELECT COUNT(*) FROM EVENT WHERE DOCUMENTID = @record", new { record }));
        }

        /// <summary>
        /// The rows' own rules, on a record with a Birth of Jones, a Baptism of no one, a
        /// family of Jones and his son Smith, one of Smith alone and one of Smith, Brown and Green as
        /// parents, made as above: in its trees as the side panel shows them (rebuilt by the editor's
        /// loaded message), and as the export editor builds them for it. The export editor's load
        /// (LoadDataPart1, with no primary file: a new GEDCOM) needs WPF (the GEDCOM target dialog,
        /// ExtDataService.Initialize, the wait cursor): the calls beneath it are made in its order,
        /// on the record current in the editor. Smith's parent flag (Column2Text) changed on his row,
        /// the families grid's selected item, rebuilds the family's title.
        /// </summary>
        [Fact]
        public void EventAndFamilyRowsReportTheirRulesOnTheRecordAndInTheExportEditor()
        {
            var panel = RecordSidePanel(out EventService events, out FamilyService families, out long[] persons, "Jones", "Smith", "Brown", "Green");
            foreach (string title in new[] { "Birth", "Baptism" })
            {
                Button(panel, "EventsPanel", "addEventBtn").Execute(null);
                panel.EventItemsSet.Last().Column1Text = title;
            }
            panel.SelectedEvent = panel.EventItemsSet[0];
            panel.SelectedEvents.Add(panel.SelectedEvent);
            Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = service.GetCurrentDocument().DetailContent.Records[0] });
            Button(panel, "EventsPanel", "addEventPersonBtn").Execute(null);
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            // Each family's part for Jones, Smith, Brown and Green (none: not a member). No two share a
            // parent, so the export editor merges none of them.
            EParentChild parent = EParentChild.Parent, child = EParentChild.Child, none = EParentChild.Other;
            foreach (var family in new[] { new[] { parent, child, none, none }, new[] { none, child, none, none }, new[] { none, parent, parent, parent } })
            {
                var target = (Fenvalix.DataService.Wrappers.AssertedTargetModelVM)((FamilyGridModel)families.AddNewFamily(false).Model).SourceObject;
                for (int p = 0; p < 4; p++)
                    if (family[p] != none)
                        families.AddFamilyMember(target, persons[p], family[p]);
            }
            Messenger.Default.Send(Loaded);
            // A row's messages, and those of its rows below; the participants or members heading (line type 10).
            IEnumerable<string> Own(Fenvalix.DataService.Wrappers.TreeGridRecordVM row) => row.Errors.Values.SelectMany(m => m);
            IEnumerable<string> Messages(Fenvalix.DataService.Wrappers.TreeGridRecordVM row) => Own(row).Concat(row.Children.SelectMany(Messages));
            Fenvalix.DataService.Wrappers.TreeGridRecordVM Heading(Fenvalix.DataService.Wrappers.TreeGridRecordVM row) => row.Children.Single(c => c.ExportTypeCode == 10);
            Assert.Empty(Messages(panel.EventItemsSet[0]).Concat(Messages(panel.FamilyItemsSet[0])));
            Assert.Contains("Events must have at least one participant.", Own(Heading(panel.EventItemsSet[1])));
            Assert.Equal(new[] { "Families must have at least two members." }, Own(Heading(panel.FamilyItemsSet[1])));
            Assert.Equal(new[] { "Too many parents." }, Own(Heading(panel.FamilyItemsSet[2])));

            var editor = ExportEditor(events, families);
            Assert.Empty(Messages(editor.EventItemsSet[0]).Concat(Messages(editor.FamilyItemsSet[0])));
            Assert.Contains("Events must have at least one participant.", Own(Heading(editor.EventItemsSet[1])));
            // In the export editor a family's members stand directly under it.
            Assert.Equal(new[] { "Families must have at least two members." }, Own(editor.FamilyItemsSet[1]));
            Assert.Equal(nameof(editor.SelectedFamily), ViewBindingTests.Bound(ViewBindingTests.Element("ExtTransferView", "vtFamilies"), "SelectedItem"));
            editor.SelectedFamily = editor.FamilyItemsSet[0].Children[1];
            editor.SelectedFamily.Column2Text = "1";
            Assert.Equal("Jones / Smith", editor.FamilyItemsSet[0].Column2Text);
        }

        /// <summary>
        /// The export editor on the record current in the editor, as its load (LoadDataPart1, with no
        /// primary file: a new GEDCOM) builds it beneath its WPF steps (the GEDCOM target dialog,
        /// ExtDataService.Initialize, the wait cursor): the file type, the external data service and
        /// the record it keeps, its trees and the record's persons for the participant manager.
        /// </summary>
        ExtTransferViewModel ExportEditor(EventService events, FamilyService families)
        {
            var people = (PeopleService)typeof(FamilyService).GetField("_peopleService", Members).GetValue(families);
            var editor = new ExtTransferViewModel(service, dialogs, config, media, events, families, people, new SourceService(dialogs, config, media, service)) { ExportFileType = EFileInterfaceType.GEDCOM };
            var external = new ExtDataService(dialogs, service, config, media);
            Assert.True(external.CreateExternalDBAccess(EFileInterfaceType.GEDCOM, true));
            typeof(ExtDataService).GetField("_fileType", Members).SetValue(external, EFileInterfaceType.GEDCOM);
            typeof(ExtTransferViewModel).GetField("_ExtDBService", Members).SetValue(editor, external);
            typeof(ExtTransferViewModel).GetField("_ExtDBAccess", Members).SetValue(editor, external.GetExtOtherDataAccess());
            typeof(ExtTransferViewModel).GetField("_CurrentDocument", Members).SetValue(editor, service.GetCurrentDocument());
            people.ResetPeople();
            editor.PeopleItemsSet = people.GetPeopleTree(service.GetCurrentDocument().DocSubjects, external.GetExtOtherDataAccess(), external);
            editor.EventItemsSet = events.GetDocEventTree(true, external.GetExtOtherDataAccess());
            families.SetExtFilePath(editor.ExportFilePath);
            editor.FamilyItemsSet = families.GetFamilyTree(true, external.GetExtOtherDataAccess(), external);
            editor.Participants = service.GetCurrentDocument().DetailContent.Records;
            return editor;
        }

        /// <summary>
        /// The export editor's Add family and Advanced options buttons, on a record naming Jones and
        /// Smith, with no family yet. Add family's handler adds the family and selects it, then pumps
        /// WPF messages and opens the WPF participant manager: beneath that, the manager set on the
        /// family (ExecutesManageFamilyMemberCommand), Jones ticked as a parent and Smith as a child;
        /// the family is then loaded as the Export button loads each ticked family. Advanced options'
        /// handler opens the WPF dialog, which initialises the locator's AdvancedOptionsViewModel for
        /// the file's type: Export alternate IDs ticked, the AFN chosen, OK; the choice is read back
        /// from the file and shown in the editor.
        /// </summary>
        [Fact]
        public void FamilyAddedAndAlternateIDsChosenInTheExportEditor()
        {
            RecordSidePanel(out EventService events, out FamilyService families, out long[] persons, "Jones", "Smith");
            var editor = ExportEditor(events, families);
            ICommand add = Button(editor, "ExtTransferView", "AddFamilyButton");
            Assert.True(add.CanExecute(null));
            Assert.Null(editor.FamilyItemsSet);
            Assert.Throws<InvalidProgramException>(() => add.Execute(null)); // at DBUtils.DoEvents: WPF's Application.Current
            typeof(ExtTransferViewModel).GetField("_TargetATM", Members).SetValue(editor, ((FamilyGridModel)editor.SelectedFamily.Model).SourceObject);
            foreach (ExpandoVM person in editor.Participants)
            {
                editor.UpdateParentChildStatus(person);
                person.ParentChild = (int)(person.SubjectID == persons[0] ? EParentChild.Parent : EParentChild.Child);
                editor.ApplyManagementChanges(person, true, EAssertedTargetClass.Families);
            }
            var exported = families.LoadExportFamily(editor.FamilyItemsSet.Single()).Cast<FamilyMember>();
            Assert.Equal(new[] { "Jones Parent", "Smith Child" }, exported.Select(m => m.Name + " " + m.FamilyPsn));

            Assert.True(Button(editor, "ExtTransferView", "AdvancedOptionsButton").CanExecute(null));
            var options = new AdvancedOptionsViewModel(service, dialogs, config);
            typeof(AdvancedOptionsViewModel).GetMethod("Initialize", Members).Invoke(options, new object[] { EFileInterfaceType.GEDCOM, service.GetCurrentExtFileID().GetValueOrDefault() });
            options.AdvancedAltIDExportActive = true;
            options.AdvancedAltIDExportSelection = options.AdvancedAltIDExportList.Single(o => o.IntValue == (int)EAltIDHandling.AFN);
            options.SetAdvancedAltIDCommand.Execute(null);

            Assert.Equal(EAltIDHandling.AFN, service.GetDataAccess().GetExportAltID());
            Assert.Equal("Option set: Export Alternate ID as GEDCOM AFN value.", editor.AdvancedExportText);
        }

        /// <summary>
        /// The advanced options dialog for a type that offers alternate IDs (V60), on a
        /// file whose stored choice is None: the AFN chosen in its export box and OK saved.
        /// </summary>
        [Fact]
        public void AlternateIDChosenForATypeThatOffersItIsSavedOverAStoredNone()
        {
            Assert.Equal(EAltIDHandling.None, service.GetDataAccess().GetExportAltID());
            var options = new AdvancedOptionsViewModel(service, dialogs, config);
            typeof(AdvancedOptionsViewModel).GetMethod("Initialize", Members).Invoke(options, new object[] { EFileInterfaceType.V60, 0L });
            options.AdvancedAltIDExportSelection = options.AdvancedAltIDExportList.Single(o => o.IntValue == (int)EAltIDHandling.AFN);
            options.SetAdvancedAltIDCommand.Execute(null);

            Assert.Equal(EAltIDHandling.AFN, service.GetDataAccess().GetExportAltID());
        }

        /// <summary>
        /// A research form's field whose wrapper runs no data annotation check: that check reads the
        /// attributes of the WPF types among its properties, which Mono cannot (the field model has no
        /// annotations to check).
        /// </summary>
        class ResearchField : Fenvalix.DataService.Wrappers.FieldModelVM
        {
            ResearchField() : base(null) { }
            public override void Validate() { }
        }

        /// <summary>
        /// A research editor's form (FormStyleView) at its level: the view's constructor and the editor
        /// view's FillContentFrames (LoadData). Under Mono the data service cannot build the form's
        /// fields (a field model's constructor makes a WPF Thickness; the service reports that and its
        /// layout stays empty): they are made here from the layout template's rows and their info types
        /// without their constructors, each wrapper given its model and the change stores its base
        /// constructor makes, and put in that layout.
        /// </summary>
        FormStyleViewModel ResearchForm(ETemplateLevelType level, EEditorContext context)
        {
            var layout = service.GetCurrentResearchLayout(level);
            foreach (var row in service.GetDataAccess().GetPageInfoDesc(layout.TemplateCode, 0, 0))
            {
                var type = service.GetDataAccess().GetInformationTypeByCode(row.INFOTYPECODE.Value);
                var model = (Fenvalix.Models.FieldModel)FormatterServices.GetUninitializedObject(typeof(Fenvalix.Models.FieldModel));
                model.INFODESCCODE = row.INFODESCCODE; model.INFOTYPECODE = type.INFOTYPECODE; model.HEADERLABEL = row.HEADERLABEL; model.ISVISIBLE = row.ISVISIBLE == 1;
                model.LABELWIDTH = row.LABELWIDTH; model.CONTROLWIDTH = row.CONTROLWIDTH; model.CONTROLTYPE = (EInfoControlType)type.CONTROLTYPE; model.VALUETYPE = (EInfoValueType)type.VALUETYPE;
                var field = (ResearchField)FormatterServices.GetUninitializedObject(typeof(ResearchField));
                typeof(Fenvalix.DataService.Wrappers.NotifyDataErrorInfoBase).GetConstructor(Members, null, Type.EmptyTypes, null).Invoke(field, null);
                foreach (FieldInfo store in typeof(Fenvalix.DataService.Wrappers.ModelWrapper<Fenvalix.Models.FieldModel>).GetFields(Members))
                    store.SetValue(field, store.FieldType == model.GetType() ? model : Activator.CreateInstance(store.FieldType));
                layout.Fields.Add(field);
            }
            var form = new FormStyleViewModel(service, config, dialogs, media) { ViewModelLevel = level, ViewModelEditorContext = context };
            form.LoadData(level, context);
            return form;
        }

        /// <summary>Text typed into the form's field under a label: written where the text field's editor binds its EditValue.</summary>
        static void TypeInto(FormStyleViewModel form, string label, string text)
        {
            XElement editor = XDocument.Parse(ViewBindingTests.Xaml("FormStyleView")).Descendants().Single(e => (string)e.Attribute(ViewBindingTests.X + "Key") == "TextFieldTemplate").Descendants().Single(e => e.Attribute("EditValue") != null);
            typeof(FormFieldModel).GetProperty(ViewBindingTests.Bound(editor, "EditValue")).SetValue(form.FormFields.Single(f => f.FieldModel.HEADERLABEL == label), text);
        }

        /// <summary>
        /// A new project's and a new task's title and one more field typed into their editors' forms
        /// and saved by the Save buttons; the task's Save refuses it until its objective is
        /// chosen. The editors' steps need WPF (OpenProject's and OpenResearchTask's grid Bindings, and
        /// the column layout the save handlers read from the WPF grid first): the calls beneath them
        /// are made in their order (the new record, and OpenResearchTask's choice of the task's project;
        /// the save and clear). The task's objective (made by the data service) is not chosen at first.
        /// </summary>
        [Fact]
        public void ProjectAndTaskFieldsTypedIntoTheirFormsAreSavedByTheSaveButtonsAndATaskWithoutItsObjectiveIsNot()
        {
            var projectEditor = Editor<ProjectEditorViewModel>(null, ("SaveResearchCommand", "ExecuteSaveResearch", "CanSaveResearch"));
            long project = service.CreateNewProject(true).PROJECTID;
            var form = ResearchForm(ETemplateLevelType.Project, EEditorContext.Project);
            TypeInto(form, "Title:", "Smith family");
            TypeInto(form, "Purpose:", "Find John's parents");
            Assert.True(Button(projectEditor, "ProjectEditorView", "saveBtn").CanExecute(null));
            service.SaveCurrentProject();
            service.ClearCurrentProject();

            var objective = service.CreateNewResearchObjective(project, true);
            objective.TITLE = "John's baptism";
            service.SaveCurrentResearchObjective();
            var taskEditor = Editor<TaskEditorViewModel>(null, ("SaveResearchCommand", "ExecuteSaveResearch", "CanSaveResearch"));
            service.CreateNewTask(project, 0, null);
            taskEditor.SelectedProject = taskEditor.ProjectList.Single(p => p.ID == project);
            form = ResearchForm(ETemplateLevelType.Task, EEditorContext.Task);
            TypeInto(form, "Title:", "Search the parish registers");
            TypeInto(form, "Results:", "Baptised 1850 at Leeds");
            ICommand save = Button(taskEditor, "TaskEditorView", "saveBtn");
            Assert.False(save.CanExecute(null));
            // The list names the service's current objective with its ID.
            Choose(taskEditor, "TaskEditorView", "objectiveCombo", $"John's baptism ({objective.RESEARCHOBJECTIVEID})");
            Assert.True(save.CanExecute(null));
            service.SaveCurrentResearchTask();
            service.ClearCurrentTask();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal("Smith family|Find John's parents", db.QuerySingle<string>("SELECT TITLE || '|' || PURPOSE FROM PROJECT"));
            Assert.Equal("Search the parish registers|Baptised 1850 at Leeds|John's baptism", db.QuerySingle<string>("SELECT t.TITLE || '|' || t.RESULTS || '|' || o.TITLE FROM RESEARCHTASK t JOIN RESEARCHOBJECTIVE o ON o.RESEARCHOBJECTIVEID = t.RESEARCHOBJECTIVEID"));
        }

        /// <summary>
        /// A person opened in the subject editor as OpenSubject opens it, up to SetupSupportedViews,
        /// which builds the WPF tab panels.
        /// </summary>
        SubjectEditorViewModel SubjectEditor(long person, params (string Command, string Execute, string CanExecute)[] commands)
        {
            var events = new EventService(dialogs, config, media, service);
            var families = new FamilyService(dialogs, config, media, service, events, new PeopleService(dialogs, config, media, service));
            var editor = Editor<SubjectEditorViewModel>(new object[] { events, families }, commands);
            service.LoadCurrentSubject(person, ESubjectType.Person);
            events.FillSubjEventTree();
            families.FillSubjFamilyTree();
            service.GetCurrentSubject().AcceptChanges();
            return editor;
        }

        /// <summary>
        /// The subject editor's Save button on a person whose sex is typed into the Sex box (SexBox
        /// binds SubjectDataModel.SUBJECT.SEX), and its Delete button on another, a research target.
        /// Both handlers (ExecuteSaveSubject, ExecuteDeleteSubject) first keep the tab panels' column
        /// layouts (SaveColumnDetails), whose views (SubjEditorViewVM) hold WPF controls that Mono
        /// cannot load: their other calls are made here in their order. The change is saved, the
        /// other person and the target are deleted; read back from the file.
        /// </summary>
        [Fact]
        public void SubjectEditorsSaveAndDeleteButtonsSaveAPersonsChangeAndDeleteAnotherWithItsResearchTarget()
        {
            long person = NewPerson("Jones"), deleted = NewPerson("Smith");
            service.AddNewResearchTargetLink(service.CreateNewResearchObjective(service.CreateNewProject(true).PROJECTID, true).RESEARCHOBJECTIVEID, deleted, EResearchTargetType.Person);
            var editor = SubjectEditor(person, ("SaveSubjectCommand", "ExecuteSaveSubject", "CanSaveSubject"));
            editor.SubjectDataModel.SUBJECT.SEX = "F";
            Assert.True(Button(editor, "SubjectEditorView", "saveBtn").CanExecute(null));
            service.GetCurrentSubject().SUBJECT.ReapplyValidation();
            Assert.False(service.GetCurrentSubject().SUBJECT.HasErrors);
            Assert.True(service.CurrentSubjectIsChanged());
            service.SaveCurrentSubject(null);
            editor = SubjectEditor(deleted, ("DeleteSubjectCommand", "ExecuteDeleteSubject", "CanExecuteDeleteSubject"));
            Assert.True(Button(editor, "SubjectEditorView", "deleteBtn").CanExecute(null) && editor.CurrentSubjectId > 0);
            service.DeleteCurrentSubject();

            Assert.Empty(dialogProxy.Calls);
            Assert.Equal("F", service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>(person).SEX);
            Assert.Null(service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>(deleted));
            Assert.Empty(service.GetDataAccess().GetSQLiteConnection().Query<long>("SELECT TARGETID FROM RESEARCHTARGETLINK"));
        }

        /// <summary>
        /// On the subject editor's Generic Records tab (ChangeActiveView sets CurrentTabType after
        /// showing the tab's WPF panel), the Link button opens the WPF document selector for the
        /// tab's records, whose Link sends AddLinkDocumentMessage with the editor's context: its
        /// handler gets it here, for a saved record. The Unlink button, refused with no record
        /// chosen in the tab's grid, unlinks the one chosen. Both handlers end in RefreshTabWeights,
        /// which sets the WPF tab headers' font weights: that throws here (Unlink's handler reports
        /// it), after the link is made or removed. Read back from the file.
        /// </summary>
        [Fact]
        public void SubjectEditorsLinkAndUnlinkButtonsLinkARecordToThePersonAndUnlinkIt()
        {
            long person = NewPerson("Jones");
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
            service.SaveCurrentDocument();
            long record = service.CurrentDocumentID().Value;
            var editor = SubjectEditor(person, ("UnlinkDocSubjCommand", "ExecuteUnlinkDocSubj", "CanExecuteUnlinkDocSubj"));
            editor.CurrentTabType = EChildListTabType.Generic;
            ICommand unlink = Button(editor, "SubjectEditorView", "unlinkBtn");
            Assert.False(unlink.CanExecute(null));
            long Links() => service.GetDataAccess().GetSQLiteConnection().ExecuteScalar<long>("SELECT COUNT(*) FROM SUBJECTDOCUMENTLINK WHERE SUBJECTID = @person AND DOCUMENTID = @record", new { person, record });

            Assert.Same(editor.LinkDocSubjCommand, Button(editor, "SubjectEditorView", "linkBtn"));
            var link = new AddLinkDocumentMessage { EditorContext = EEditorContext.Subject, SelectedGridItems = new System.Collections.ObjectModel.ObservableCollection<object> { new DocListItemModel { DOCUMENTID = record } } };
            Assert.IsType<TypeLoadException>(Assert.Throws<TargetInvocationException>(() => typeof(SubjectEditorViewModel).GetMethod("AddLinkDocument", Members).Invoke(editor, new object[] { link })).InnerException);
            Assert.Equal(1, Links());
            Assert.Same(editor.GenericListItems.Single(), editor.SelectedGenericItem);
            Assert.True(unlink.CanExecute(null));
            unlink.Execute(null);

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.", c));
            Assert.Contains("TypeLoadException", dialogProxy.Calls.Last());
            Assert.Equal(0, Links());
            Assert.Empty(editor.GenericListItems);
        }

        /// <summary>
        /// The record editor's New Subject and Link Subject buttons (DocumentEditorView's constructor
        /// first calls Initialize), refused before a record is open, then on a new record (OpenDocument
        /// as above). New Subject adds a person's row to the record's subjects grid, whose name cells
        /// take the name. Link Subject opens the WPF subject selector, whose Link sends
        /// AddLinkSubjectMessage: its handler gets it here. The editor's save (PerformDocumentSave:
        /// the grid page (WPF) hands its rows to the subjects first, UpdateDocSubjectsContent) stores
        /// both with the record, read back from the file.
        /// </summary>
        [Fact]
        public void RecordEditorsNewSubjectAndLinkSubjectButtonsAddANewAndAnExistingPersonToTheRecord()
        {
            long existing = NewPerson("Smith");
            var editor = Editor<DocumentEditorViewModel>(null, ("NewSubjectDocumentCommand", "ExecuteNewSubjectDocument", "CanNewSubjectDocument"),
                ("LinkSubjectDocumentCommand", "ExecuteLinkSubjectDocument", "CanLinkSubjectDocument"));
            editor.Initialize();
            ICommand newSubject = Button(editor, "DocumentEditorView", "newSubjectBtn"), linkSubject = Button(editor, "DocumentEditorView", "linkSubjectBtn");
            Assert.False(newSubject.CanExecute(null) || linkSubject.CanExecute(null));
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();

            newSubject.Execute(null);
            dynamic row = service.GetCurrentDocument().DetailContent.Records.Single();
            row["Name1"] = "Jones";
            row["Name2"] = "Mary";
            Assert.True(linkSubject.CanExecute(null));
            typeof(DocumentEditorViewModel).GetMethod("AddLinkSubject", Members).Invoke(editor, new object[] { new AddLinkSubjectMessage { LinkMode = ELinkMode.DocumentSubject,
                SelectedGridItems = new List<SubjListItemModel> { new SubjListItemModel { SUBJECTID = existing, SUBJECTTYPE = (long)ESubjectType.Person } } } });
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var linked = service.GetDataAccess().GetSQLiteConnection().Query<long>("SELECT SUBJECTID FROM SUBJECTDOCUMENTLINK WHERE DOCUMENTID = @record", new { record = service.CurrentDocumentID() });
            Assert.Equal(new[] { "Jones Mary", "Smith " }, linked.Select(id => service.GetSubject(id)).Select(p => p.Name1 + " " + p.Name2).OrderBy(n => n));

            // The new person's row, changed after that save, is saved with the record again.
            row["Name1"] = "Brown";
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            service.SaveCurrentDocument();
            Assert.Equal(new[] { "Brown Mary", "Smith " }, linked.Select(id => service.GetSubject(id)).Select(p => p.Name1 + " " + p.Name2).OrderBy(n => n));
        }

        /// <summary>
        /// On a new project's objective, two persons added as research targets by the Add Person
        /// button of the targets view that the objective editor hosts with its own view model
        /// (ObjectiveEditorView's constructor), and one removed by its Delete button; the objective's
        /// task deleted by the task editor's Delete button. Add Person opens the WPF subject
        /// selector, whose Link sends AddLinkSubjectMessage: its handler gets it here. The objective
        /// editor's Save, OpenResearchTask and the Delete button's handler need WPF (each first reads
        /// or sets up the WPF grid's columns): the calls beneath them are made in their order (the
        /// objective's save; the task loaded; the task deleted). Delete's only check is that none of
        /// the editor's commands is running.
        /// </summary>
        [Fact]
        public void ObjectiveTargetsAddedAndRemovedAndItsTaskDeletedByTheirEditorsButtons()
        {
            long[] persons = new[] { "Jones", "Smith" }.Select(NewPerson).ToArray();
            long project = service.CreateNewProject(true).PROJECTID;
            var objective = service.CreateNewResearchObjective(project, true);
            objective.TITLE = "John's baptism";
            var objectiveEditor = Editor<ObjectiveEditorViewModel>(null, ("AddTargetCommand", "ExecuteAddTargetCmd", "CanAddTarget"), ("RemoveTargetCommand", "ExecuteRemoveTargetCmd", "CanRemoveTargetCommand"));
            Assert.True(Button(objectiveEditor, "TargetSubjectsView", "addPerson").CanExecute(EResearchTargetType.Person));
            typeof(ObjectiveEditorViewModel).GetMethod("AddLinkSubject", Members).Invoke(objectiveEditor, new object[] { new AddLinkSubjectMessage { LinkMode = ELinkMode.DocumentSubject,
                SelectedGridItems = persons.Select(p => new SubjListItemModel { SUBJECTID = p, SUBJECTTYPE = (long)ESubjectType.Person }).ToList() } });
            service.SaveCurrentResearchObjective();
            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal(persons, db.Query<long>("SELECT TARGETID FROM RESEARCHTARGETLINK ORDER BY TARGETID"));
            objectiveEditor.SelectedTarget = objectiveEditor.ResearchTargets.Single(t => t.TARGETID == persons[1]);
            Button(objectiveEditor, "TargetSubjectsView", "delSubject").Execute(null);
            service.SaveCurrentResearchObjective();
            Assert.Equal(new[] { persons[0] }, db.Query<long>("SELECT TARGETID FROM RESEARCHTARGETLINK"));

            service.CreateNewTask(project, objective.RESEARCHOBJECTIVEID, null).TITLE = "Search the parish registers";
            service.SaveCurrentResearchTask();
            long task = service.GetCurrentResearchTask().TASKID;
            service.ClearCurrentTask();
            var taskEditor = Editor<TaskEditorViewModel>(null, ("DeleteTaskCommand", "ExecuteDeleteTask", "CanExecuteDeleteTask"));
            service.LoadCurrentResearchTask(project, objective.RESEARCHOBJECTIVEID, task);
            Assert.True(Button(taskEditor, "TaskEditorView", "deleteBtn").CanExecute(null));
            service.DeleteTask(taskEditor.TaskData.TASKID);

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal(0, db.ExecuteScalar<long>("SELECT COUNT(*) FROM RESEARCHTASK"));
        }

        /// <summary>
        /// The source panel of the information record editor (SourcePanelView, in the record's
        /// context) on a new record; the editor's loaded message, which fills the panel's lists and
        /// then posts to WPF's dispatcher, is not needed by the steps here.
        /// </summary>
        SourcePanelViewModel RecordSourcePanel()
        {
            var panel = new SourcePanelViewModel(service, dialogs, media, config, null, null) { EditorContext = EEditorContext.Document };
            NewRecord();
            return panel;
        }

        /// <summary>
        /// The source panel's Previous and Copy buttons: a first record's new source, given a web
        /// address and a detail in the panel's boxes, is saved with it (and so becomes the last source
        /// used for that kind of record; before, Previous refuses); on a second record Previous applies
        /// that source, saved with the record, then Copy makes it a new source with the same address
        /// and detail, saved with the record in its place. Both buttons' handlers end by replacing the
        /// panel's source (ReplaceSource), whose last step posts to WPF's dispatcher.
        /// </summary>
        [Fact]
        public void PreviousSourceAppliedToARecordAndCopiedAsANewSourceByTheSourcePanelsButtons()
        {
            var panel = RecordSourcePanel();
            ICommand previous = Button(panel, "SourcePanelView", "prevSourceBtn"), copy = Button(panel, "SourcePanelView", "copySourceBtn");
            Assert.False(previous.CanExecute(null));
            ScreenJoinTests.Set(panel, "SourcePanelView", "quickURLCombo", "EditValue", "https://example.org/leeds");
            ScreenJoinTests.Set(panel, "SourcePanelView", "overrideTextEditor", "EditValue", "p. 12");
            service.SaveCurrentDocument();
            long first = service.GetCurrentDocument().SOURCEID.Value;
            service.ClearCurrentDocument();
            NewRecord();
            Assert.True(previous.CanExecute(null));
            Assert.Throws<InvalidProgramException>(() => previous.Execute(null));
            Assert.True(Button(panel, "SourcePanelView", "quickURLBtn").CanExecute(null));
            service.SaveCurrentDocument();
            var db = service.GetDataAccess().GetSQLiteConnection();
            string Sources() => string.Join(" ", db.Query<string>("SELECT d.SOURCEID || ':' || s.QUICKURL || ':' || s.DETAILOVERRIDE FROM DOCUMENT d JOIN SOURCE s ON s.SOURCEID = d.SOURCEID ORDER BY d.DOCUMENTID"));
            Assert.Equal($"{first}:https://example.org/leeds:p. 12 {first}:https://example.org/leeds:p. 12", Sources());
            Assert.Throws<InvalidProgramException>(() => copy.Execute(null));
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal($"{first}:https://example.org/leeds:p. 12 {first + 1}:https://example.org/leeds:p. 12", Sources());
        }

        /// <summary>
        /// A repository chosen in the source panel's repository box on a new record (the list as
        /// the editor's loaded message fills it) is the repository its source is saved with.
        /// </summary>
        [Fact]
        public void RepositoryChosenInTheSourcePanelIsSavedWithTheRecordsSource()
        {
            service.CreateNewRepository();
            service.GetCurrentRepository().REPOSITORYNAME = "County Record Office";
            service.SaveCurrentRepository();
            var panel = RecordSourcePanel();
            panel.RepositoryList = service.GetRepositoriesList();
            Choose(panel, "SourcePanelView", "reposCombo", "County Record Office");
            service.SaveCurrentDocument();

            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal(new long?[] { panel.RepositoryList.Single().ID }, db.Query<long?>("SELECT s.REPOSITORYID FROM DOCUMENT d JOIN SOURCE s ON s.SOURCEID = d.SOURCEID"));
        }

        /// <summary>
        /// The source panel's media buttons on a new record's source: Add opens the WPF file dialog
        /// and then adds the file chosen (AddMedia, made here); the record is saved. With the file's
        /// link chosen in the list, Copy to Record sends it to the record's media panel (its links
        /// given as MediaLinksLoadedMessage gives them; that handler builds a WPF view), and Unlink
        /// removes it from the source; with none chosen both refuse. The record's save writes both.
        /// </summary>
        [Fact]
        public void MediaFileAddedToARecordsSourceCopiedToTheRecordAndUnlinkedByTheSourcePanelsButtons()
        {
            var panel = RecordSourcePanel();
            string file = System.IO.Path.Combine(dir, "leeds-register-p12.txt");
            System.IO.File.WriteAllText(file, "Baptisms 1850");
            Assert.True(Button(panel, "SourcePanelView", "addMediaBtn").CanExecute(null));
            typeof(SourcePanelViewModel).GetMethod("AddMedia", Members).Invoke(panel, new object[] { file, null });
            service.SaveCurrentDocument();
            var db = service.GetDataAccess().GetSQLiteConnection();
            IEnumerable<string> Links() => db.Query<string>("SELECT l.ATTACHTYPE || ':' || m.FILEPATH FROM OWNERMEDIALINK l JOIN MEDIA m ON m.MEDIAID = l.MEDIAID");
            Assert.Equal(new[] { $"{(long)EMediaOwnerType.SOURCE}:{file}" }, Links());
            new MediaPanelViewModel(service, dialogs, media, config) { PanelOwnerType = EMediaOwnerType.DOCUMENT, MediaLinks = service.GetCurrentDocument().MediaLinks };
            ICommand copy = Button(panel, "SourcePanelView", "copyMediaBtn"), unlink = Button(panel, "SourcePanelView", "unlinkMediaBtn");
            Assert.False(copy.CanExecute(null) || unlink.CanExecute(null));
            ScreenJoinTests.Set(panel, "SourcePanelView", "mediaList", "SelectedItem", panel.SourceMediaLinks.Single());
            copy.Execute(null);
            unlink.Execute(null);
            service.SaveCurrentDocument();

            // The thumbnail of each file added is drawn with WPF's imaging (the adds report it and go on).
            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.", c));
            Assert.Equal(new[] { $"{(long)EMediaOwnerType.DOCUMENT}:{file}" }, Links());
        }
    }
}
