/*
 * Declares the plain data holders, nested in cGEDCOMDataAccess, that carry GEDCOM multimedia,
 * repository, source, note and family records, plus note and shared links between records. They
 * only hold values and have no behavior of their own. The classes with constructors start their
 * strings empty and their IDs at -1, while REPO and the structs leave reference fields null until
 * they are assigned.
 */
using Fenvalix;
using System.Collections.Generic;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {

        public partial class OBJE
        {
            public long MEDIAID { get; set; }
            public string XREF { get; set; }
            public long XrefID { get; set; }
            public string FILE { get; set; }
            public string FORM { get; set; }
            public string TITL { get; set; }
            public string REFN { get; set; }
            /// <summary>
            /// The constructor never sets NOTE, so it stays null until assigned, unlike the other
            /// strings of OBJE.
            /// </summary>
            public string NOTE { get; set; }
            public bool NFlag { get; set; }
            public string ParentName { get; set; }
            public string ParentID { get; set; }
            public bool AlreadyExists { get; set; }

            // constructor
            public OBJE()
            {
                XREF = string.Empty;
                XrefID = 0;
                // MEDIAID starts at -1 but XrefID starts at 0, so a check for a fresh object must
                // use the right value for each ID.
                MEDIAID = -1;
                FILE = string.Empty;
                FORM = string.Empty;
                TITL = string.Empty;
                REFN = string.Empty;
                NFlag = false;
                ParentName = string.Empty;
                ParentID = string.Empty;
                AlreadyExists = false;
            }
        }
        /// <summary>
        /// REPO has no constructor, so every string field starts null rather than empty, and only
        /// REPOSITORYID gets a starting value.
        /// </summary>
        public class REPO
        {
            public string XREF;
            public string NAME;
            public string ADR1;
            public string ADR2;
            public string CITY;
            public string STAE;
            public string POST;
            public string CTRY;
            public string PHON1;
            public string PHON2;
            public string HOMEPAGE;
            public string EMAIL;
            public string FULLDESC;
            public string NOTE;
            public bool NFlag;
            public long REPOSITORYID = -1;	// used internally - not part of GEDCOM structure
        }
        public class SOUR
        {
            public long SOURCEID { get; set; }
            public string XREF { get; set; }
            public string TITL { get; set; }
            public bool TFlag { get; set; }
            public string REPOXREF { get; set; }
            public string AUTH { get; set; }
            public bool AFlag { get; set; }
            public string ABBR { get; set; }
            public bool BFlag { get; set; }
            public string PUBL { get; set; }
            public string TEXT { get; set; }
            public string REFN { get; set; }
            public string RIN { get; set; }
            public string NOTE { get; set; }
            public bool NFlag { get; set; }
            public string OBJEXREF { get; set; }
            public string BULK { get; set; }
            public string ParentName { get; set; }
            public bool AlreadyExists { get; set; }
            public string TargetPlace { get; set; }
            public string TargetPage { get; set; }
            public bool PFlag { get; set; }

            /// <summary>
            /// Every string, NOTE included, starts empty and every flag false, so a new SOUR can be
            /// concatenated or compared without null checks.
            /// </summary>
            public SOUR()
            {
                SOURCEID = -1;
                ABBR = string.Empty;
                AUTH = string.Empty;
                PUBL = string.Empty;
                TEXT = string.Empty;
                REFN = string.Empty;
                RIN = string.Empty;
                NOTE = string.Empty;
                OBJEXREF = string.Empty;
                BULK = string.Empty;
                ParentName = string.Empty;
                XREF = string.Empty;
                TITL = string.Empty;
                REPOXREF = string.Empty;
                TFlag = false;
                AFlag = false;
                BFlag = false;
                NFlag = false;
                PFlag = false;
                AlreadyExists = false;
                TargetPage = string.Empty;
                TargetPlace = string.Empty;
            }
        }

        public class NOTE
        {
            public string Xfer { get; set; }
            public string Text { get; set; }
            public NOTE()
            {
                // Both values start empty rather than null.
                Xfer = string.Empty;
                Text = string.Empty;
            }
        }
        /// <summary>
        /// Being a struct, FAM is copied on assignment, so changing a copy taken from a collection
        /// does not change the stored one. A default FAM also leaves CHILXREF null, so the list
        /// must be created before any child is added.
        /// </summary>
        public struct FAM
        {
            public long FAMILYID;
            public string XREF;
            public string HUSBXREF;
            public string WIFEXREF;
            public string MARRDATE;
            public string MARRLOC;
            public bool MARRFLAG;
            public List<string> CHILXREF;
        }

        public struct NoteLink
        {
            /// <summary>
            /// OwnerType and OwnerID together name the owning record, and NoteID names the note,
            /// all as strings.
            /// </summary>
            public string OwnerType;
            public string OwnerID;
            public string NoteID;
        };

        /// <summary>
        /// Both cross-references are null in a default instance.
        /// </summary>
        public struct SharedLink
        {
            public string INDIXREF;
            public string SOURXREF;
        };
    }

}
