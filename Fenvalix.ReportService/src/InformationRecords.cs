/*
 * Gives the report a list over the selected record IDs whose rows are built on demand. The indexer
 * and the enumerator both call InformationRecordDataSource.BuildInfoRecModel with the stored
 * subject detail format, so a row is built only when it is read. A later read builds it again
 * unless it is still the data source's last built record. Count comes from the ID array. Add,
 * Insert, Remove, RemoveAt, IndexOf, Contains and CopyTo throw NotSupportedException, the index
 * setters ignore the value, and Clear only drops references.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Get list of selected Information Records, with the full content of each record.
    /// Processing is deferred till after report's design-time initialization
    /// </summary>
    public class InformationRecords : IList<RptRootInformationRecord>, IList
    {
        /// <summary>
        /// Fixed at construction from the array length, and 0 for a null selection.
        /// </summary>
        private readonly int rowCount;
        private long[] SelectedRecords;
        private readonly int SubjectDetailFormat;
        private InformationRecordDataSource FenvalixDataSource;


        public RptRootInformationRecord this[int index]
        {
            // Each read builds the model for the ID at that index, or reuses the data source's
            // last built model when the ID matches. An index out of range throws from the array
            // access.
            get { return FenvalixDataSource.BuildInfoRecModel(SelectedRecords[index], (EReportSubjDetailFormat)SubjectDetailFormat); }
            // Writes are ignored, so the list always reflects only the selected IDs.
            set { return; }
        }

        public int Count => rowCount;
        public bool IsReadOnly => false;
        public bool IsFixedSize => false;
        public object SyncRoot => true;
        public bool IsSynchronized => true;
        object IList.this[int index]
        {
            get { return FenvalixDataSource.BuildInfoRecModel(SelectedRecords[index], (EReportSubjDetailFormat)SubjectDetailFormat); }
            set { return; }
        }


        public InformationRecords(long[] selectedRecords, int subjDetailFormat, InformationRecordDataSource clzDataSource)
        {
            rowCount = selectedRecords?.Length ?? 0;
            SubjectDetailFormat = subjDetailFormat;
            SelectedRecords = selectedRecords;
            FenvalixDataSource = clzDataSource;
        }


        public IEnumerator<RptRootInformationRecord> GetEnumerator()
        {
            // Enumeration follows the array order, duplicates included, and yields nothing once
            // Clear has set the selection to null.
            if (SelectedRecords != null)
                foreach (var recordID in SelectedRecords)
                    yield return FenvalixDataSource.BuildInfoRecModel(recordID, (EReportSubjDetailFormat)SubjectDetailFormat);
        }

        public int Add(object value)
        {
            throw new NotSupportedException();
        }

        public bool Contains(object value)
        {
            throw new NotSupportedException();
        }

        public void Clear()
        {
            // Releases the ID array and the data source so they can be collected; enumerating
            // afterwards yields nothing.
            SelectedRecords = null;
            FenvalixDataSource = null;
        }

        public int IndexOf(object value)
        {
            throw new NotSupportedException();
        }

        public void Insert(int index, object value)
        {
            throw new NotSupportedException();
        }

        public void Remove(object value)
        {
            throw new NotSupportedException();
        }

        public void RemoveAt(int index)
        {
            throw new NotSupportedException();
        }

        public void CopyTo(Array array, int index)
        {
            throw new NotSupportedException();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            // The non-generic enumerator walks the selection the same way as the generic enumerator.
            return GetEnumerator();
        }

        public int IndexOf(RptRootInformationRecord item)
        {
            throw new NotSupportedException();
        }

        public void Insert(int index, RptRootInformationRecord item)
        {
            throw new NotSupportedException();
        }

        public void Add(RptRootInformationRecord item)
        {
            throw new NotSupportedException();
        }

        public bool Contains(RptRootInformationRecord item)
        {
            throw new NotSupportedException();
        }

        public void CopyTo(RptRootInformationRecord[] array, int arrayIndex)
        {
            throw new NotSupportedException();
        }

        public bool Remove(RptRootInformationRecord item)
        {
            throw new NotSupportedException();
        }

        void ICollection<RptRootInformationRecord>.CopyTo(RptRootInformationRecord[] array, int arrayIndex)
        {
            CopyTo(array, arrayIndex);
        }
    }

}
