/*
 * One person in a family, with edit-transaction support for bound grids. All fields sit in a
 * FamilyMemberData struct, and IEditableObject works by copying that struct aside in BeginEdit and
 * back in CancelEdit, so a row edit can be undone. The full constructor builds the display Name
 * from the name parts, but the setters store each part on its own without rebuilding Name. The
 * owning Family sets Parent as members are added or removed.
 */
using System;
using System.ComponentModel;

namespace Fenvalix.Common
{
    public class FamilyMember : IEditableObject
    {
        /// <summary>
        /// Because this is a struct, one assignment copies every field, and the edit transaction
        /// relies on that value copy.
        /// </summary>
        public struct FamilyMemberData
        {
            internal long FenvalixID;
            internal String Name;
            internal int RIN;
            internal String BMD;
            internal String DocRole;
            internal String FamilyPsn;
            internal String Sex;
            internal String Given;
            internal String Surname;
            internal String Prefix;
            internal String Suffix;
            internal bool Locked;
            internal bool ExistingFamMember;
        }

        /// <summary>
        /// Owning family, maintained by Family's collection hooks.
        /// </summary>
        Family parentfamily;
        FamilyMemberData memberdata;
        /// <summary>
        /// Snapshot taken by BeginEdit, meaningful only while inTxn is true.
        /// </summary>
        FamilyMemberData backupdata;
        bool inTxn;

        public String BMD
        {
            // Read-only and set only by the full constructor, so a member built with the empty
            // constructor returns null here.
            get { return memberdata.BMD; }
        }

        public long FenvalixID
        {
            get { return memberdata.FenvalixID; }
            set { memberdata.FenvalixID = value; }
        }

        public String DocumentRole
        {
            get
            {
                return memberdata.DocRole;
            }

            set
            {
                memberdata.DocRole = value;
            }
        }

        public bool ExistingFamMember
        {
            get
            {
                return memberdata.ExistingFamMember;
            }

            set
            {
                memberdata.ExistingFamMember = value;
            }
        }

        public String FamilyPsn
        {
            get
            {
                return memberdata.FamilyPsn;
            }

            set
            {
                memberdata.FamilyPsn = value;
            }
        }

        public string Given
        {
            get { return memberdata.Given; }
            set { memberdata.Given = value; }
        }

        public bool Locked
        {
            get { return memberdata.Locked; }
            set { memberdata.Locked = value; }
        }

        public String Name
        {
            get { return memberdata.Name; }
            set { memberdata.Name = value; }
        }

        public Family Parent
        {
            get { return parentfamily; }
            set { parentfamily = value; }
        }

        public string Prefix
        {
            get { return memberdata.Prefix; }
            set { memberdata.Prefix = value; }
        }

        public int RIN
        {
            get { return memberdata.RIN; }
            set { memberdata.RIN = value; }
        }

        public string RINStr
        {
            get
            {
                // A RIN of zero shows as blank, but the default of -1 shows as '-1'.
                if (memberdata.RIN == 0) return "";
                return memberdata.RIN.ToString();
            }
        }

        public String Sex
        {
            get { return memberdata.Sex; }
            set { memberdata.Sex = value; }
        }

        public string strFenvalixID
        {
            get
            {
                string id;
                // A positive ID shows as the number, zero shows as 'New', and a negative ID,
                // including the default -1, shows as blank.
                if (memberdata.FenvalixID > 0) id = memberdata.FenvalixID.ToString();
                else if (memberdata.FenvalixID == 0) id = "New"; else id = "";
                return id;
            }
        }
        public string Suffix
        {
            get { return memberdata.Suffix; }
            set { memberdata.Suffix = value; }
        }

        public string Surname
        {
            get { return memberdata.Surname; }
            set { memberdata.Surname = value; }
        }

        /// <summary>
        /// Defaults are -1 for both IDs, empty strings for text, BMD left null, not locked and not
        /// an existing member.
        /// </summary>
        public FamilyMember()
        {
            this.inTxn = false;
            memberdata = new FamilyMemberData();
            this.memberdata.FenvalixID = -1;
            this.memberdata.Name = "";
            this.memberdata.RIN = -1;
            this.memberdata.DocRole = "";
            this.memberdata.FamilyPsn = "";
            this.memberdata.Sex = "";
            this.memberdata.Given = "";
            this.memberdata.Surname = "";
            this.memberdata.Prefix = "";
            this.memberdata.Suffix = "";
            this.memberdata.Locked = false;
            this.memberdata.ExistingFamMember = false;
        }

        public FamilyMember(string clzID, string given, string surname, string prefix, string suffix, int RIN, String role, String abmd, String fampsn, String sex, bool locked = false)
        {
            this.inTxn = false;
            int fenvalix_mrin;
            // If clzID is not an integer, the ID falls back to -1, which strFenvalixID shows as
            // blank.
            if (!int.TryParse(clzID, out fenvalix_mrin)) fenvalix_mrin = -1;
            memberdata = new FamilyMemberData();
            this.memberdata.FenvalixID = fenvalix_mrin;
            // Parts are joined with single spaces and the ends are trimmed, so ('', 'John',
            // 'Smith', 'Jr') gives 'John Smith Jr'; an empty middle part leaves two spaces inside
            // the name.
            this.memberdata.Name = string.Format("{0} {1} {2} {3}",prefix, given, surname, suffix ).Trim();
            this.memberdata.RIN = RIN;
            this.memberdata.BMD = abmd;
            this.memberdata.DocRole = role;
            this.memberdata.FamilyPsn = fampsn;
            this.memberdata.Sex = sex;
            this.memberdata.Given = given;
            this.memberdata.Surname = surname;
            this.memberdata.Prefix = prefix;
            this.memberdata.Suffix = suffix;
            this.memberdata.Locked = locked;
            this.memberdata.ExistingFamMember = false;
        }

        /// <summary>
        /// A second BeginEdit during an open edit is ignored, so the first snapshot is kept and
        /// CancelEdit returns to it.
        /// </summary>
        public void BeginEdit()
        {
            if (!inTxn)
            {
                this.backupdata = this.memberdata;
                this.inTxn = true;
            }
        }

        /// <summary>
        /// Restores every field from the snapshot, including fields changed through setters during
        /// the edit.
        /// </summary>
        public void CancelEdit()
        {
            if (inTxn)
            {
                this.memberdata = this.backupdata;
                this.inTxn = false;
            }
        }

        /// <summary>
        /// Keeps the edits and clears the snapshot; with no open edit it does nothing.
        /// </summary>
        public void EndEdit()
        {
            if (inTxn)
            {
                this.backupdata = new FamilyMemberData();
                this.inTxn = false;
            }
        }

        private void OnFamilyMemberChanged()
        {
            if (!inTxn & parentfamily != null) { parentfamily.FamilyMemberChanged(this); }
        }

        /// <summary>
        /// Produces 'Name (RIN), role as position', for example 'John Smith (12), Witness as
        /// Husband'.
        /// </summary>
        public override string ToString()
        {
            System.IO.StringWriter writer = new System.IO.StringWriter();
            writer.Write(this.Name);
            writer.Write(" ");
            writer.Write(string.Format("({0}), {1}", this.RIN, this.DocumentRole));
            writer.Write(" as " + this.FamilyPsn);
            return writer.ToString();
        }
    }
}
