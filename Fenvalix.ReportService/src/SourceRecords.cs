using System.Collections;
using System.Collections.Generic;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Get list of selected Source Records, with the full content of each record.
    /// Each record is built when it is read, after the report's design-time initialization.
    /// </summary>
    public class SourceRecords : IReadOnlyList<RptRootSource>
    {
        private readonly long[] SelectedRecords;
        private readonly SourceDataSource FenvalixDataSource;

        public SourceRecords(long[] selectedRecords, SourceDataSource clzDataSource)
        {
            SelectedRecords = selectedRecords;
            FenvalixDataSource = clzDataSource;
        }

        public int Count => SelectedRecords?.Length ?? 0;

        public RptRootSource this[int index] => FenvalixDataSource.BuildSourceModel(SelectedRecords[index]);

        public IEnumerator<RptRootSource> GetEnumerator()
        {
            // A null selection yields nothing, and ids whose model comes back null are skipped.
            if (SelectedRecords != null)
                foreach (var recordID in SelectedRecords)
                {
                    var record = FenvalixDataSource.BuildSourceModel(recordID);
                    if (record != null)
                        yield return record;
                }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
