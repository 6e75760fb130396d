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
    /// The subjects jobs on a new file made by CreateNewDatabase: the subjects list, events
    /// and families made on an information record, and the merge of two persons. The screens are the
    /// view models ViewModelLocator registers; where a step needs WPF itself, the test makes the calls
    /// beneath it in the handler's order.
    /// </summary>
    [Collection("DataAccess")]
    public class SubjectJobTests : NewFileTests
    {
        readonly List<object> screens = new List<object>();

        public SubjectJobTests() : base("fenvalix-subj-", "family.clz") { }

        public override void Dispose()
        {
            foreach (object screen in screens) Messenger.Default.Unregister(screen);
            base.Dispose();
        }

        /// <summary>
        /// A person made through the new-subject dialog (NewSubjectView's constructor and
        /// Window_Loaded: InitLists, SelectedSubjectType, GetSubject; then the names typed and the
        /// save button's command).
        /// </summary>
        long NewPerson(string surname, string given)
        {
            var dialog = new NewSubjectViewModel(service, dialogs, config);
            dialog.InitLists();
            dialog.SelectedSubjectType = (int)ESubjectType.Person;
            dialog.GetSubject();
            dialog.SubjectModel.Name1 = surname;
            dialog.SubjectModel.Name2 = given;
            Assert.True(dialog.SaveNewSubjectCommand.CanExecute(null));
            dialog.SaveNewSubjectCommand.Execute(null);
            return dialog.SubjectModel.SUBJECTID;
        }

        [Fact]
        public void TwoNewPersonsAreListedWithTheirNames()
        {
            NewPerson("Smith", "John");
            NewPerson("Jones", "Mary");

            var subjects = new SubjectsViewModel(service, dialogs, config, media, null);
            screens.Add(subjects);
            subjects.GetNavData(false);
            Assert.Contains(subjects.ViewNavigation.SelectMany(n => n.SubGroups.Prepend(n)), n => n.ItemID == Constants.PEOPLE_GROUP);
            // The people node's RefreshDataList (it sets the WPF wait cursor around these calls).
            service.RefreshSubjectsList((int)ESubjectType.Standard, EListControlTypes.Grid);
            subjects.GridItemsSet = service.GetSubjGridList();

            Assert.Equal(new[] { "Jones", "Smith" }, subjects.GridItemsSet.Select(s => s.Name1).OrderBy(n => n));
            Assert.Contains(subjects.GridItemsSet, s => s.COLUMN1.Contains("John"));
        }

        [Fact]
        public void BirthAndFamilyAddedOnARecordAreReadBackWhenThePersonIsOpened()
        {
            long child = NewPerson("Smith", "William");
            long father = NewPerson("Smith", "John");
            long mother = NewPerson("Jones", "Mary");
            var events = new EventService(dialogs, config, media, service);
            var families = new FamilyService(dialogs, config, media, service, events, new PeopleService(dialogs, config, media, service));
            var panel = new SidePanelViewModel(service, dialogs, media, events, families, config);
            screens.AddRange(new object[] { panel, events, families });

            // The information record editor (its constructor sets WPF sizes): OpenDocument for a new
            // record of the template, then the subject selector's link (AddLinkSubject), each person
            // on the next detail line (GetNewDetailID).
            // (The template's field rows are not read under Mono: each field model starts with a
            // WPF Thickness.)
            service.CreateNewDocument(Constants.DOC_GENERIC_TEMPLATECODE);
            service.GetCustomDocSettings();
            long detailLine = 1;
            foreach (long id in new[] { child, father, mother })
                service.GetCurrentDocument().DocSubjects.Add(service.LinkExistingSubjDocument(service.CurrentDocumentID(), detailLine++, id));
            // The editor view's message that its data is loaded: the side panel fills its trees.
            Messenger.Default.Send(new EditorDataLoadedMessage { EditorContext = EEditorContext.Document, TemplateCode = Constants.DOC_GENERIC_TEMPLATECODE });
            Assert.NotNull(panel.EventItemsSet);

            // A new event, its type, date and place typed into the event tree.
            panel.AddEventCommand.Execute(null);
            var birth = panel.EventItemsSet.Single();
            birth.Column1Text = "Birth";
            birth.Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailDate).Column2Text = "12 Mar 1850";
            birth.Children.Single(c => c.ExportTypeCode == (int)ExportColumnTypes.DetailPlaceSummary).Column2Text = "Leeds";
            // The child, selected in the subjects grid, added to the selected event.
            panel.SelectedEvent = birth;
            panel.SelectedEvents.Add(birth);
            Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = service.GetCurrentDocument().DetailContent.Records[0] });
            panel.AddEventPersonCommand.Execute(null);

            // A new family (AddFamilyCommand; it then opens the WPF participant manager, whose
            // check boxes add the members as parents or child).
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            var family = families.AddNewFamily(false);
            var familyTarget = (Fenvalix.DataService.Wrappers.AssertedTargetModelVM)((FamilyGridModel)family.Model).SourceObject;
            families.AddFamilyMember(familyTarget, father, EParentChild.Parent);
            families.AddFamilyMember(familyTarget, mother, EParentChild.Parent);
            families.AddFamilyMember(familyTarget, child, EParentChild.Child);

            // The editor's save (PerformDocumentSave, after its checks).
            service.SaveCurrentDocument();

            // The subject editor opens the person (OpenSubject with its ID) and fills its trees.
            service.LoadCurrentSubject(child, ESubjectType.Person);
            events.FillSubjEventTree();
            families.FillSubjFamilyTree();
            var stored = service.GetCurrentSubject().Events.Single();
            Assert.Equal(new[] { "Birth", "12 Mar 1850", "Leeds" }, new[] { stored.TargetTitle, stored.TargetDATE, stored.PLACESUMMARY });
            Assert.NotEmpty(stored.TreeRecord);
            var members = service.GetCurrentSubject().Families.Single().SubGroups;
            Assert.Equal(new Dictionary<long, EParentChild> { { father, EParentChild.Parent }, { mother, EParentChild.Parent }, { child, EParentChild.Child } },
                members.ToDictionary(m => m.SUBJECT1ID.Value, m => m.PARENTCHILD));
        }

        /// <summary>
        /// The subjects screen's merge (PerformMerge: MergeWizardView.Setup, then the wizard's Next
        /// and Finish) of two persons, each with a birth on a record of their own; the second has a
        /// research link. SetupMerge builds the wizard's WPF pages, so the test makes its calls in
        /// its order: the conflict checks, PrepareWizardSubjectData and the IDs it keeps for
        /// PerformMerge. Next and Finish run as the view calls them.
        /// </summary>
        [Fact]
        public void MergingTwoPersonsKeepsTheChosenNameBothEventsAndTheResearchLinkAndRemovesTheOther()
        {
            long kept = NewPerson("Smith", "John");
            long merged = NewPerson("Smith", "Johnny");
            var data = service.GetDataAccess();
            foreach (var person in new[] { new { ID = kept, Date = "12 Mar 1850" }, new { ID = merged, Date = "1850" } })
            {
                long record = data.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Baptism register", TEMPLATECODE = Constants.DOC_GENERIC_TEMPLATECODE });
                data.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { SUBJECTID = person.ID, DOCUMENTID = record, ISPRINCIPALSUBJECT = 1 });
                long birth = data.InsertRecord(new Fenvalix.DataAccess.EVENT { DOCUMENTID = record, TITLE = "Birth", DATE = person.Date });
                data.InsertRecord(new Fenvalix.DataAccess.EVENTASSERTION { DOCUMENTID = record, SUBJECTID = person.ID, SUBJECTTYPE = (int)ESubjectType.Person, EVENTID = birth, ISPRINCIPAL = 1 });
            }
            long link = data.InsertRecord(new Fenvalix.DataAccess.RESEARCHTARGETLINK { RESEARCHOBJECTIVEID = 1, TARGETID = merged, TARGETTYPE = (int)EResearchTargetType.Person });
            var ids = new List<long> { kept, merged };
            var wizard = new MergeWizardViewModel(service, dialogs, config);
            var flags = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;

            Assert.Empty(service.GetSubjDocConflicts(ids[0], ids[1]));
            Assert.Empty(service.GetSyncConflicts(ESyncType.Subject, ids[0], ids[1]));
            typeof(MergeWizardViewModel).GetMethod("PrepareWizardSubjectData", flags).Invoke(wizard, new object[] { ids });
            typeof(MergeWizardViewModel).GetField("lastIDset", flags).SetValue(wizard, new List<long>(ids));
            typeof(MergeWizardViewModel).GetField("lastDataType", flags).SetValue(wizard, ENavigation_Class.ncSubject);
            // The selection page keeps the first (its list's selection is the checked item, bound
            // to SelectedItem); Next; on the conflicts page the other's given name is chosen; Finish.
            wizard.SelectedItem = wizard.Selections[0];
            wizard.SelectionProcessing();
            var given = wizard.FieldConflicts.Single(c => c.FieldGroupName == "Name2");
            given.IsSelected1 = false;
            given.IsSelected2 = true;
            Assert.True(wizard.PerformMerge(ids, ENavigation_Class.ncSubject, out bool display, out long recordID));

            Assert.Empty(dialogProxy.Calls);
            Assert.Equal(kept, recordID);
            Assert.Null(data.GetRecord<Fenvalix.DataAccess.SUBJECT>(merged));
            Assert.Equal(kept, data.GetRecord<Fenvalix.DataAccess.RESEARCHTARGETLINK>(link).TARGETID);
            service.LoadCurrentSubject(kept, ESubjectType.Person);
            Assert.Equal("Johnny", service.GetCurrentSubject().SUBJECT.Name2);
            Assert.Equal(new[] { "12 Mar 1850", "1850" }, service.GetCurrentSubject().Events.Select(e => e.TargetDATE).OrderByDescending(d => d.Length));
            service.RefreshSubjectsList((int)ESubjectType.Standard, EListControlTypes.Grid);
            Assert.Equal(kept, service.GetSubjGridList().Single().SUBJECTID);
        }
    }
}
