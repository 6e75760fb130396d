using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Jobs whose two ends name one enum member differently: each runs through the code
    /// the program joins, on a new database made by SQLiteDataService.CreateNewDatabase.
    /// </summary>
    [Collection("DataAccess")]
    public class EnumAliasJobTests : NewFileTests
    {
        public EnumAliasJobTests() : base("fenvalix-alias-", "family.clz") { }

        /// <summary>
        /// The transfer screen opens the file under the type its caller passes (DataTransferMgrView's
        /// constructor sets OtherFileType; InitExternalDataService hands it to ExtDataService.Initialize)
        /// and its grid asks for subjects. Driven beneath both: the view model cannot be built yet (its
        /// constructor loads file-type icons the build lacks) and Mono cannot compile
        /// Initialize (it names WPF's OpenFileDialog), so the test makes Initialize's two steps for
        /// a given path, the reader for the type and the file's link record.
        /// </summary>
        [Fact]
        public void GedcomFileOpenedUnderTheTransferScreensTypeListsItsPersons()
        {
            var external = OpenGedcom();

            var persons = external.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Subject, true, false);
            Assert.Equal(new[] { "Jones", "Smith" }, persons.Select(p => p.NameCol1).OrderBy(n => n));
        }

        /// <summary>
        /// The import of a person born "12 MAR 1850" (DataTransferMgrViewModel's import command:
        /// SetupImportFromExternal, then DoImportFromExternal, which writes each queued person with
        /// XferInSubject). Both public steps pump WPF (the wait cursor, DBUtils.DoEvents in the
        /// progress messages), so the test queues the person as the setup does and runs
        /// the per-person step; the transfer list and the step are private.
        /// </summary>
        [Fact]
        public void ImportedBirthDateWithAMonthIsStored()
        {
            var external = OpenGedcom();
            var john = external.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Subject, true, false).Single(p => p.NameCol1 == "Smith");
            var subjects = (FenvalixTransferObjects)typeof(ExtDataService).GetField("_subjectTransfers", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(external);
            Assert.True(subjects.AddObject(john.ID, true, "", 0).IsNew);

            // DoSubjectsImport's call for a new person.
            var id = (long?)typeof(ExtDataService).GetMethod("XferInSubject", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(external, new object[] { john.ID, null });
            Assert.True(id > 0);

            var stored = service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>((long)id);
            Assert.StartsWith("18500312", stored.EVENT1SORTDATE);
        }

        /// <summary>
        /// A subject analysis: AnalysisViewModel.GetData asks AnalysisService for the subject pivot
        /// (its constructor builds WPF pivot views, so the test makes that call).
        /// </summary>
        [Fact]
        public void SubjectPivotReturnsRowsForLinkedSubjects()
        {
            var data = service.GetDataAccess();
            long person = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person });
            long census = data.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Census 1851" });
            data.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { SUBJECTID = person, DOCUMENTID = census, ISPRINCIPALSUBJECT = 1 });
            var media = new MediaService(dialogs);
            var analysis = new AnalysisService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));

            var rows = analysis.GetAnalysisData(EAnalysisDataSourceTypes.SubjIRPivot);

            Assert.Equal(person, rows.Single().SUBJECTID);
            Assert.Equal(census, rows.Single().InfoRecID);
        }

        /// <summary>
        /// The planning screen (PlanningViewModel, as ViewModelLocator makes it) asks the data service
        /// to refresh its project list (RefreshDataList) and takes the list the service announces.
        /// Its grid view is WPF, so the screen is given a view entry without a control.
        /// </summary>
        [Fact]
        public void PlanningScreenReceivesItsRefreshedList()
        {
            var media = new MediaService(dialogs);
            var planning = new PlanningViewModel(service, dialogs, config, media,
                new ReportService.ReportService(dialogs, config, media, service, new SourceService(dialogs, config, media, service)));
            planning.SupportedViews.Add(new ViewVM { ViewDisplay = "MainGridView" });
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.PROJECT { TITLE = "Smith family", DESCRIPTION = "" });

            service.RefreshPlanningList(EListControlTypes.Grid, Constants.PROJECTS_GROUP);

            Assert.Equal("Smith family", planning.GridItemsSet.Single().ProjectTitle);
        }

        /// <summary>
        /// The list editor's merge (ListEditorToolViewModel.ExecuteMergeValuesCommand; its constructor
        /// and merge dialog are WPF) merges the selected places of a place list into the one chosen.
        /// </summary>
        [Fact]
        public void ListEditorMergeOfTwoPlacesLeavesOne()
        {
            var data = service.GetDataAccess();
            const long town = Constants.SUBJ_DOC_CITY_INFOTYPECODE;
            data.InsertRecord(new Fenvalix.DataAccess.PLACEPART { PLACENAME = "Leeds", INFOTYPECODE = town });
            data.InsertRecord(new Fenvalix.DataAccess.PLACEPART { PLACENAME = "Leeds, Yorkshire", INFOTYPECODE = town });
            var places = service.GetPlacesList(town); // the list a place node shows
            var keep = places.Single(p => p.Text == "Leeds, Yorkshire");

            service.MergeTextItems(places, keep);

            Assert.Equal(new[] { "Leeds, Yorkshire" }, service.GetPlacesList(town).Select(p => p.Text));
        }

        /// <summary>
        /// New person: the subjects screen's persons node asks for a new record of type Standard
        /// (SubjectsViewModel.ExecuteNewItem) and the subject editor creates it
        /// (SubjectEditorViewModel.OpenSubject; its constructor reads WPF grid lengths).
        /// </summary>
        [Fact]
        public void NewPersonIsCreatedFromTheSubjectEditorsCall()
        {
            long? recordType = (int)ESubjectType.Standard;

            service.CreateNewSubject((ESubjectType)recordType, true);

            var created = service.GetCurrentSubject().SUBJECT;
            Assert.True(created.SUBJECTID > 0);
            Assert.Equal(1, service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>(created.SUBJECTID).SUBJECTTYPE);
        }

        /// <summary>
        /// An existing person opened in the subject editor (OpenSubject with the person's ID) loads
        /// with the event it takes part in.
        /// </summary>
        [Fact]
        public void ExistingPersonWithAnEventLoads()
        {
            var data = service.GetDataAccess();
            // An information-record template of the new file: the subject editor lists the records
            // of the document groups (EDocTableType) and their subgroups.
            var groups = typeof(EDocTableType).GetFields().Select(f => (long)f.GetValue(null)).ToArray();
            long template = data.GetSQLiteConnection().Query<long>("SELECT t.TEMPLATECODE FROM TEMPLATE t LEFT JOIN TEMPLATEGROUP g ON t.TEMPLATEGROUPCODE = g.TEMPLATEGROUPCODE "
                + "WHERE t.TEMPLATEGROUPCODE IN @groups OR g.PARENTGROUPCODE IN @groups", new { groups }).First();
            long person = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person });
            long register = data.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Baptism register", TEMPLATECODE = template });
            data.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { SUBJECTID = person, DOCUMENTID = register, ISPRINCIPALSUBJECT = 1 });
            long birth = data.InsertRecord(new Fenvalix.DataAccess.EVENT { DOCUMENTID = register, TITLE = "Birth", DATE = "12 Mar 1850" });
            data.InsertRecord(new Fenvalix.DataAccess.EVENTASSERTION { DOCUMENTID = register, SUBJECTID = person, SUBJECTTYPE = (int)ESubjectType.Person, EVENTID = birth, ISPRINCIPAL = 1 });

            service.LoadCurrentSubject(person, ESubjectType.Person);

            Assert.Equal(birth, service.GetCurrentSubject().Events.Single().ItemID);
        }

        /// <summary>
        /// A small GEDCOM file (John Smith born 12 MAR 1850, Mary Jones) opened under the type the
        /// transfer screens pass for GEDCOM, as ExtDataService.Initialize opens a given path: the
        /// reader for the type, then the file's link record.
        /// </summary>
        ExtDataService OpenGedcom()
        {
            string ged = Path.Combine(dir, "tree.ged");
            File.WriteAllText(ged, string.Join("\r\n", new[] {
                "0 HEAD", "1 SOUR TEST", "1 GEDC", "2 VERS 5.5.1", "2 FORM LINEAGE-LINKED", "1 CHAR UTF-8",
                "0 @I1@ INDI", "1 NAME John /Smith/", "1 SEX M", "1 BIRT", "2 DATE 12 MAR 1850",
                "0 @I2@ INDI", "1 NAME Mary /Jones/", "1 SEX F",
                "0 TRLR", "" }));
            var external = new ExtDataService(dialogs, service, config, new MediaService(dialogs));
            Assert.True(external.CreateExternalDBAccess(EFileInterfaceType.GEDCOM, false, ged));
            external.ResetTransferStructures(false, true, new object());
            return external;
        }
    }
}
