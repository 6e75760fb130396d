using System.Collections;
using System.Collections.Generic;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Get list of selected Repository Records, with the full content of each record.
    /// Each record is built when it is read, after the report's design-time initialization.
    /// </summary>
    public class RepositoryRecords : IReadOnlyList<RptRootRepository>
    {
        private readonly long[] SelectedRecords;
        private readonly RepositoryDataSource FenvalixDataSource;

        public RepositoryRecords(long[] selectedRecords, RepositoryDataSource clzDataSource)
        {
            SelectedRecords = selectedRecords;
            FenvalixDataSource = clzDataSource;
        }

        public int Count => SelectedRecords?.Length ?? 0;

        public RptRootRepository this[int index] => FenvalixDataSource.BuildRepositoryModel(SelectedRecords[index]);

        public IEnumerator<RptRootRepository> GetEnumerator()
        {
            // A null selection yields nothing, and ids whose model comes back null are skipped.
            if (SelectedRecords != null)
                foreach (var recordID in SelectedRecords)
                {
                    var record = FenvalixDataSource.BuildRepositoryModel(recordID);
                    if (record != null)
                        yield return record;
                }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
