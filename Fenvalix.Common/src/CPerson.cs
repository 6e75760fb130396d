/*
 * Holds one person's record: names and titles, birth, marriage and death years and places, several
 * identifiers, and a bank of Inc flags that mark which fields are selected. The constructor runs
 * Clear, so every string property starts as an empty string rather than null. GetBMDString,
 * GivenNameAddTitles and GivenNameSansTitles depend on that, because they call Length or Trim
 * directly. GivenNameAddTitles formats a name as prefix, given name, comma and suffix, and
 * GivenNameSansTitles takes that same layout apart again on the Given text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Documents;

namespace Fenvalix.Common
{
    public class CPerson
    {
        public long PersonID { get; set; }
        /// <summary>
        /// The "-1" initializer does not survive construction: the constructor calls Clear, which
        /// sets UniqueID to an empty string.
        /// </summary>
        public string UniqueID { get; set; } = "-1";
        public string LinkedID { get; set; } = "";
        public long IDIR { get; set; }
        public string AlternatePersonID { get; set; }
        public string UserField1 { get; set; }
        public string UserField2 { get; set; }
        public string Surname { get; set; }
        public string Given { get; set; }
        public string Prefix { get; set; }
        public string Suffix { get; set; }
        public string MarriedNames { get; set; }
        public string AltSurnames { get; set; }
        public string NickName { get; set; }
        public string Alias { get; set; }
        public string BirthYear { get; set; }
        public string BirthLoc { get; set; }
        public string MarriageYear { get; set; }
        public string MarriageLoc { get; set; }
        public string MarriageSpouse { get; set; }
        public string DeathYear { get; set; }
        public string DeathLoc { get; set; }
        public int SortBirth { get; set; }
        public int SortMarriage { get; set; }
        public int SortDeath { get; set; }

        public string Remarks { get; set; }
        public DateTime UpdateDate { get; set; }
        public string UpdatedBy { get; set; }
        public string AFN { get; set; }
        public string RefNo { get; set; }
        public string FSID { get; set; }

        public string UID { get; set; }
        public string Sex { get; set; }

        public bool Include { get; set; }

        public bool IncGiven { get; set; }
        public bool IncSurname { get; set; }
        public bool IncPrefix { get; set; }
        public bool IncSuffix { get; set; }
        public bool IncNickname { get; set; }
        public bool IncSex { get; set; }
        public bool IncBirthYear { get; set; }
        public bool IncBirthLoc { get; set; }
        public bool IncMarriage { get; set; }
        public bool IncDeathYear { get; set; }
        public bool IncDeathLoc { get; set; }
        public bool IncBuried { get; set; }
        public bool IncChris { get; set; }
        public bool IncCiteName { get; set; }
        public bool IncCiteUnspecified { get; set; }
        public bool IncFamily { get; set; }
        public bool IncUF1 { get; set; }
        public bool IncUF2 { get; set; }

        public string Role { get; set; }
        public string FamilyPsn { get; set; }  // all psns in the family plog the birth/marr/divr entry
        public string citename { get; set; }
        public string citeunspecifiedcomment { get; set; }

        public bool IncRefNo { get; set; }
        public bool IncAFN { get; set; }
        public bool IncFSID { get; set; }

        public string TempLinkedID { get; set; } // used in comparison operations only -- possibly also for combine operations
        public string TempUniqueID { get; set; }// used in comparison operations only -- possibly also for combine operations

        public string SubjectUIDList { get; set; } // for imports 
        public bool IsLiving { get; set; }

        public bool IncMedia { get; set; }
        /// <summary>
        /// Clear assigns a fresh empty list, so a list obtained before Clear is no longer attached
        /// to this person.
        /// </summary>
        public List<MediaRecModel> Media { get; set; } // media attached to individual

        public bool UIDisNew { get; set; } // used only for import to create or retrieve unique numbers for the person

        public int TrfrObjID { get; set; } // simple marker number pointing to transfer Person object

        public CPerson()
        {
            Clear();
        }

        /// <summary>
        /// Joins the non-empty years as "b:", "m:" and "d:" parts separated by ", ". For BirthYear
        /// "1850", an empty MarriageYear and DeathYear "1910" the result is "b: 1850, d: 1910", and
        /// with all three empty it is an empty string. The return type is object, though the value
        /// is always a string, and a null year throws because Length is read directly.
        /// </summary>
        public object GetBMDString()
        {
            bool bNeedsComma = false;
            StringBuilder stbBMD = new StringBuilder();

            if (BirthYear.Length > 0)
            {
                stbBMD.Append(string.Format("b: {0}", BirthYear));
                bNeedsComma = true;
            }
            if (MarriageYear.Length > 0)
            {
                // bNeedsComma is set only after something has been written, so no leading
                // separator appears when the birth year is empty.
                if (bNeedsComma)
                    stbBMD.Append(", ");
                stbBMD.Append(string.Format("m: {0}", MarriageYear));
                bNeedsComma = true;
            }
            if (DeathYear.Length > 0)
            {
                if (bNeedsComma)
                    stbBMD.Append(", ");
                stbBMD.Append(string.Format("d: {0}", DeathYear));
            }
            return stbBMD.ToString();
        }
        /// <summary>
        /// Builds prefix, space, given name, comma and suffix from trimmed parts, skipping any
        /// prefix or suffix that is empty or whitespace. Prefix "Dr", Given "Ann" and Suffix "PhD"
        /// give "Dr Ann, PhD". A null Given with no prefix or suffix returns null; otherwise it
        /// concatenates as empty.
        /// </summary>
        public string GivenNameAddTitles()
        {
            // used to build display for grids

            string psn = Given;
            if (!string.IsNullOrEmpty(psn))
                psn = psn.Trim();
            if (!string.IsNullOrEmpty(Prefix))
            {
                string pref = Prefix.Trim();
                if (string.Compare(pref, string.Empty) != 0)
                {
                    psn = Prefix.Trim() + " " + psn;
                }
            }
            if (!string.IsNullOrEmpty(Suffix))
            {
                string pref = Suffix.Trim();
                if (string.Compare(pref, string.Empty) != 0)
                {
                    psn = psn + ", " + Suffix.Trim();
                }
            }
            return psn;
        }

        /// <summary>
        /// Undoes GivenNameAddTitles' layout on Given: a leading prefix is removed, and a trailing
        /// suffix is cut off together with the two characters before it, which are taken to be the
        /// ", " separator. Prefix, Suffix and Given must be non-null because each is trimmed.
        /// </summary>
        public string GivenNameSansTitles()
        {
            // remove any title found in the name

            string pref = Prefix.Trim();
            string suf = Suffix.Trim();
            string giv = Given.Trim();
            if (string.Compare(pref, string.Empty) != 0)
            {
                if (giv.StartsWith(pref))
                {
                    // Replace removes every occurrence of the prefix in the name, not only the
                    // leading one, and the result is then trimmed.
                    giv = giv.Replace(pref, "");
                    giv = giv.Trim();
                }
            }
            if (string.Compare(suf, string.Empty) != 0)
            {
                if (giv.EndsWith(suf))
                {
                    // For Given "John, Jr" and Suffix "Jr": 8 - 2 - 2 = 4, so the result is
                    // "John". If the name is shorter than the suffix plus separator, i is negative
                    // and the name is returned with the suffix still on it.
                    int i = giv.Length - suf.Length - 2;
                    if (i < 0)
                        return giv;
                    else
                        giv = giv.Substring(0, i);
                }
            }
            return giv;


        }

        /// <summary>
        /// Resets the person to defaults: strings to empty, PersonID and TrfrObjID to -1, IDIR to 0
        /// and IsLiving to true. SortBirth, SortMarriage, SortDeath and IncMedia are left
        /// unchanged, so a reused instance keeps their earlier values, while a new one starts with
        /// 0 and false.
        /// </summary>
        public void Clear()
        {
            PersonID = -1;
            LinkedID = string.Empty;
            UniqueID = string.Empty;
            AlternatePersonID = string.Empty;
            UserField1 = string.Empty;
            UserField2 = string.Empty;
            Surname = string.Empty;
            Given = string.Empty;
            Prefix = string.Empty;
            Suffix = string.Empty;
            MarriedNames = string.Empty;
            AltSurnames = string.Empty;
            NickName = string.Empty;
            Alias = string.Empty;
            BirthYear = string.Empty;
            MarriageYear = string.Empty;
            DeathYear = string.Empty;
            BirthLoc = string.Empty;
            DeathLoc = string.Empty;
            MarriageLoc = string.Empty;
            MarriageSpouse = string.Empty;
            Remarks = string.Empty;
            // Stamped on each Clear, so construction also sets this to the current time in UTC.
            UpdateDate = DateTime.Now.ToUniversalTime();
            UpdatedBy = string.Empty;
            IDIR = -0;
            AFN = string.Empty;
            RefNo = string.Empty;
            FSID = string.Empty;
            UID = string.Empty;
            Sex = string.Empty;
            Include = false;
            IncGiven = false;
            IncSurname = false;
            IncPrefix = false;
            IncSuffix = false;
            IncNickname = false;
            IncSex = false;
            IncBirthYear = false;
            IncBirthLoc = false;
            IncMarriage = false;
            IncDeathYear = false;
            IncDeathLoc = false;
            IncBuried = false;
            IncChris = false;
            IncCiteName = false;
            IncCiteUnspecified = false;
            IncFamily = false;
            Role = string.Empty;
            FamilyPsn = string.Empty;
            citename = string.Empty;
            citeunspecifiedcomment = string.Empty;
            IncRefNo = false;
            IncFSID = false;
            IncAFN = false;
            IncUF1 = false;
            IncUF2 = false;
            TempLinkedID = string.Empty;
            TempUniqueID = string.Empty;
            IsLiving = true;
            Media = new List<MediaRecModel>();
            SubjectUIDList = string.Empty;
            UIDisNew = false;
            TrfrObjID = -1;
        }
    }
}
