using System;
using System.IO;
using System.Linq;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Data-access jobs through SQLiteDataAccess on a real SQLite file in a temporary folder; each
    /// test creates just the tables its calls need.
    /// </summary>
    public class DataAccessTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "fenvalix-da-" + Guid.NewGuid().ToString("N"));
        readonly SQLiteDataAccess da;

        public DataAccessTests()
        {
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "test.fvx");
            File.WriteAllBytes(file, new byte[0]);
            // The first commit's own mock dialog service (internal to Fenvalix.Common).
            var dialogs = (IFenvalixDialogService)Activator.CreateInstance(typeof(IFenvalixDialogService).Assembly.GetType("Fenvalix.Common.MockDialogService"));
            da = new SQLiteDataAccess(file, dialogs);
            da.ExecuteSQL("CREATE TABLE SYSTEM (ID INTEGER PRIMARY KEY, FIELD TEXT, VALUE TEXT);" +
                          "CREATE TABLE ACTIVITY (DATETIME DATETIME, RECORDTYPE TEXT, ACTION TEXT, DESCRIPTION TEXT);");
        }

        public void Dispose()
        {
            // CloseDatebaseAccess pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            da.GetSQLiteConnection()?.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        [Fact]
        public void OpensAnExistingFileAndNotAMissingOne()
        {
            Assert.True(da.IsDbOpen());
            var missing = new SQLiteDataAccess(Path.Combine(dir, "none.fvx"), null);
            Assert.False(missing.IsDbOpen());
            Assert.Equal("", missing.GetDbPath());
        }

        [Fact]
        public void InsertRecordThenGetRecordReadsTheRowBack()
        {
            long id = da.InsertRecord(new SYSTEM { FIELD = "DBVERSION", VALUE = "5.4" });

            Assert.True(id > 0);
            SYSTEM row = da.GetRecord<SYSTEM>(id);
            Assert.Equal("DBVERSION", row.FIELD);
            Assert.Equal("5.4", row.VALUE);
        }

        [Fact]
        public void UpdateAndDeleteRecordWorkByKey()
        {
            long keep = da.InsertRecord(new SYSTEM { FIELD = "A", VALUE = "1" });
            long gone = da.InsertRecord(new SYSTEM { FIELD = "B", VALUE = "2" });

            da.UpdateRecord(new SYSTEM { ID = keep, FIELD = "A", VALUE = "changed" });
            da.DeleteRecord<SYSTEM>(gone);

            Assert.Equal("changed", da.GetRecord<SYSTEM>(keep).VALUE);
            Assert.Null(da.GetRecord<SYSTEM>(gone));
            Assert.Equal(1, da.GetCount<SYSTEM>());
            Assert.Equal(1, da.GetCount<SYSTEM>(keep, "ID"));
        }

        [Fact]
        public void CloseTransactionCommitsByDefaultAndRollsBackOnFalse()
        {
            da.BeginTransaction();
            da.InsertRecord(new SYSTEM { FIELD = "rolled back" });
            da.CloseTransaction(false);
            Assert.False(da.HasTransaction());
            Assert.Equal(0, da.GetCount<SYSTEM>());

            da.BeginTransaction();
            da.InsertRecord(new SYSTEM { FIELD = "kept" });
            da.CloseTransaction();
            Assert.Equal("kept", da.GetAllRecords<SYSTEM>().Single().FIELD);
        }

        [Fact]
        public void ActivityLogIsPostedReadAndCleared()
        {
            var when = new DateTime(2024, 3, 15, 10, 30, 0);
            da.PostActivity(new ActivityItemModel { DateTime = when, RecordType = "Subject", Action = "Added", Description = "Smith" });

            ActivityItemModel item = da.LoadAllActivities().Single();
            Assert.Equal(when, item.DateTime);
            Assert.Equal("Added", item.Action);

            da.ClearActivities();
            Assert.Empty(da.LoadAllActivities());
        }

        [Fact]
        public void NewUniqueIdIsRegisteredOnTheOpenedConnection()
        {
            var ids = da.GetSQLiteConnection().Query<long>("SELECT NewUniqueID() UNION ALL SELECT NewUniqueID()").ToList();

            Assert.All(ids, id => Assert.True(id > 0));
            Assert.NotEqual(ids[0], ids[1]);
        }

        [Fact]
        public void ChangeNotificationMarksTheDatabaseModified()
        {
            da.ExecuteSQL("CREATE TRIGGER SYSTEM_INS AFTER INSERT ON SYSTEM BEGIN SELECT ChangeNotification(); END;");
            Assert.False(da.DbModified);

            da.InsertRecord(new SYSTEM { FIELD = "X" });

            Assert.True(da.DbModified);
        }

        [Fact]
        public void UpdateSortDatesRunsTheGivenFunctionFromSqlOnlyForThatCommand()
        {
            da.ExecuteSQL("CREATE TABLE DOC (DAY TEXT, MONTH INTEGER, YEAR TEXT, SORTDATE TEXT);" +
                          "INSERT INTO DOC VALUES ('5', 3, '1890', NULL), ('', NULL, '1901', NULL);");

            da.UpdateSortDates("UPDATE DOC SET SORTDATE = GetSortDate(DAY, MONTH, YEAR)", (d, m, y) => y + "|" + m + "|" + d);

            var sorts = da.GetSQLiteConnection().Query<string>("SELECT SORTDATE FROM DOC ORDER BY YEAR").ToList();
            Assert.Equal(new[] { "1890|3|5", "1901|-1|" }, sorts);
            Assert.ThrowsAny<Exception>(() => da.ExecuteSQL("SELECT GetSortDate('1', 1, '1900')"));
        }
    }
}
