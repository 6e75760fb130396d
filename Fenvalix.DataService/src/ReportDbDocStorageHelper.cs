using System;
using System.IO;
using Devart.Data.SQLite;

using DevExpress.XtraPrinting.Caching;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
	// Choose a report storage
	public static class ReportDbDocStorageHelper
	{
		const string dbFileName = "ReportCache";
		static string dbFileExtension = ".db";
		static string path = "";

        // Create a memory storage
        public static DocumentStorage CreateMemStorage()
        {
            // Deletes cache files left by an earlier file or database storage before switching to
            // memory.
            Clear();
            return new MemoryDocumentStorage();
        }

		// Create a file storage
		public static DocumentStorage CreateFileStorage() {
            // Stored in the static field so a later Clear knows which folder to empty.
            path = Path.Combine(SystemInfo.FenvalixLocalAppData(true), "tempReportCache");
            // Clearing runs before the folder is created, so it only touches a folder that already
            // existed.
            Clear();
            CreateDirectory();
            return new FileDocumentStorage(path);
		}

		// Create a storage for report data 
        public static DocumentStorage CreateDbStorage(int dbType = 0) {

            string localAppdataPath = SystemInfo.FenvalixLocalAppData(true);
            path = Path.Combine(localAppdataPath, "tempReportCache");
            Clear();
            CreateDirectory();
            switch (dbType)
            {
                case 0: 
                    {
                        GetDbFileName();
                        SQLiteConnection.CreateFile(dbFileName);
                        string connectionString = "XpoProvider=SQLite;Data Source=ReportCache;Version=3";

                        // Initialize a storage helper instance
                        return new DbDocumentStorage(connectionString);
                    }
                case 1:
                    {
                        // The database file is copied to a fresh numbered name so that the source
                        // file stays unchanged.
                        string sourceFile = Path.Combine(localAppdataPath, "ReportCache.mdb");
                        string targetFileName = GetDbFileName();
                        File.Copy(sourceFile, targetFileName);
                        string connectionString = @"XpoProvider=MSAccess;Provider=Microsoft.Jet.OLEDB.4.0;Data Source=ReportCache;";

                        // Initialize a storage helper instance
                        return new DbDocumentStorage(connectionString);
                    }
                default:    // Use a memory cache
                    {
                        return new MemoryDocumentStorage();
                    }
            }
		}

        // Clear the DevExpress and Fenvalix report cache
        public static void Clear()
        {
            // Pooled SQLite connections can keep cache files open, so they are released first to
            // let the deletes below succeed.
            SQLiteConnection.ClearAllPools();

            if ((!string.IsNullOrEmpty(path)) && (Directory.Exists(path)))
            {
                ClearFiles(path);
            }
        }
        private static void ClearFiles(string path)
        {
            // Matches every cache file, for example ReportCache0.db and ReportCache1.db.
            foreach (string file in Directory.GetFiles(path, "ReportCache*"))
            {
                try
                {
                    // A file that is still locked is skipped here; a later Clear tries it again.
                    File.Delete(file);
                }
                catch
                {
                    //nothing to do, since the temp file is no longer required.
                }
            }
        }

        // Get a name of a new database file 
        private static string GetDbFileName() {
			// Find a file name which isn't used
			string fileName;
			// The first candidate is ReportCache0.db, then ReportCache1.db, and so on until the
			// name is free.
			int counter = 0;
			do {
				fileName = Path.Combine(path, dbFileName + (counter++).ToString() + dbFileExtension);
			} while (File.Exists(fileName));

			return fileName;
		}

		private static void CreateDirectory() {
			// An empty path means no file or database storage has been set up yet.
			if ((!string.IsNullOrEmpty(path)) && (!Directory.Exists(path)))
				Directory.CreateDirectory(path);
		}

		
	}
}
