/*
 * Collects a whole GEDCOM file as one header and separate lists of record objects for individuals,
 * families, sources, repositories, multimedia objects and places. Records are added to these lists
 * through the Add methods and read back through read-only properties that return the live lists.
 * print builds the file text from the header, the record lists and a closing trailer line.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService
{
    /// <summary>
    /// The container that the record objects are added to. It holds no other state.
    /// </summary>
    public class cGEDFile
    {
        private cGEDHeader _Header;
        private List<cGEDObject> _IndiRecords;
        private List<cGEDObject> _FamRecords;
        private List<cGEDObject> _SourRecords;
        private List<cGEDObject> _RepoRecords;
        private List<cGEDObject> _ObjeRecords;
        private List<cGEDObject> _PlaceRecords;

        /// <summary>
        /// Returns the live list, so changes that callers make to it affect what print writes.
        /// </summary>
        public List<cGEDObject> FamRecords
        {
            get
            {
                return _FamRecords;
            }
        }

        public cGEDHeader HeaderRecord
        {
            get
            {
                return _Header;
            }
        }

        public List<cGEDObject> IndiRecords
        {
            get
            {
                return _IndiRecords;
            }
        }

        public List<cGEDObject> ObjeRecords
        {
            get
            {
                return _ObjeRecords;
            }
        }

        public List<cGEDObject> PlaceRecords
        {
            get
            {
                return _PlaceRecords;
            }
        }

        public List<cGEDObject> RepoRecords
        {
            get
            {
                return _RepoRecords;
            }
        }

        public List<cGEDObject> SourRecords
        {
            get
            {
                return _SourRecords;
            }
        }

        /// <summary>
        /// The header and every list are created here, so the Add methods and print never meet a
        /// null list.
        /// </summary>
        public cGEDFile()
        {
            _Header = new cGEDHeader();
            _IndiRecords = new List<cGEDObject>();
            _FamRecords = new List<cGEDObject>();
            _SourRecords = new List<cGEDObject>();
            _RepoRecords = new List<cGEDObject>();
            _ObjeRecords = new List<cGEDObject>();
            _PlaceRecords = new List<cGEDObject>();
        }

        public void AddFamRecord(cGEDObject oRecord)
        {
            _FamRecords.Add(oRecord);
        }

        public void AddIndiRecord(cGEDObject oRecord)
        {
            _IndiRecords.Add(oRecord);
        }

        public void AddObjeRecord(cGEDObject oRecord)
        {
            _ObjeRecords.Add(oRecord);
        }

        public void AddPlaceRecord(cGEDObject oRecord)
        {
            _PlaceRecords.Add(oRecord);
        }

        public void AddRepoRecord(cGEDObject oRecord)
        {
            _RepoRecords.Add(oRecord);
        }

        public void AddSourRecord(cGEDObject oRecord)
        {
            _SourRecords.Add(oRecord);
        }

        /// <summary>
        /// Output order is fixed: header, then INDI, FAM, REPO, SOUR and OBJE records, each group
        /// in the order it was added, then the trailer. Each record's Print supplies its own
        /// level-0 header line.
        /// </summary>
        public StringBuilder print()
        {
            var sb = new StringBuilder("");
            sb.Append(_Header.Print());

            foreach (cGEDObject oRecord in _IndiRecords)
            {
                sb.Append(oRecord.Print());
            }

            foreach (cGEDObject oRecord in _FamRecords)
            {
                sb.Append(oRecord.Print());
            }

            foreach (cGEDObject oRecord in _RepoRecords)
            {
                sb.Append(oRecord.Print());
            }

            foreach (cGEDObject oRecord in _SourRecords)
            {
                sb.Append(oRecord.Print());
            }

            foreach (cGEDObject oRecord in _ObjeRecords)
            {
                sb.Append(oRecord.Print());
            }

            // Trailer
            sb.AppendLine("0 TRLR");
            return sb;

        }
    }
}
