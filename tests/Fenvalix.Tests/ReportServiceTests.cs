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
    public class ReportServiceTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-report-" + Guid.NewGuid().ToString("N"));
        readonly SQLiteDataService service;

        public ReportServiceTests()
        {
            Directory.CreateDirectory(dir);
            var dialogs = (IFenvalixDialogService)new MasterDatabaseTests.Dialogs().GetTransparentProxy();
            var media = new MediaService(dialogs);
            var config = MasterDatabaseTests.Config(dir, dialogs);
            service = new SQLiteDataService(dialogs, config, media);
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "report.clz"), false));
            // The data sources take their services from ReportService.Instance, as in the program.
            new ReportService.ReportService(dialogs, config, media, service, new SourceService(dialogs, config, media, service));
        }

        public void Dispose()
        {
            service.GetDataAccess()?.GetSQLiteConnection()?.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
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
