using System;
using System.IO;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The tools: the list editor's orphans and duplicates lists. The lists are read through
    /// SQLiteDataService, the IDataService that ViewModelLocator registers, on a file made by
    /// CreateNewDatabase: ListEditorToolViewModel itself cannot be made here (its constructor sizes
    /// a column from WPF's Application.Current). In the DataAccess collection, as
    /// MasterDatabaseTests (LogUtil.SetupLog races).
    /// </summary>
    [Collection("DataAccess")]
    public class ToolsJobTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-tools-" + Guid.NewGuid().ToString("N"));
        readonly IFenvalixDialogService dialogs = (IFenvalixDialogService)new MasterDatabaseTests.Dialogs().GetTransparentProxy();
        readonly SQLiteDataService service;

        public ToolsJobTests()
        {
            Directory.CreateDirectory(dir);
            service = new SQLiteDataService(dialogs, MasterDatabaseTests.Config(dir, dialogs), new MediaService(dialogs));
        }

        public void Dispose()
        {
            // CloseFenvalixDatabase pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            service.GetDataAccess()?.GetSQLiteConnection()?.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        /// <summary>
        /// A new file with the Country place field and the given places in it.
        /// </summary>
        private long[] NewFileWithCountries(params string[] names)
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            SQLiteDataAccess data = service.GetDataAccess();
            // The place search reads the field's label; the master file may not hold the field yet.
            if (data.GetInformationTypeByCode(Constants.PLACE_INFOTYPE_COUNTRY).LABEL == null)
                data.InsertRecord(new INFORMATIONTYPE { INFOTYPECODE = Constants.PLACE_INFOTYPE_COUNTRY, LABEL = "Country", ISPLACETYPE = 1 });
            return names.Select(n => data.InsertRecord(new PLACEPART { PLACENAME = n, INFOTYPECODE = Constants.PLACE_INFOTYPE_COUNTRY })).ToArray();
        }

        [Fact(Skip = "needs the enum aliases of issue 17")]
        public void OrphansListHoldsThePlaceThatNoRecordUses()
        {
            long[] ids = NewFileWithCountries("France", "Spain", "Italy");
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 3, ADM0PLACEPARTID = ids[0] });
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 3, ADM0PLACEPARTID = ids[1] });

            var orphans = service.SearchForOrphansList().Where(e => e.InfoTypeCode == Constants.PLACE_INFOTYPE_COUNTRY).ToList();

            Assert.Equal(new[] { "Italy" }, orphans.Select(e => e.Text));
            Assert.Equal(ids[2], orphans[0].LookupID);
        }

        [Fact]
        public void DuplicatesListHoldsBothEntriesWithTheSameText()
        {
            long[] ids = NewFileWithCountries("Paris", "Lyon", "Paris");

            var duplicates = service.SearchForDuplicatesList().Where(e => e.InfoTypeCode == Constants.PLACE_INFOTYPE_COUNTRY).ToList();

            Assert.Equal(new[] { "Paris", "Paris" }, duplicates.Select(e => e.Text));
            Assert.Equal(new[] { ids[0], ids[2] }, duplicates.Select(e => e.LookupID).OrderBy(i => i));
        }
    }
}
