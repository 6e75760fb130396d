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
    /// The editors joined to their view models (issue 27), on a new file made by CreateNewDatabase:
    /// each button, combo box and name box is reached through what the view's XAML binds it to, on
    /// the view model the program gives that view. WPF does not run under Mono: where a step needs
    /// it, the test makes the calls beneath it in the handler's order.
    /// </summary>
    [Collection("DataAccess")]
    public class EditorJoinTests : NewFileTests
    {
        const BindingFlags Members = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;

        public EditorJoinTests() : base("fenvalix-editors-", "family.clz", freshMessenger: true) { }

        static object Get(object model, string property) => model.GetType().GetProperty(property).GetValue(model);

        /// <summary>
        /// The command a view's button runs on its view model; a grid's row menu item reaches the view
        /// model through the menu's View.DataContext.
        /// </summary>
        internal static ICommand Button(object model, string view, string button) => (ICommand)Get(model, ViewBindingTests.Bound(ViewBindingTests.Element(view, button), "Command").Replace("View.DataContext.", ""));

        /// <summary>The entry of a view's combo box shown as name, chosen: its value written where the box's EditValue goes.</summary>
        static void Choose(object model, string view, string combo, string name)
        {
            XElement box = ViewBindingTests.Element(view, combo);
            object item = ((IEnumerable)Get(model, ViewBindingTests.Bound(box, "ItemsSource"))).Cast<object>().Single(i => (string)Get(i, (string)box.Attribute("DisplayMember")) == name);
            model.GetType().GetProperty(ViewBindingTests.Bound(box, "EditValue")).SetValue(model, Get(item, (string)box.Attribute("ValueMember")));
        }

        /// <summary>
        /// Text typed into the new-subject dialog's box under a label of the person panel: written where
        /// the box's EditValue goes on the subject the panel shows.
        /// </summary>
        static void Enter(Fenvalix.DataService.Wrappers.SUBJECTVM subject, string label, string text)
        {
            XElement panel = XDocument.Parse(ViewBindingTests.Xaml("NewSubjectView")).Descendants().Single(e => (string)e.Attribute(ViewBindingTests.X + "Key") == "PersonSubject");
            XElement box = panel.Descendants().Single(e => (string)e.Attribute("Text") == label).ElementsAfterSelf().First();
            subject.GetType().GetProperty(ViewBindingTests.Bound(box, "EditValue")).SetValue(subject, text);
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
            typeof(FenvalixPanelViewModel).GetConstructor(Type.EmptyTypes).Invoke(editor, null);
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
        /// boxes, saved by its Save button. The source editor's steps need WPF (OpenSource's list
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
            Assert.Equal(nameof(SourceEditorViewModel.SaveSourceCommand), ViewBindingTests.Bound(ViewBindingTests.Element("SourceEditorView", "saveBtn"), "Command"));
            service.SaveCurrentSource();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var stored = service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SOURCE>(service.GetCurrentSource().SOURCEID);
            Assert.Equal(service.GetRepositoriesList().Single(r => r.Name == "County Record Office").ID, stored.REPOSITORYID);
            Assert.Equal(type.ID, stored.SOURCETEMPLATECODE);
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
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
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

        static void ChooseEvent(SidePanelViewModel panel, Fenvalix.DataService.Wrappers.TreeGridRecordVM row) { panel.SelectedEvent = row; panel.SelectedEvents.Clear(); panel.SelectedEvents.Add(row); }

        /// <summary>
        /// The right-click menus of a record's events and family panels (issue 34): on a saved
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
            void ChooseFamilyRow(Fenvalix.DataService.Wrappers.TreeGridRecordVM row) { panel.SelectedFamily = row; panel.SelectedFamilys.Clear(); panel.SelectedFamilys.Add(row); }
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
            ChooseEvent(panel, Person(baptism, persons[0]).Children.Single(c => c.ExportTypeCode == 210));
            Assert.False(movePersonUp.CanExecute(null) || removeEventPerson.CanExecute(null));
            ChooseEvent(panel, Person(baptism, persons[2]));
            removeEventPerson.Execute(null);
            ChooseEvent(panel, baptism);
            moveUp.Execute(null);
            // The members in the reopened family, in the order they were added.
            var members = panel.FamilyItemsSet.Single().Children.Single(c => c.ExportTypeCode == 10).Children.ToArray();
            ChooseFamilyRow(members[1]);
            moveMemberUp.Execute(null);
            ChooseFamilyRow(members[2]);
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
        /// The subject editor (issue 42) on a person of the saved record above, who is also named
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
            editor.SelectedFamily = members[1].Children.Single(c => c.ExportTypeCode == 212);
            Assert.False(up.CanExecute(null));
            editor.SelectedFamily = members[2].Children.Single(c => c.ExportTypeCode == 212);
            up.Execute(null);
            Assert.True(service.CurrentSubjectIsChanged());
            service.SaveCurrentSubject(null);

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            Assert.Equal(new[] { persons[1], persons[2], persons[0] },
                service.GetDataAccess().GetSQLiteConnection().Query<long>("SELECT SUBJECTID FROM FAMILYASSERTION WHERE DOCUMENTID = @record ORDER BY SEQUENCENO", new { record }));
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
        }
    }
}
