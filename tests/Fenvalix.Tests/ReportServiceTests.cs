using System;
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
    }
}
