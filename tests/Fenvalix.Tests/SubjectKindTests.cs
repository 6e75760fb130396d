using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The subject kinds other than persons on a new file made by CreateNewDatabase: a
    /// business, a building, a ship and an artifact made and opened from the Subjects screen, a
    /// research target for a building, and the analysis drill-down. Where a step needs WPF itself,
    /// the test makes the calls beneath it in the handler's order.
    /// </summary>
    [Collection("DataAccess")]
    public class SubjectKindTests : NewFileTests
    {
        const BindingFlags Hidden = BindingFlags.NonPublic | BindingFlags.Instance;
        readonly List<object> screens = new List<object>();
        EditRecordRequestMessage request;

        public SubjectKindTests() : base("fenvalix-kind-", "family.clz")
        {
            Messenger.Default.Register<EditRecordRequestMessage>(this, m => request = m);
            screens.Add(this);
        }

        public override void Dispose()
        {
            foreach (object screen in screens) Messenger.Default.Unregister(screen);
            base.Dispose();
        }

        /// <summary>
        /// The Subjects screen's New on a node: selecting the node and ExecuteNewItem lay out WPF
        /// grid columns, so the node is set as the selection the setter keeps and AddNewItem sends
        /// the request that the main window hands to the subject editor. Its OpenSubject for a new
        /// record (CreateNewSubject of the requested type), the names typed, and the save
        /// (ExecuteSaveSubject: ReapplyValidation, SaveCurrentSubject).
        /// </summary>
        long NewFromNode(SubjectsViewModel subjects, long node, string[] names)
        {
            typeof(NavigatedViewModel<SubjListItemModel>).GetField("_SelectedTreeItem", Hidden)
                .SetValue(subjects, subjects.ViewNavigation.Single(n => n.ItemID == node));
            typeof(SubjectsViewModel).GetMethod("AddNewItem", Hidden).Invoke(subjects, null);
            service.CreateNewSubject((ESubjectType)request.RecordType, true);
            var subject = service.GetCurrentSubject().SUBJECT;
            subject.Name1 = names[0];
            subject.Name2 = names[1];
            subject.Name3 = names[2];
            subject.ReapplyValidation();
            Assert.False(subject.HasErrors);
            service.SaveCurrentSubject(null);
            return subject.SUBJECTID;
        }

        /// <summary>
        /// Each kind made from its node is listed there (the node's RefreshDataList sets the WPF wait
        /// cursor before it asks for the list of the node's kind, the kind New gave) with its name,
        /// and opens in the subject editor from the list (EditExistingItem's request; OpenSubject
        /// loads the subject by its type and ID; then SetupSupportedViews builds the kind's tab set,
        /// whose entries hold WPF panels that Mono cannot load, so it is not run here;
        /// FinishEditorSetup fills the name suggestions of the kind).
        /// </summary>
        [Theory]
        [InlineData(Constants.BUSINESSES_GROUP, (int)ESubjectType.Business, "Smith & Sons", "John Smith", "", DropList.BusinessOwner, "John Smith")]
        [InlineData(Constants.BUILDINGS_GROUP, (int)ESubjectType.Building, "Mill House", "12", "Mill Lane", DropList.BuildingStreet, "Mill Lane")]
        [InlineData(Constants.SHIPS_GROUP, (int)ESubjectType.Ship, "Mayflower", "London", "", DropList.ShipReg, "London")]
        [InlineData(Constants.ARTIFACTS_GROUP, (int)ESubjectType.Artifact, "Family Bible", "Oxford Press", "", DropList.ArtifactMaker, "Oxford Press")]
        public void SubjectMadeFromItsNodeIsListedThereAndOpensInTheEditor(long node, int kind, string name1, string name2, string name3, DropList suggestions, string suggested)
        {
            var subjects = new SubjectsViewModel(service, dialogs, config, media, null);
            screens.Add(subjects);
            subjects.GetNavData(false);
            long id = NewFromNode(subjects, node, new[] { name1, name2, name3 });
            Assert.Equal(kind, request.RecordType);

            service.RefreshSubjectsList((int?)request.RecordType, EListControlTypes.Grid);
            subjects.GridItemsSet = service.GetSubjGridList();
            var row = subjects.GridItemsSet.Single();
            Assert.Equal(new object[] { id, name1 }, new object[] { row.SUBJECTID, row.COLUMN1 });

            subjects.SelectedGridItem = row;
            typeof(SubjectsViewModel).GetMethod("EditExistingItem", Hidden).Invoke(subjects, null);
            service.LoadCurrentSubject((long)request.RecordID, (ESubjectType)request.RecordType);
            Assert.Equal(name1, service.GetCurrentSubject().SUBJECT.Name1);
            var lists = service.GetSubjectAutoFillLists(new List<ESubjectType> { (ESubjectType)service.GetCurrentSubject().SUBJECT.SUBJECTTYPE });
            Assert.Contains(suggested, lists[(int)suggestions]);
        }

        /// <summary>
        /// A building opened in the subject editor, whose research panel lists its objectives; a
        /// new objective's Add target for real estate opens the subject selector (WPF) on the
        /// buildings, and its AddLinkSubjectMessage goes to the objective editor's AddLinkSubject.
        /// That editor's constructor reads WPF grid lengths, so it is made without it and given the
        /// data service it reads the open objective from. Then the objective is saved.
        /// </summary>
        [Fact]
        public void ResearchTargetMadeForABuildingHasTheBuildingsTargetType()
        {
            var subjects = new SubjectsViewModel(service, dialogs, config, media, null);
            var panel = new PlanningPanelViewModel(service, dialogs, media) { EditorContext = EEditorContext.Subject };
            screens.AddRange(new object[] { subjects, panel });
            subjects.GetNavData(false);
            long building = NewFromNode(subjects, Constants.BUILDINGS_GROUP, new[] { "Mill House", "", "" });
            service.LoadCurrentSubject(building, ESubjectType.Building);
            service.RefreshSubjectsList((int)ESubjectType.Building, EListControlTypes.Grid);
            service.CreateNewResearchObjective(service.CreateNewProject(true).PROJECTID, true);

            var editor = (ObjectiveEditorViewModel)FormatterServices.GetUninitializedObject(typeof(ObjectiveEditorViewModel));
            typeof(ObjectiveEditorViewModel).GetField("_DataService", Hidden).SetValue(editor, service);
            typeof(ObjectiveEditorViewModel).GetMethod("AddLinkSubject", Hidden).Invoke(editor, new object[] { new AddLinkSubjectMessage {
                LinkMode = ELinkMode.DocumentSubject, SelectedGridItems = service.GetSubjGridList().ToList() } });
            service.SaveCurrentResearchObjective();

            Assert.Equal(EResearchTargetType.Building, service.GetCurrentResearchObjective().ResearchTargets.Single().TARGETTYPE);
            Assert.Single(panel.TaskList);
        }

        /// <summary>
        /// The event and family analyses (AnalysisViewModel's constructor builds WPF pivot views):
        /// GetData asks AnalysisService for the pivot, the drill-down list marks each row Event_IR
        /// or Family_IR, and expanding a row (GetChildRecords) asks for its subjects.
        /// </summary>
        [Fact]
        public void EventAndFamilyRowsOfTheAnalysisExpandToTheirTwoSubjects()
        {
            var data = service.GetDataAccess();
            long record = data.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Marriage register", TEMPLATECODE = Constants.DOC_GENERIC_TEMPLATECODE });
            long marriage = data.InsertRecord(new Fenvalix.DataAccess.EVENT { DOCUMENTID = record, TITLE = "Marriage", DATE = "1850" });
            long family = data.InsertRecord(new Fenvalix.DataAccess.FAMILYGROUP { DOCUMENTID = record });
            var couple = new[] { 1L, 2L }.Select(n => data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person })).ToList();
            foreach (long person in couple)
            {
                data.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { SUBJECTID = person, DOCUMENTID = record });
                data.InsertRecord(new Fenvalix.DataAccess.EVENTASSERTION { DOCUMENTID = record, EVENTID = marriage, SUBJECTID = person, SUBJECTTYPE = (int)ESubjectType.Person, ISPRINCIPAL = 1 });
                data.InsertRecord(new Fenvalix.DataAccess.FAMILYASSERTION { DOCUMENTID = record, FAMILYGROUPID = family, SUBJECTID = person, SUBJECTTYPE = (int)ESubjectType.Person });
            }
            var analysis = new AnalysisService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));

            var eventRow = analysis.GetAnalysisData(EAnalysisDataSourceTypes.EventsPivot).Single();
            eventRow.ModelType = (int)EListModelType.Event_IR;
            var familyRow = analysis.GetAnalysisData(EAnalysisDataSourceTypes.FamiliesPivot).Single();
            familyRow.ModelType = (int)EListModelType.Family_IR;

            Assert.Equal(couple, analysis.GetDrillDownSubjects(eventRow, null).Select(s => s.SUBJECTID).OrderBy(s => s));
            Assert.Equal(couple, analysis.GetDrillDownSubjects(familyRow, null).Select(s => s.SUBJECTID).OrderBy(s => s));
        }

        /// <summary>
        /// A person's row of the event analysis shows the age worked out from the event's date and
        /// the person's birth date, here both typed year-month-day; a December month is a month.
        /// </summary>
        [Fact]
        public void EventAnalysisRowShowsTheAgeFromYearMonthDayDates()
        {
            var data = service.GetDataAccess();
            long record = data.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Census", TEMPLATECODE = Constants.DOC_GENERIC_TEMPLATECODE });
            long census = data.InsertRecord(new Fenvalix.DataAccess.EVENT { DOCUMENTID = record, TITLE = "Census", DATE = "1880-06-01" });
            long person = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person, EVENT1DATE = "1850-12-20" });
            data.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { SUBJECTID = person, DOCUMENTID = record });
            data.InsertRecord(new Fenvalix.DataAccess.EVENTASSERTION { DOCUMENTID = record, EVENTID = census, SUBJECTID = person, SUBJECTTYPE = (int)ESubjectType.Person, ISPRINCIPAL = 1 });
            var analysis = new AnalysisService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));
            var eventRow = analysis.GetAnalysisData(EAnalysisDataSourceTypes.EventsPivot).Single();
            eventRow.ModelType = (int)EListModelType.Event_IR;

            Assert.EndsWith("(Age: calc. 29)", analysis.GetDrillDownSubjects(eventRow, null).Single().COLUMN2);
        }
    }
}
