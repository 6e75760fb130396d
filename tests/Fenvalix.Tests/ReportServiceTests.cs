using System;
using System.Collections;
using System.IO;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.ReportService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Report data sources read their records through the data service, over a new database made
    /// from the master database the build puts beside the test output.
    /// </summary>
    [Collection("DataAccess")]
    public class ReportServiceTests : NewFileTests
    {
        public ReportServiceTests() : base("fenvalix-report-", "report.clz")
        {
            // The data sources take their services from ReportService.Instance, as in the program.
            new ReportService.ReportService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));
        }

        [Fact]
        public void RepositoryDataSourceBuildsTheSelectedRepositoriesFromTheDatabase()
        {
            long id = service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Archive" });

            var records = new RepositoryDataSource().GetCachedDetailRecords(new[] { id }).ToList();

            Assert.Single(records);
            Assert.Equal(id, records[0].REPOSITORYID);
            Assert.Equal("County Archive", records[0].REPOSITORYNAME);
            Assert.Null(service.GetCurrentRepository());
        }

        [Fact]
        public void RepositoryRecordWithTasksShownListsEachResearchTaskOfTheRepository()
        {
            var data = service.GetDataAccess();
            long id = data.InsertRecord(new Fenvalix.DataAccess.REPOSITORY { REPOSITORYNAME = "County Archive" });
            long project = data.InsertRecord(new Fenvalix.DataAccess.PROJECT { TITLE = "Smith family", DESCRIPTION = "" });
            long objective = data.InsertRecord(new Fenvalix.DataAccess.RESEARCHOBJECTIVE { PROJECTID = project, TITLE = "Parents of John Smith" });
            long task = data.InsertRecord(new Fenvalix.DataAccess.RESEARCHTASK { RESEARCHOBJECTIVEID = objective, REPOSITORYID = id, TITLE = "Search the parish registers" });

            // The repository report with its Tasks option on (showMedia, showSources, showTasks, showExtFileLinks, includeBlankFields).
            var record = new RepositoryDataSource(false, false, true, false, true).GetDetailRecords(new[] { id }).Single();

            var row = Assert.Single(record.Tasks);
            Assert.Equal(task, row.TaskID);
            Assert.Equal("Search the parish registers", row.Title);
            Assert.Equal(objective, row.ResearchObjectiveID);
            Assert.Equal("Parents of John Smith", row.ObjectiveTitle);
        }

        [Fact]
        public void SubjectDetailsOfAnotherSubjectAreBuiltForItsIdAndLeaveTheCurrentSubjectOpen()
        {
            var data = service.GetDataAccess();
            long open = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person });
            long other = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)ESubjectType.Person });
            service.LoadCurrentSubject(open, ESubjectType.Person);

            var records = new SubjectDataSource(false, false, false, false, false, false, false, false, false).GetDetailRecords(new[] { open, other }).ToList();

            Assert.Equal(new[] { open, other }, records.Select(r => r.SubjectID));
            Assert.Equal(open, service.GetCurrentSubject().SUBJECT.SUBJECTID);
        }

        [Fact]
        public void InformationRecordsOfAnEmptySelectionListNoRecordThroughTheNonGenericEnumerator()
        {
            // The source built a record for an earlier report.
            var source = new InformationRecordDataSource { LastBuiltRecord = new RptRootInformationRecord { InformationRecordID = 7 } };

            // List binding, as a report's rows are filled, walks the list through IEnumerable.
            IEnumerable records = source.GetCachedDetailRecords(new long[0], 0, 0);

            int rows = 0;
            foreach (object record in records)
                rows++;
            Assert.Equal(0, rows);
        }
    }
}
