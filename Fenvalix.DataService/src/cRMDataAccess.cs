/*
 * Reads a genealogy database stored as SQLite, over a read-only connection, and adapts its tables
 * to the GEDCOM-based data access base class. Open sets the connection and rmVersion, and every
 * version-dependent query checks rmVersion: above RM7, notes and details are read as text;
 * otherwise they are read as blobs and decoded by GetStringFromBlob. FillDTMgrDataSet loads
 * people, sources and repositories into a DataSet. It then fills in the people rows with events,
 * names, linked IDs and marriages, in that order. Per-record lookups fill CPerson, CSource and
 * CRepository objects, build family view models and collect media links. The export methods mark
 * GEDCOM 5.5.1 output and then hand off to the base class.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Linq;
using System.Text;
using System.Windows;
using System.Xml;
using System.IO;
using System.Xml.Linq;
using System.Xml.Serialization;
using Fenvalix;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.AccessSupport;
using Dapper;
using DevExpress.Mvvm;
using DevExpress.Xpf.Core;
using Devart.Data.SQLite;
using System.Diagnostics;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Keeps one SQLiteConnection, conMain, for its whole lifetime. The constructor creates it
    /// unopened, Open gives it a connection string and opens it, and ConnectionClose closes and
    /// disposes it. Every query in the class runs on that one connection. The GetReaderFor methods
    /// hand open readers back to their callers, so those readers have to be closed by whoever
    /// receives them.
    /// </summary>
    public class cRMDataAccess : cGEDCOMDataAccess
    {
        /// <summary>
        /// Owner kinds for rows in the link, event, media and citation tables. The implicit values
        /// run from 0 for Person to 7 for Name and are cast to int as OwnerType filters. The
        /// literal OwnerType numbers written into the SQL of this class (0 person, 1 family, 2
        /// event, 3 source, 7 name) follow the same numbering, so reordering the members would
        /// change every query that casts them.
        /// </summary>
        enum ERMOwnerType
        {
            Person,
            Family,
            Event,
            Source,
            Citation,
            Place,
            Task,
            Name
        }

        private const string MODULE_NAME = "CRootsMagicDataAccess.";
        /// <summary>
        /// The single connection shared by every command in the class. It is created in the
        /// constructor, so it is not null even before Open runs.
        /// </summary>
        private SQLiteConnection conMain;
        /// <summary>
        /// Exposes the same field as conMain. GetRepositoryByID and GetRepositoryIDBySrcID create
        /// their commands through this property while the rest use conMain directly, so assigning a
        /// different connection here redirects all of them.
        /// </summary>
        public SQLiteConnection Connection
        {
            get { return conMain; }
            set { conMain = value; }
        }
        /// <summary>
        /// Schema version of the open file, compared against ERMVersion values to pick column
        /// shapes and tables. It starts at 7. Open changes it to RM8 for a .rmtree extension and
        /// then replaces it with the version read from ConfigTable whenever that lookup returns a
        /// positive number.
        /// </summary>
        int rmVersion = 7;
        string gedcomFilePath = "";
        private CDocument mcblDoc;
        string programFolder = string.Empty;

        /// <summary>
        /// Creates the connection object without a connection string. Nothing is opened here, so
        /// Open has to be called before any query method.
        /// </summary>
        public cRMDataAccess(IExtDataService parentService) : base(parentService)
        {
            conMain = new SQLiteConnection();
            mcblDoc = new CDocument();
        }

        /// <summary>
        /// Appends one child view model to the family for every ChildTable row with this family ID
        /// whose person can be loaded. Each child is fetched with GetExternalPersonByID while the
        /// child reader is still open, so several readers run on the same connection at once.
        /// </summary>
        private void AddChildrenToFamily(AssertedTargetModelVM family, long mrin)
        {
            // GetReaderForChildren returns null for an empty ID or when its query throws. In that
            // case the family keeps only the members it already has.
            var reader = (SQLiteDataReader)GetReaderForChildren(mrin.ToString());
            if (reader != null)
            {
                while (reader.Read())
                {
                    long child = TextUtils.ObjectToLong(reader["IDIR"]);
                    CPerson person = new CPerson() { LinkedID = child.ToString() };
                    // A child whose ID has no PersonTable row is skipped, because
                    // GetExternalPersonByID returns false when it reads no row.
                    if (GetExternalPersonByID(person))
                    {
                        bool addDelimit = false;
                        // The blurb joins the birth, marriage and death values and writes a ", "
                        // separator only after a part has already been written. Example: BirthYear
                        // "1850", an empty MarriageYear and DeathYear "1910" give "b: 1850, d:
                        // 1910"; with only a death it is just "d: 1910". Marriage values already
                        // joined with " | " by FillPersonMarriages appear as they were written.
                        StringBuilder blurb = new StringBuilder();
                        if (person.BirthYear.Length > 0)
                        {
                            blurb.Append(string.Format("b: {0}", person.BirthYear));
                            addDelimit = true;
                        }
                        if (person.MarriageYear.Length > 0)
                        {
                            if (addDelimit)
                            {
                                blurb.Append(", ");
                            }
                            blurb.Append(string.Format("m: {0}", person.MarriageYear));
                            addDelimit = true;
                        }
                        if (person.DeathYear.Length > 0)
                        {
                            if (addDelimit)
                            {
                                blurb.Append(", ");
                            }
                            blurb.Append(string.Format("d: {0}", person.DeathYear));
                        }

                        // Passes the child's PersonID as a string, the name parts, the numeric
                        // child ID, the blurb, the role text "Child" and the sex letter ("M", "F"
                        // or "?") set by GetExternalPersonByID.
                        AssertedTargetModelVM childATM = ATMHelpers.CreateFamilyMemberATM(person.PersonID.ToString(), person.Given, person.Surname,
                            person.Prefix, person.Suffix, child, "", blurb.ToString(), "Child", person.Sex, true);

                        family.SubGroups.Add(childATM);
                    }
                }
                reader.Close();
            }
        }
        /// <summary>
        /// Builds one family view model for each distinct family touching any of the given people.
        /// It first takes the families in which a person is a child, then those in which the person
        /// is father or mother. Each family gets parent members with a b/m/d blurb, then its
        /// children. The returned list is in discovery order, and a family reached from several
        /// people or from both passes appears only once.
        /// </summary>
        public override List<AssertedTargetModelVM> AddFamiliesToList(List<CPerson> people)
        {
            List<AssertedTargetModelVM> tempList = new List<AssertedTargetModelVM>();

            // Reused across iterations by the spouse pass. Each one is replaced before use
            // whenever its ID is positive, and its fields are read only under the same test, so an
            // earlier family's parent is not shown in a later family.
            CPerson parent1 = new CPerson();
            CPerson parent2 = new CPerson();
            // Maps each family ID to its index in tempList. It spans both passes and all people,
            // so a family first found as a child's family is not rebuilt when it turns up again as
            // a spouse's family. Example: siblings 4 and 5 who are both in family 12 produce the
            // single entry 12 -> 0.
            Dictionary<long, long> tempDict = new Dictionary<long, long>();
            foreach (CPerson subj in people)
            {
                // People without a LinkedID have no database row to look up, so they are skipped
                // entirely.
                if (!string.IsNullOrEmpty(subj.LinkedID))
                {
                    //Get families where person is the child of the subject
                    var reader = (SQLiteDataReader)GetReaderForParents(subj.LinkedID);
                    // A null reader means an empty ID or a query error that has already been
                    // reported. It skips only the child-family pass for this person; the spouse
                    // pass still runs.
                    if (reader != null)
                    {
                        while (reader.Read())
                        {
                            // IDMR is the FamilyID column under the alias that GetReaderForParents
                            // gives it.
                            long mrin = TextUtils.ObjectToLong(reader["IDMR"]);
                            if (!tempDict.ContainsKey(mrin))
                            {
                                long Husb = 0;
                                string sFath = "";
                                string sMoth = "";
                                long Wife = 0;
                                string gFath = null;
                                string gMoth = null;

                                // getMRdetails fills the parent IDs and name parts through its ref
                                // parameters and returns true when at least one parent ID is
                                // positive. Its query inner-joins NameTable for both parents. A
                                // family therefore yields a row only when both FatherID and
                                // MotherID have a primary name row; otherwise getMRdetails returns
                                // false and this family is not added.
                                if (getMRdetails(mrin, ref Husb, ref sFath, ref gFath, ref Wife, ref sMoth, ref gMoth))
                                {
                                    string fatherName = "";
                                    string motherName = "";
                                    var husbCP = new CPerson();
                                    // The display name is Prefix, Given, Surname and Suffix
                                    // separated by single spaces and trimmed at both ends.
                                    // Example: "", "John", "Smith", "" gives " John Smith ", which
                                    // trims to "John Smith". An empty middle part leaves a doubled
                                    // inner space, as in "Dr.  Smith".
                                    if (Husb > 0)
                                    {
                                        husbCP = new CPerson() { LinkedID = Husb.ToString() };
                                        // The return value is ignored here. If no row is found,
                                        // the person keeps the empty fields that
                                        // GetExternalPersonByID sets at its start.
                                        GetExternalPersonByID(husbCP);
                                        fatherName = string.Format("{0} {1} {2} {3}", husbCP.Prefix, husbCP.Given, husbCP.Surname, husbCP.Suffix).Trim();
                                    }
                                    var wifeCP = new CPerson();
                                    if (Wife > 0)
                                    {
                                        wifeCP = new CPerson() { LinkedID = Wife.ToString() };
                                        GetExternalPersonByID(wifeCP);
                                        motherName = string.Format("{0} {1} {2} {3}", wifeCP.Prefix, wifeCP.Given, wifeCP.Surname, wifeCP.Suffix).Trim();
                                    }
                                    // In this pass a parent with an ID of zero or less keeps an
                                    // empty display name, so the family label shows only the known
                                    // parent.
                                    AssertedTargetModelVM family = ATMHelpers.CreateFamilyATM(fatherName, motherName, mrin);
                                    // Families from this pass are flagged IsExisting, and so are
                                    // their parent members below.
                                    family.IsExisting = true;
                                    if (Husb > 0)
                                    {
                                        // Same blurb format as for children: only the parts that
                                        // are present, joined by ", ".
                                        bool addDelimit = false;
                                        StringBuilder blurb = new StringBuilder();
                                        if (husbCP.BirthYear.Length > 0)
                                        {
                                            blurb.Append(string.Format("b: {0}", husbCP.BirthYear));
                                            addDelimit = true;
                                        }
                                        if (husbCP.MarriageYear.Length > 0)
                                        {
                                            if (addDelimit)
                                            {
                                                blurb.Append(", ");
                                            }
                                            blurb.Append(string.Format("m: {0}", husbCP.MarriageYear));
                                            addDelimit = true;
                                        }
                                        if (husbCP.DeathYear.Length > 0)
                                        {
                                            if (addDelimit)
                                            {
                                                blurb.Append(", ");
                                            }
                                            blurb.Append(string.Format("d: {0}", husbCP.DeathYear));
                                        }

                                        // Husband member: his PersonID string, name parts, numeric
                                        // ID, blurb, role text "Parent" and sex letter.
                                        AssertedTargetModelVM husbATM = ATMHelpers.CreateFamilyMemberATM(husbCP.PersonID.ToString(), husbCP.Given, husbCP.Surname,
                                            husbCP.Prefix, husbCP.Suffix, Husb, "", blurb.ToString(), "Parent", husbCP.Sex, true);

                                        husbATM.IsExisting = true;
                                        family.SubGroups.Add(husbATM);
                                    }
                                    // The wife member is built the same way as the husband's and
                                    // is added after him.
                                    if (Wife > 0)
                                    {
                                        bool addDelimit = false;
                                        StringBuilder blurb = new StringBuilder();
                                        if (wifeCP.BirthYear.Length > 0)
                                        {
                                            blurb.Append(string.Format("b: {0}", wifeCP.BirthYear));
                                            addDelimit = true;
                                        }
                                        if (wifeCP.MarriageYear.Length > 0)
                                        {
                                            if (addDelimit)
                                            {
                                                blurb.Append(", ");
                                            }
                                            blurb.Append(string.Format("m: {0}", wifeCP.MarriageYear));
                                            addDelimit = true;
                                        }
                                        if (wifeCP.DeathYear.Length > 0)
                                        {
                                            if (addDelimit)
                                            {
                                                blurb.Append(", ");
                                            }
                                            blurb.Append(string.Format("d: {0}", wifeCP.DeathYear));
                                        }

                                        AssertedTargetModelVM wifeATM = ATMHelpers.CreateFamilyMemberATM(wifeCP.PersonID.ToString(), wifeCP.Given, wifeCP.Surname,
                                            wifeCP.Prefix, wifeCP.Suffix, Wife, "", blurb.ToString(), "Parent", wifeCP.Sex, true);
                                        wifeATM.IsExisting = true;
                                        family.SubGroups.Add(wifeATM);
                                    }
                                    // Children are added after both parents, so SubGroups lists
                                    // the parents first.
                                    AddChildrenToFamily(family, mrin);
                                    tempList.Add(family);
                                    // The family was just appended, so its index is the last
                                    // position in the list.
                                    int index = tempList.Count - 1;
                                    tempDict.Add(mrin, index);
                                }
                            }
                        }
                        // Closes the child-family reader before the same variable is reused for
                        // the spouse-family reader.
                        reader.Close();
                    }
                    // Second pass: families where the person is FatherID or MotherID. This query
                    // also inner-joins NameTable for both spouses, so a family whose other spouse
                    // has no primary name row is not returned.
                    reader = (SQLiteDataReader)GetReaderForMarriages(subj.LinkedID);
                    if (reader != null)
                    {
                        while (reader.Read())
                        {
                            long mrin = TextUtils.ObjectToLong(reader["IDMR"]);
                            // Families already built are skipped, whether they were found in
                            // either pass or for an earlier person in the list.
                            if (!tempDict.ContainsKey(mrin))
                            {
                                long Husb = TextUtils.ObjectToLong(reader["IDIRHusb"]);
                                long Wife = TextUtils.ObjectToLong(reader["IDIRWife"]);
                                string sFath = "";
                                string sMoth = "";
                                string fatherName = "";
                                string motherName = "";

                                // A zero or negative ID is shown as "Unknown". Formatting it with
                                // an empty second part and then trimming leaves exactly "Unknown".
                                if (Husb <= 0)
                                {
                                    sFath = "Unknown";
                                    fatherName = string.Format("{0} {1}", sFath, "").Trim();
                                }
                                else
                                {
                                    parent1 = new CPerson() { LinkedID = TextUtils.ObjectToString(Husb) };
                                    GetExternalPersonByID(parent1);
                                    // The surname and given name from the query row are read into
                                    // locals. The display name on the following lines is built
                                    // from the fields loaded into parent1.
                                    sFath = TextUtils.ObjectToString(reader["HusbSurname"]);
                                    string gFath = TextUtils.ObjectToString(reader["HusbGivenName"]);
                                    //Name order with Husband
                                    fatherName = string.Format("{0} {1} {2} {3}", parent1.Prefix, parent1.Given, parent1.Surname, parent1.Suffix).Trim();
                                }
                                if (Wife <= 0)
                                {
                                    sMoth = "Unknown";
                                    motherName = string.Format("{0} {1}", sMoth, "").Trim();
                                }
                                else
                                {
                                    parent2 = new CPerson() { LinkedID = TextUtils.ObjectToString(Wife) };
                                    GetExternalPersonByID(parent2);
                                    sMoth = TextUtils.ObjectToString(reader["WifeSurname"]);
                                    string gMoth = TextUtils.ObjectToString(reader["WifeGivenName"]);
                                    //Name order with Wife
                                    motherName = string.Format("{0} {1} {2} {3}", parent2.Prefix, parent2.Given, parent2.Surname, parent2.Suffix).Trim();
                                }
                                // Unlike the child pass, the label here reads "Unknown" for a
                                // parent whose ID is not positive.
                                AssertedTargetModelVM family = ATMHelpers.CreateFamilyATM(fatherName, motherName, mrin);
                                // Parent members are added only for positive IDs, so an "Unknown"
                                // side appears in the label but never as a member.
                                if (Husb > 0)
                                {
                                    bool addDelimit = false;
                                    StringBuilder blurb = new StringBuilder();
                                    if (parent1.BirthYear.Length > 0)
                                    {
                                        blurb.Append(string.Format("b: {0}", parent1.BirthYear));
                                        addDelimit = true;
                                    }
                                    if (parent1.MarriageYear.Length > 0)
                                    {
                                        if (addDelimit)
                                        {
                                            blurb.Append(", ");
                                        }
                                        blurb.Append(string.Format("m: {0}", parent1.MarriageYear));
                                        addDelimit = true;
                                    }
                                    if (parent1.DeathYear.Length > 0)
                                    {
                                        if (addDelimit)
                                        {
                                            blurb.Append(", ");
                                        }
                                        blurb.Append(string.Format("d: {0}", parent1.DeathYear));
                                    }

                                    AssertedTargetModelVM husbATM = ATMHelpers.CreateFamilyMemberATM(parent1.PersonID.ToString(), parent1.Given, parent1.Surname,
                                        parent1.Prefix, parent1.Suffix, Husb, "", blurb.ToString(), "Parent", parent1.Sex, true);

                                    husbATM.IsExisting = true;
                                    family.SubGroups.Add(husbATM);

                                }
                                if (Wife > 0)
                                {
                                    bool addDelimit = false;
                                    StringBuilder blurb = new StringBuilder();
                                    if (parent2.BirthYear.Length > 0)
                                    {
                                        blurb.Append(string.Format("b: {0}", parent2.BirthYear));
                                        addDelimit = true;
                                    }
                                    if (parent2.MarriageYear.Length > 0)
                                    {
                                        if (addDelimit)
                                        {
                                            blurb.Append(", ");
                                        }
                                        blurb.Append(string.Format("m: {0}", parent2.MarriageYear));
                                        addDelimit = true;
                                    }
                                    if (parent2.DeathYear.Length > 0)
                                    {
                                        if (addDelimit)
                                        {
                                            blurb.Append(", ");
                                        }
                                        blurb.Append(string.Format("d: {0}", parent2.DeathYear));
                                    }

                                    AssertedTargetModelVM wifeATM = ATMHelpers.CreateFamilyMemberATM(parent2.PersonID.ToString(), parent2.Given, parent2.Surname,
                                        parent2.Prefix, parent2.Suffix, Wife, "", blurb.ToString(), "Parent", parent2.Sex, true);
                                    wifeATM.IsExisting = true;
                                    family.SubGroups.Add(wifeATM);
                                }
                                // Same order as in the child pass: parents, then children, then
                                // the index entry.
                                AddChildrenToFamily(family, mrin);
                                tempList.Add(family);
                                int index = tempList.Count - 1;
                                tempDict.Add(mrin, index);
                            }
                        }
                        reader.Close();
                    }
                }
            }
            // Each family appears once, in the order it was first reached while walking the people
            // list.
            return tempList;
        }

        /// <summary>
        /// Strips these six tag pairs (&lt;i&gt;, &lt;b&gt;, &lt;u&gt;, &lt;sc&gt;, &lt;sup&gt;,
        /// &lt;sub&gt; and their closing tags) from a footnote template. FillSourceInfo calls it
        /// before field substitution because CleanUnusedOptions treats every angle bracket as an
        /// optional-group delimiter, and any tag left in place would be parsed as a group. Example:
        /// "&lt;i&gt;[Title]&lt;/i&gt;" becomes "[Title]". Tags with other names, attributes or a
        /// different letter case stay as they are.
        /// </summary>
        private string ClearFormatCodes(string s)
        {
            return s.Replace("<i>", "").Replace("</i>", "").Replace("<b>", "").Replace("</b>", "").Replace("<u>", "").Replace("</u>", "").
                     Replace("<sc>", "").Replace("</sc>", "").Replace("<sup>", "").Replace("</sup>", "").Replace("<sub>", "").Replace("</sub>", "");
        }

        /// <summary>
        /// Closes the connection to the rootsmagic file, if one is open.
        /// </summary>
        public override bool Close()
        {
            // Always reports success. Any problem while closing is shown to the user by
            // ConnectionClose rather than returned.
            ConnectionClose();
            return true;
        }

        /// <summary>
        /// Closes the connection if it is not already closed, clears every SQLite connection pool
        /// and disposes conMain. An exception is logged and shown to the user, not rethrown.
        /// </summary>
        public override void ConnectionClose()
        {
            try
            {
                if (conMain.State != ConnectionState.Closed)
                {
                    conMain.Close();
                }
                // ClearAllPools runs even when the connection was already closed, so pooled
                // handles to the file are released in every case.
                SQLiteConnection.ClearAllPools();
                conMain.Dispose();
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to close the RootsMagic file.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
        }

        /// <summary>
        /// Opens conMain with the given connection string and reports whether it is now open. An
        /// empty string returns false without touching the connection.
        /// </summary>
        private bool ConnectionOpen(string Connectionstring)
        {
            if (Connectionstring.Length == 0)
            {
                return false;
            }
            // In any state other than Closed, the connection string is left unchanged and the
            // result is true only for Open. A connection that is already open, even on another
            // file, is therefore reused as it is.
            if (conMain.State != ConnectionState.Closed)
            {
                return conMain.State == ConnectionState.Open;
            }
            conMain.ConnectionString = Connectionstring;
            try
            {
                // A failure is logged together with the connection string, shown in a dialog and
                // reported as false. The exception is not rethrown.
                conMain.Open();
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.Log(string.Format("Failed RootsMagic connection string: {0}", Connectionstring), ELogPriority.Error);
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to open a connection to the RootsMagic file.", "Contact Fenvalix Support", _exception.Message, true, null);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the connection's current state. If reading the state throws, the error is logged
        /// and shown and Broken is returned.
        /// </summary>
        public override ConnectionState ConnectionStateGet()
        {
            // Broken is the value returned when reading the state throws.
            ConnectionState _state = ConnectionState.Broken;
            try
            {
                _state = conMain.State;
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to get the connection status to the RootsMagic file.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            return _state;
        }

        /// <summary>
        /// Builds the connection string for the file: read-only access, normal locking, UTF-8 text
        /// (UTF16 off) and a 5-second connection timeout. Because the database is opened read-only,
        /// statements that write would fail on this connection.
        /// </summary>
        private string ConnectionString(string iFileDataBaseName)
        {
            SQLiteConnectionStringBuilder _connection = new SQLiteConnectionStringBuilder
            {
                UTF16 = false,
                ReadOnlyDatabase = true,
                Locking = LockingMode.Normal,
                ConnectionTimeout = 5,
                DataSource = iFileDataBaseName
            };
            return _connection.ConnectionString;
        }
        /// <summary>
        /// Forces GEDCOM 5.5.1 output and marks an export as running before handing the whole
        /// export to the base class. The mbDocumentExportInProgress flag also decides whether this
        /// class's error messages go to the export log or the import log.
        /// </summary>
        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            mbDocumentExportInProgress = true;
            // Normally use the base version, but if there are any differences in methods
            // for exporting information (for example, when the output is not a GEDCOM
            // source), then write a method here and do that.
            return base.ExportInformationData(SyncExport);
        }
        /// <summary>
        /// Ignores the ID and always returns -1, the "not found" value.
        /// </summary>
        public override long AdjustSubjectID(long id)
        {
            // Meaning "not found".
            return -1;
        }
        /// <summary>
        /// Ignores the repository ID and always returns -1.
        /// </summary>
        public override long AdjustRepositoryID(long idar)
        {
            // Meaning "not found".
            return -1;
        }
        /// <summary>
        /// Ignores the source ID and always returns -1.
        /// </summary>
        public override long AdjustSourceID(long idsr)
        {
            // Meaning "not found".
            return -1;
        }
        /// <summary>
        /// Zeroing every maximum cross-reference number and offset makes the base class recompute
        /// them for this export. UseObjectReferences is then turned on for the document that the
        /// base class builds.
        /// </summary>
        public override cGEDFile BuildExportDocument(CSyncExport SyncExport)
        {
            // Set these to 0 so that they will be recomputed.
            mMaxIndixref = 0;
            mMaxIndixrefOffset = 0;
            mMaxSOURxref = 0;
            mMaxSOURxrefOffset = 0;
            mMaxREPOxref = 0;
            mMaxREPOxrefOffset = 0;
            mMaxFAMxref = 0;
            mMaxFAMxrefOffset = 0;
            mMaxOBJExref = 0;
            mMaxOBJExrefOffset = 0;

            UseObjectReferences = true;
            return base.BuildExportDocument(SyncExport);
        }

        /// <summary>
        /// Sets the same GEDCOM 5.5.1 flag as the other export entry points, then runs the base
        /// export for one person.
        /// </summary>
        public override long ExportPerson(CPerson udtPerson, bool update = true)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            return base.ExportPerson(udtPerson, update);
        }

        /// <summary>
        /// Sets the 5.5.1 flag, then runs the base repository export.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            return base.ExportRepository(SyncExport);
        }
        /// <summary>
        /// Overload that passes the repository record by ref through to the base class after
        /// setting the 5.5.1 flag.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport, ref cGedcomRepositoryRecord REPO)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            return base.ExportRepository(SyncExport, ref REPO);
        }

        /// <summary>
        /// Sets the 5.5.1 flag, then runs the base source export.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            return base.ExportSource(SyncExport);
        }
        /// <summary>
        /// Overload that passes the source record by ref through to the base class after setting
        /// the 5.5.1 flag.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport, ref cGedcomSourceRecord SOUR)
        {
            // as of version 5.5.1.1, sending RootsMagic data is always sending gedcom version 5.5.1
            IncGedcom551 = true;
            return base.ExportSource(SyncExport, ref SOUR);
        }
        /// <summary>
        /// Runs the base export or update of one source, then sets its ExternalID to -1 whatever
        /// the base call returned. The base result is passed back unchanged.
        /// </summary>
        public override bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            // Determine if the IDAR needs updating (i.e. validating)
            bool result = base.ExportSelectedSource(udtSource, transferObj, mediaRecs);
            // Either way (export or update), set ExternalID to -1.
            udtSource.ExternalID = -1;

            return result;
        }
        /// <summary>
        /// Same pattern as for sources: the base result is returned, and the repository's IDAR is
        /// set to -1 in every case.
        /// </summary>
        public override bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs)
        {
            // Determine if the IDAR needs updating (i.e. validating)
            bool result = base.ExportSelectedRepository(udtRepos, transferObj, mediaRecs);
            // Either way (export or update), set IDAR to -1.
            udtRepos.IDAR = -1;

            return result;
        }

        /// <summary>
        /// Rebuilds the DataSet from scratch with three tables: tblPeople at index 0, tblSource at
        /// index 1 and tblRepos at index 2. Each table is loaded in its own try block, so a failure
        /// in one is logged and shown while the next section still runs. The tables are addressed
        /// by index below, so they must be added in this order.
        /// </summary>
        public override bool FillDTMgrDataSet()
        {
            // Clear out any previous data and close tables
            DataSet = new DataSet();
            // result is never set to false, so the method returns true every time; callers learn
            // of failures only through the dialogs.
            bool result = true;
            ClearLists();

            //Fill with People data into data Set
            try
            {
                SQLiteCommand cmdPeople;
                // For versions above RM7, PersonTable.Note is text and goes straight into Remarks.
                // Otherwise it is loaded into RemarksBlob and decoded below. The name, event,
                // marriage and ID columns start as empty strings and are filled in by the Fill
                // helpers.
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmdPeople = new SQLiteCommand("SELECT [PersonID] AS [PersonID], [PersonID] AS [LinkedID], [UniqueID], [Sex], '' AS [AlternatePersonID], '' AS [AltSurnames], " +
                        "[Note] AS [Remarks], '' AS [RemarksBlob], '' AS [Surname], " +
                        "'' AS [GivenT], '' AS [Given], '' AS [Prefix], '' AS [Suffix], '' AS [Alias], '' AS [Nickname], " +
                        "'' AS [MarriedNames], '' AS [BirthYear], '' AS [BirthLoc], '' AS [MarriageYear], '' AS [MarriageLoc]," +
                        "'' AS [MarriageSpouse], '' AS [DeathYear], '' AS [DeathLoc], '' AS [AFN], '' AS [RefNo], '' AS [FSID], [UniqueID] AS [UID], '' AS UpdtdDate " +
                        "FROM [PersonTable] ORDER BY [PersonID]", conMain);
                }
                else
                {
                    cmdPeople = new SQLiteCommand("SELECT [PersonID] AS [PersonID], [PersonID] AS [LinkedID], [UniqueID], [Sex], '' AS [AlternatePersonID], '' AS [AltSurnames], " +
                        "[Note] AS [RemarksBlob], '' AS [Remarks], '' AS [Surname], " +
                        "'' AS [GivenT], '' AS [Given], '' AS [Prefix], '' AS [Suffix], '' AS [Alias], '' AS [Nickname], " +
                        "'' AS [MarriedNames], '' AS [BirthYear], '' AS [BirthLoc], '' AS [MarriageYear], '' AS [MarriageLoc]," +
                        "'' AS [MarriageSpouse], '' AS [DeathYear], '' AS [DeathLoc], '' AS [AFN], '' AS [RefNo], '' AS [FSID], [UniqueID] AS [UID], '' AS UpdtdDate " +
                        "FROM [PersonTable] ORDER BY [PersonID]", conMain);
                }
                // The adapter creates columns from the query's aliases. Later code writes to
                // columns such as BirthYear and GivenT by these names, so the aliases must stay in
                // step with the helpers.
                SQLiteDataAdapter daPeople = new SQLiteDataAdapter(cmdPeople);
                // The table is added before Fill runs, so it sits at index 0 even if Fill throws.
                DataSet.Tables.Add(new DataTable());
                daPeople.Fill(DataSet.Tables[0]);
                // tblPeople is the name that FillEvents, FillNames, FillFSFTId and FillMarriages
                // look up.
                DataSet.Tables[0].TableName = "tblPeople";
                // With no people rows, none of the helpers that fill in the people columns run.
                if (DataSet.Tables.Count > 0 && DataSet.Tables[0].Rows.Count > 0)
                {
                    // Blob decoding happens only below RM8. A byte array is decoded as UTF-8 and
                    // then has its double quotes doubled by QuoteDoubler. A string value only has
                    // its quotes doubled. Anything else, such as DBNull, becomes an empty string.
                    if (rmVersion < (int)ERMVersion.RM8)
                    {
                        foreach (DataRow dr in DataSet.Tables[0].Rows)
                        {
                            SQLiteBlob remarks = null;
                            if (dr["RemarksBlob"].GetType() == typeof(byte[]))
                            {
                                remarks = new SQLiteBlob((byte[])dr["RemarksBlob"]);
                                dr["Remarks"] = TextUtils.QuoteDoubler(TextUtils.ObjectToString(GetStringFromBlob(remarks)));
                            }
                            else if (dr["RemarksBlob"].GetType() == typeof(string))
                            {
                                dr["Remarks"] = TextUtils.QuoteDoubler(dr["RemarksBlob"].ToString());
                            }
                            else
                            {
                                dr["Remarks"] = "";
                            }
                        }
                    }
                    // FillNames must run before FillMarriages, because FillMarriages reads the
                    // Given and Surname columns that FillNames writes to build spouse names and
                    // married names. Each helper ends with AcceptChanges on tblPeople.
                    FillEvents();       //Get birth and death event data for people list
                    FillNames();        //Get Primary name from name table
                    FillFSFTId();       //Get info in FamilySearch Table links
                    FillMarriages();    //Get marriage data for people list
                }
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to build the list of people in RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            //Fill with Source data into data Set
            try
            {
                // Loads every source together with its template's name, footnote pattern and field
                // definitions. The left join keeps sources whose TemplateID has no template row;
                // their template columns are null. The title, author, publisher, URL, bulk capture
                // and repository columns start empty or zero and are filled later by
                // FillSourceReposData and FillSourceInfo.
                SQLiteCommand cmdSource = new SQLiteCommand("SELECT [SourceTable].[SourceID], [SourceTable].[SourceID] AS [ExternalID], [SourceTable].[Name] AS [SourceName], "
                            + "[SourceTable].[Name] as [SourceLabel], '' AS [SourceTitle], '' AS [SourceAuthor], '' as [SrcPubl], [SourceTable].[Comments] as [SrcNote], [SourceTable].[RefNumber] as [FilingRef], 0 as [IDAR], "
                            + "[SourceTemplateTable].[Name] AS [Document Type], '' as [URL], '' AS [BulkCapture], 1 AS UseStandard, [SourceTable].[Fields], [SourceTable].[TemplateID], "
                            + "[SourceTemplateTable].[Footnote], [SourceTemplateTable].[FieldDefs], '' as SrcMPub, '' as SrcRollNum, '' as SrcCallNum, '' as [Repository Name], 0 as [TemplateCode], '' as [ArticleTitle], " +
                            "[SourceTable].[ActualText] " +
                            "FROM [SourceTable] " +
                            "LEFT JOIN [SourceTemplateTable] ON [SourceTable].[TemplateID] = [SourceTemplateTable].[TemplateID] " +
                            "ORDER BY [SourceTable].[SourceID]", conMain);
                SQLiteDataAdapter daSource = new SQLiteDataAdapter(cmdSource);
                DataSet.Tables.Add(new DataTable());
                // Index 1, because the people table was added first.
                daSource.Fill(DataSet.Tables[1]);
                DataSet.Tables[1].TableName = "tblSource";
                // SourceID becomes the primary key. Duplicate IDs would make this assignment throw
                // and land in the catch below.
                DataColumn[] key = new DataColumn[1];
                key[0] = DataSet.Tables[1].Columns["SourceID"];
                DataSet.Tables[1].PrimaryKey = key;
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to build the list of sources from RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
            }

            //Fill with Address/Repository data into data Set
            try
            {
                SQLiteDataAdapter daRepos;
                // Only rows with AddressType 1 are loaded as repositories. The notes follow the
                // same version split as people: above RM7 they go into AddrNotes as text,
                // otherwise into AddrBlob for decoding.
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    daRepos = new SQLiteDataAdapter(new SQLiteCommand("SELECT r.AddressID as IDAR , r.Name as AddrName, r.Street1 as Address1, r.Street2 as Address2, r.City as City, r.State as State, r.Zip as ZipCode, r.Country as Country, "
                            + "r.Phone1 as Phone1, r.Phone2 as Phone2, r.Email as Email, r.URL as HomePage, r.Note as AddrNotes, '' as AddrBlob FROM AddressTable r WHERE r.AddressType = 1 ORDER BY IDAR", conMain));
                }
                else
                {
                    daRepos = new SQLiteDataAdapter(new SQLiteCommand("SELECT r.AddressID as IDAR , r.Name as AddrName, r.Street1 as Address1, r.Street2 as Address2, r.City as City, r.State as State, r.Zip as ZipCode, r.Country as Country, "
                            + "r.Phone1 as Phone1, r.Phone2 as Phone2, r.Email as Email, r.URL as HomePage, r.Note as AddrBlob, '' as AddrNotes FROM AddressTable r WHERE r.AddressType = 1 ORDER BY IDAR", conMain));
                }
                DataSet.Tables.Add(new DataTable());
                daRepos.Fill(DataSet.Tables[2]);
                DataSet.Tables[2].TableName = "tblRepos";

                // IDAR, the AddressID under its alias, becomes the primary key.
                DataColumn[] key = new DataColumn[1];
                key[0] = DataSet.Tables[2].Columns["IDAR"];
                DataSet.Tables[2].PrimaryKey = key;
                // The add above succeeded, so there are at least three tables here.
                // FillSourceReposData therefore runs on this path whenever no exception came
                // before it.
                if (DataSet.Tables.Count > 2)
                {
                    if (DataSet.Tables[2].Rows.Count > 0)
                    {
                        if (rmVersion < (int)ERMVersion.RM8)
                        {
                            foreach (DataRow dr in DataSet.Tables[2].Rows)
                            {
                                SQLiteBlob addrblob = null;
                                // Decoded the same way as the people remarks: bytes through UTF-8
                                // with quotes doubled, a string with quotes doubled, anything else
                                // empty.
                                if (dr["AddrBlob"].GetType() == typeof(byte[]))
                                {
                                    addrblob = new SQLiteBlob((byte[])dr["AddrBlob"]);
                                    dr["AddrNotes"] = TextUtils.QuoteDoubler(TextUtils.ObjectToString(GetStringFromBlob(addrblob)));
                                }
                                else if (dr["AddrBlob"].GetType() == typeof(string))
                                {
                                    dr["AddrNotes"] = TextUtils.QuoteDoubler(dr["AddrBlob"].ToString());
                                }
                                else
                                {
                                    dr["AddrNotes"] = "";
                                }
                            }
                        }
                    }
                    // Copies each source's linked repository ID and repository name into tblSource
                    // of dsDataSet.
                    FillSourceReposData();   //Get address ID stored in source table and place it into dsDataset's source record
                }
                // Records the current maximum person, source and repository IDs. These calls are
                // skipped if anything earlier in this try block throws.
                SetINDIXREF();
                SetSOURXREF();
                SetREPOXREF();
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to build the list of repositories from RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
            }

            return result;
        }

        /// <summary>
        /// Writes birth date and place, death date and place, ancestral file number and reference
        /// number into the tblPeople rows from one query over all events of those four fact types.
        /// Each event type ID is looked up by name in FactTypeTable. A name that is not found gives
        /// -1, which matches no event.
        /// </summary>
        private void FillEvents()
        {
            // AltBirthCount stays 0 throughout, so the date test below reduces to requiring a
            // non-empty date.
            int AltBirthCount = 0;                  //Keep a marker for alternate birth events
            SQLiteBlob blob;

            //Preferred Birth Event
            long testEvt = GetEventType("Birth");   //Start query events for birth event type with birth event "selected" which seems to be primary.
            long deathEvt = GetEventType("Death");
            long AFNevt = GetEventType("Ancestral File Number");
            long REFevt = GetEventType("Reference No");
            string cmd;
            if (rmVersion > (int)ERMVersion.RM7)
            {
                // Sorting by owner type, owner ID, event type and IsPrimary descending groups each
                // person's events together and puts a primary event before the others of its type.
                cmd = string.Format("SELECT EventTable.EventType, EventTable.Date, EventTable.OwnerType, EventTable.OwnerID, EventTable.IsPrimary, EventTable.Details, PlaceTable.Name As Loc " +
                       "FROM EventTable LEFT JOIN PlaceTable ON EventTable.PlaceID = PlaceTable.PlaceID " +
                       "WHERE EventTable.EventType IN ({0},{1},{2},{3}) " +
                       "ORDER BY EventTable.OwnerType,EventTable.OwnerID, EventTable.EventType, EventTable.IsPrimary DESC",
                       testEvt, deathEvt, AFNevt, REFevt);
            }
            else
            {
                // For RM7 and below, Details is aliased DetailsBlob and read as a blob. An empty
                // Details column is added so both query shapes expose the same column names.
                cmd = string.Format("SELECT EventTable.EventType, EventTable.Date, EventTable.OwnerType, EventTable.OwnerID, EventTable.IsPrimary, EventTable.Details AS [DetailsBlob], " +
                           "'' AS [Details], PlaceTable.Name As Loc " +
                       "FROM EventTable LEFT JOIN PlaceTable ON EventTable.PlaceID = PlaceTable.PlaceID " +
                       "WHERE EventTable.EventType IN ({0},{1},{2},{3}) " +
                       "ORDER BY EventTable.OwnerType,EventTable.OwnerID, EventTable.EventType, EventTable.IsPrimary DESC",
                       testEvt, deathEvt, AFNevt, REFevt);
            }
            SQLiteCommand cmdEvent = new SQLiteCommand(cmd, conMain);
            SQLiteDataReader readEvt = cmdEvent.ExecuteReader();
            string fulldate = string.Empty;
            DataTable dtPeople = DataSet.Tables["tblPeople"];
            // LinkedID becomes the primary key of tblPeople before the row lookups below. This
            // also rejects duplicate LinkedIDs.
            dtPeople.PrimaryKey = new DataColumn[] { dtPeople.Columns["LinkedID"] };
            while (readEvt.Read())
            {
                // The raw date code is trimmed before the "." test and before conversion.
                fulldate = readEvt["Date"].ToString().Trim();
                int evType = TextUtils.ObjectToInt(readEvt["EventType"]);
                // The non-short-circuit & evaluates both sides. A row is dropped here only when
                // its date is exactly "." and its type is birth or death; for other types a "."
                // date passes this test.
                if (!(string.Compare(fulldate, ".", false) == 0 & (evType == testEvt || evType == deathEvt)))
                {
                    // AFN and reference-number rows pass whatever their date is; other rows need a
                    // non-empty date. Example: a birth with an empty date is ignored, while a
                    // reference number with no date is kept and its Details written.
                    if (evType == AFNevt | evType == REFevt | (AltBirthCount != 0 || !string.IsNullOrEmpty(fulldate)))
                    {
                        // RMDate converts the stored date code to display text. For AFN and
                        // reference rows the converted date is computed but never written.
                        RMDate convdate = new RMDate(fulldate, true);
                        fulldate = convdate.FormatedDate;
                        int ownervalue = TextUtils.ObjectToInt(readEvt["OwnerType"]);
                        long ownerkey = TextUtils.ObjectToLong(readEvt["OwnerID"]);
                        // Rows are matched by LinkedID, which holds the PersonID, against the
                        // event's OwnerID.
                        DataRow[] dr = dtPeople.Select("LinkedID = " + ownerkey.ToString());
                        for (int ctr = 0; ctr < dr.Length; ctr++)
                        {
                            DataRow SingleRow = dr[ctr];
                            // Every matching event overwrites the column. When a person has
                            // several events of one type, the value from the last row in the query
                            // order is the one that remains.
                            if (evType == testEvt)
                            {
                                SingleRow["BirthYear"] = fulldate;
                                SingleRow["BirthLoc"] = TextUtils.ObjectToString(readEvt["Loc"]);
                            }
                            else if (evType == deathEvt)
                            {
                                SingleRow["DeathYear"] = fulldate;
                                SingleRow["DeathLoc"] = TextUtils.ObjectToString(readEvt["Loc"]);
                            }
                            else if (evType == AFNevt)
                            {
                                // Text Details are trimmed. In the blob branch, a null blob leaves
                                // the column as it was.
                                if (rmVersion > (int)ERMVersion.RM7)
                                {
                                    if (readEvt["Details"] != null)
                                    {
                                        SingleRow["AFN"] = readEvt["Details"].ToString().Trim();
                                    }
                                }
                                else
                                {
                                    blob = readEvt.GetSQLiteBlob("DetailsBlob");
                                    if (blob != null)
                                    {
                                        SingleRow["AFN"] = GetStringFromBlob(blob).Trim();
                                    }
                                }
                            }
                            else if (evType == REFevt)
                            {
                                if (rmVersion > (int)ERMVersion.RM7)
                                {
                                    if (readEvt["Details"] != null)
                                    {
                                        SingleRow["RefNo"] = readEvt["Details"].ToString().Trim();
                                    }
                                }
                                else
                                {
                                    blob = readEvt.GetSQLiteBlob("DetailsBlob");
                                    if (blob != null)
                                    {
                                        SingleRow["RefNo"] = GetStringFromBlob(blob).Trim();
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // AcceptChanges commits the edits so the rows are no longer marked as modified.
            dtPeople.AcceptChanges();
        }

        /// <summary>
        /// Copies linked person IDs into the FSID column. Above RM7 they come from
        /// FamilySearchTable, for RM7 from LinkTable rows with extSystem 1, and for lower versions
        /// nothing is read. Only LinkType 0 rows are used.
        /// </summary>
        private void FillFSFTId()
        {
            SQLiteDataReader readLinks = null;
            string fsIDColName;
            if (rmVersion > (int)ERMVersion.RM7)
            {
                readLinks = new SQLiteCommand("SELECT [rmID], [fsID] FROM [FamilySearchTable] WHERE [LinkType] = 0", conMain).ExecuteReader();
                fsIDColName = "fsID";
            }
            else if (rmVersion == (int)ERMVersion.RM7)
            {
                readLinks = new SQLiteCommand("SELECT [rmID], [extID] FROM [LinkTable] WHERE (([extSystem] = 1) AND ([LinkType] = 0))", conMain).ExecuteReader();
                fsIDColName = "extID";
            }
            else
            {
                // Below RM7 no reader is created, so the loop is skipped and FSID keeps its empty
                // string.
                fsIDColName = "";
            }
            DataTable dtPeople = DataSet.Tables["tblPeople"];
            if (readLinks != null)
            {
                while (readLinks.Read())
                {
                    long key = TextUtils.ObjectToLong(readLinks["rmID"]);
                    // When a person has several links, the last row read wins.
                    string fsID = readLinks[fsIDColName].ToString().Trim();
                    DataRow[] dr = dtPeople.Select("LinkedID = " + key.ToString());
                    for (int ctr = 0; ctr < dr.Length; ctr++)
                    {
                        dr[ctr]["FSID"] = fsID;
                    }
                }
            }
            dtPeople.AcceptChanges();
        }

        /// <summary>
        /// Builds MarriageYear, MarriageLoc, MarriageSpouse and MarriedNames for both spouses from
        /// every Marriage event owned by a family (OwnerType 1), in SortDate order. Repeat
        /// marriages are appended with " | ". It relies on FillNames having already filled Given
        /// and Surname, since spouse names and married names come from those columns.
        /// </summary>
        private void FillMarriages()
        {
            //Fill data for Husbands first.
            long mrEvt = GetEventType("Marriage");  //Start query for marital event type
            // The inner join to FamilyTable supplies FatherID and MotherID for each family event.
            // The left join to PlaceTable keeps events that have no place.
            SQLiteDataReader readEvtH = new SQLiteCommand(string.Format("SELECT [EventTable].[EventType], [EventTable].[Date], [EventTable].[OwnerType], [EventTable].[OwnerID], [EventTable].[SortDate], [FamilyTable].[FamilyID], [FamilyTable].[FatherID], [FamilyTable].[MotherID], PlaceTable.Name AS EvtLoc FROM ([EventTable] INNER JOIN [FamilyTable] ON [EventTable].[OwnerID] = [FamilyTable].[FamilyID]) LEFT JOIN PlaceTable ON EventTable.PlaceID = PlaceTable.PlaceID  WHERE [EventTable].[OwnerType] = 1 AND [EventTable].[EventType] = {0} ORDER BY [EventTable].[SortDate]", mrEvt), conMain).ExecuteReader();
            DataTable dtPeople = DataSet.Tables["tblPeople"];
            string husbLast = "";
            string husbFullName = "";
            string wifeFullName = "";
            // Example: a man married twice, with events sorting 1900 then 1920, ends with
            // MarriageYear "1900 | 1920" after date formatting. His MarriageSpouse then lists both
            // wives' names in the same order.
            while (readEvtH.Read())
            {
                string fulldate;
                fulldate = readEvtH["Date"].ToString().Trim();
                // A date of exactly "." skips the event for both spouses.
                if (string.Compare(fulldate, ".", false) == 0)
                    continue;
                RMDate convdate = new RMDate(fulldate, true);
                fulldate = convdate.FormatedDate;

                long evType = TextUtils.ObjectToLong(readEvtH["EventType"]);
                // These are reset for each event, so names from an earlier family do not carry
                // over when this family's father or mother has no row.
                husbLast = "";
                husbFullName = "";
                wifeFullName = "";
                // A FatherID of 0, or an ID not present in tblPeople, matches no rows. drOtherSide
                // then stays null and the husband name strings stay empty.
                long ownervalue = TextUtils.ObjectToLong(readEvtH["FatherID"]);  //Get the father's ID
                DataRow[] drH = dtPeople.Select("LinkedID = " + ownervalue.ToString());                //Get the row(s) related to this Husband record from Marriage Event
                string stbuilder;
                DataRow drOtherSide = null;
                for (int ctr = 0; ctr < drH.Length; ctr++)
                {
                    drOtherSide = drH[ctr];
                    // Existing values are kept, and the new date and place are appended after " |
                    // ".
                    stbuilder = drOtherSide["MarriageYear"].ToString();                             //Get previous data if any
                    string placeDetails = drOtherSide["MarriageLoc"].ToString();           //Get previous place data if any
                    // The husband's surname and full name are kept for the wife's MarriedNames and
                    // MarriageSpouse below.
                    husbLast = drOtherSide["Surname"].ToString();                          //Keep the husband's last name if spouse provided but no married name listed
                    husbFullName = string.Format("{0} {1}", TextUtils.ObjectToString(drOtherSide["Given"]), TextUtils.ObjectToString(drOtherSide["Surname"])).Trim();
                    // Always true here, because the query already filters on the Marriage type.
                    if (evType == mrEvt)
                    {
                        if (string.Compare(stbuilder, string.Empty, false) != 0)
                            drOtherSide["MarriageYear"] = stbuilder + " | " + fulldate;
                        else
                            drOtherSide["MarriageYear"] = fulldate;
                        // The place follows the same append rule as the date.
                        if (string.Compare(placeDetails, string.Empty, false) != 0)
                            drOtherSide["MarriageLoc"] = placeDetails + " | " + TextUtils.ObjectToString(readEvtH["EvtLoc"]);
                        else
                            drOtherSide["MarriageLoc"] = TextUtils.ObjectToString(readEvtH["EvtLoc"]);
                    }
                }

                // The wife side is looked up by LinkedID in the same way.
                ownervalue = TextUtils.ObjectToLong(readEvtH["MotherID"]);
                DataRow[] drW = dtPeople.Select("LinkedID = " + ownervalue.ToString());   //Get the row(s) related to this Wife record from Marriage Event
                DataRow drWFamily = null;
                string spouseName;
                for (int ctr = 0; ctr < drW.Length; ctr++)
                {
                    drWFamily = drW[ctr];
                    stbuilder = TextUtils.ObjectToString(drWFamily["MarriageYear"]);
                    string placeDetails = TextUtils.ObjectToString(drWFamily["MarriageLoc"]);
                    // Names of this wife's earlier spouses, already joined with " | ".
                    spouseName = TextUtils.ObjectToString(drWFamily["MarriageSpouse"]);   //Get previous spouse data if any
                    if (evType == mrEvt)
                    {
                        if (string.Compare(stbuilder, string.Empty, false) != 0)
                            drWFamily["MarriageYear"] = stbuilder + " | " + fulldate;
                        else
                            drWFamily["MarriageYear"] = fulldate;
                        if (string.Compare(placeDetails, string.Empty, false) != 0)
                            drWFamily["MarriageLoc"] = placeDetails + " | " + TextUtils.ObjectToString(readEvtH["EvtLoc"]);
                        else
                            drWFamily["MarriageLoc"] = TextUtils.ObjectToString(readEvtH["EvtLoc"]);
                        // Set the Wife's marriage spouse field (name of wife's husband
                        if (string.Compare(spouseName, string.Empty, false) != 0)
                            drWFamily["MarriageSpouse"] = spouseName + " | " + husbFullName;
                        else
                            drWFamily["MarriageSpouse"] = husbFullName;
                        // Set the marriedname field for the wife
                        string mn = drWFamily["MarriedNames"].ToString();
                        // wifeFullName is taken from the last matching wife row and is used
                        // afterwards for the husband's MarriageSpouse.
                        wifeFullName = string.Format("{0} {1}", TextUtils.ObjectToString(drWFamily["Given"]), TextUtils.ObjectToString(drWFamily["Surname"])).Trim();
                        // MarriedNames gets the husband's surname once: it is set when the column
                        // is empty, and otherwise appended only if not already contained. Example:
                        // "Smith", then a second husband "Jones", gives "Smith | Jones"; a third
                        // husband named Smith leaves it unchanged.
                        if (string.Compare(mn, string.Empty, false) == 0)
                            drWFamily["MarriedNames"] = husbLast;
                        else if (!mn.Contains(husbLast))    // check for the existance of the name, if it exists, don't add it again
                            drWFamily["MarriedNames"] = mn + " | " + husbLast;
                    }
                }
                // Set the husband's marriage spouse field (name of husband's wife);
                if (drOtherSide != null)
                {
                    // The husband's spouse list is updated after the wife loop so it can use
                    // wifeFullName. That name is empty when the mother had no row.
                    spouseName = TextUtils.ObjectToString(drOtherSide["MarriageSpouse"]);
                    if (!string.IsNullOrEmpty(spouseName))
                        drOtherSide["MarriageSpouse"] = spouseName + " | " + wifeFullName;
                    else
                        drOtherSide["MarriageSpouse"] = wifeFullName;
                }
            }
            // Commits all marriage edits at once.
            dtPeople.AcceptChanges();
        }
        /// <summary>
        /// Copies each person's primary name (IsPrimary 1 and NameType 0) into tblPeople: surname,
        /// given name, prefix, suffix, nickname, and GivenT, which combines prefix, given name and
        /// suffix. Rows are read in NameID order, so when a person has several such names the one
        /// with the highest NameID wins.
        /// </summary>
        private void FillNames()
        {
            //Get only Primary names.
            SQLiteDataReader readNames = new SQLiteCommand("SELECT [NameTable].[NameID], [NameTable].[OwnerID], [NameTable].[Surname], [NameTable].[Given], [NameTable].[Prefix], [NameTable].[Suffix], [NameTable].[Nickname], [NameTable].[IsPrimary] FROM [NameTable] WHERE ([NameTable].[IsPrimary] = 1 AND [NameTable].[NameType] = 0) ORDER BY [NameTable].[NameID]", conMain).ExecuteReader();
            // Reads all primary names in one pass rather than querying once per person.
            DataTable dtPeople = DataSet.Tables["tblPeople"];
            while (readNames.Read())
            {
                // Get basic data from relevant fields.
                long ownervalue = TextUtils.ObjectToLong(readNames["OwnerID"]);
                // Only the surname is trimmed; the other parts are stored exactly as read.
                string surname = readNames["Surname"].ToString().Trim();
                string given = readNames["Given"].ToString();
                string suffix = readNames["Suffix"].ToString();
                string prefix = readNames["Prefix"].ToString();
                string nickname = readNames["Nickname"].ToString();

                // Rows are found by LinkedID using the name's OwnerID.
                DataRow[] dr = dtPeople.Select("LinkedID = " + ownervalue.ToString());      //Get the row(s) related to this Individual record from Name table
                for (int ctr = 0; ctr < dr.Length; ctr++)
                {
                    DataRow SingleRow = dr[ctr];
                    // GivenT puts the prefix before the given name and ", suffix" after it, then
                    // trims. Example: "Dr.", "John", "Jr." gives "Dr. John, Jr."; with no prefix
                    // or suffix it is just the given name.
                    string givenT = string.IsNullOrEmpty(prefix) ? given : prefix + " " + given;
                    givenT = string.IsNullOrEmpty(suffix) ? givenT : givenT + ", " + suffix;
                    givenT = givenT.Trim();
                    SingleRow["GivenT"] = givenT;                                                // Temp given name
                    SingleRow["Surname"] = surname;                                              // Last name
                    SingleRow["Given"] = given;
                    SingleRow["Suffix"] = suffix;
                    SingleRow["Prefix"] = prefix;
                    SingleRow["Nickname"] = nickname;
                }
            }
            dtPeople.AcceptChanges();
        }

        /// <summary>
        /// Fills birth, death, AFN and reference number for one person. It uses the same fact-type
        /// lookup and filtering as FillEvents, but binds the owner ID as a parameter and writes the
        /// values onto the CPerson. The person is passed by ref, but only its fields are assigned.
        /// </summary>
        private void FillPersonEvents(ref CPerson person)
        {
            int AltBirthCount = 0;                  //Keep a marker for alternate birth events
            SQLiteBlob blob;

            //Preferred Birth Event
            long testEvt = GetEventType("Birth");   //Start query events for birth event type with birth event "selected" which seems to be primary.
            //Preferred Death Event
            long deathEvt = GetEventType("Death");
            long AFNevt = GetEventType("Ancestral File Number");
            long REFevt = GetEventType("Reference No");

            // Unlike FillEvents, Details keeps its own column name in every version. For RM7 and
            // below it is read as a blob under that name.
            SQLiteCommand cmdEvents = new SQLiteCommand(string.Format("SELECT [EventTable].[EventType], [EventTable].[Date], [EventTable].[OwnerType], [EventTable].[OwnerID], [EventTable].[IsPrimary], [EventTable].[Details], PlaceTable.Name As Loc " +
                    " FROM EventTable LEFT JOIN PlaceTable ON EventTable.PlaceID = PlaceTable.PlaceID WHERE ((([EventTable].[EventType] IN ({0},{1},{2},{3})) AND ([EventTable].[OwnerID] = :OwnerID)))" +
                   " ORDER BY [EventTable].[OwnerType], [EventTable].[OwnerID], [EventTable].[EventType], [EventTable].[IsPrimary] DESC", testEvt, deathEvt, AFNevt, REFevt), conMain);
            // The person's LinkedID is bound as the OwnerID parameter.
            cmdEvents.Parameters.Add(new SQLiteParameter("OwnerID", person.LinkedID));
            SQLiteDataReader readEvt = cmdEvents.ExecuteReader();
            string fulldate = string.Empty;
            string location = string.Empty;
            while (readEvt.Read())
            {
                fulldate = readEvt["Date"].ToString().Trim();
                location = readEvt["Loc"].ToString().Trim();
                int evType = TextUtils.ObjectToInt(readEvt["EventType"]);
                // Same test as FillEvents: skip birth or death rows whose date is ".", then
                // require a non-empty date unless the row is an AFN or reference number.
                if (!(string.Compare(fulldate, ".", false) == 0 & (evType == testEvt || evType == deathEvt)))
                {
                    if (evType == AFNevt | evType == REFevt | (AltBirthCount != 0 || !string.IsNullOrEmpty(fulldate)))
                    {
                        // RMDate turns the stored date code into display text before it is
                        // assigned.
                        RMDate convdate = new RMDate(fulldate, true);
                        fulldate = convdate.FormatedDate;
                        int ownervalue = TextUtils.ObjectToInt(readEvt["OwnerType"]);
                        // Later rows of the same type overwrite earlier ones, so the last row in
                        // the query order wins.
                        if (evType == testEvt)
                        {
                            person.BirthYear = fulldate;
                            person.BirthLoc = location;
                        }
                        else if (evType == deathEvt)
                        {
                            person.DeathYear = fulldate;
                            person.DeathLoc = location;
                        }
                        else if (evType == AFNevt)
                        {
                            if (rmVersion > (int)ERMVersion.RM7)
                            {
                                if (readEvt["Details"] != null)
                                {
                                    person.AFN = readEvt["Details"].ToString().Trim();
                                }
                            }
                            else
                            {
                                blob = readEvt.GetSQLiteBlob("Details");
                                if (blob != null)
                                {
                                    person.AFN = GetStringFromBlob(blob).Trim();
                                }
                            }
                        }
                        else if (evType == REFevt)
                        {
                            if (rmVersion > (int)ERMVersion.RM7)
                            {
                                if (readEvt["Details"] != null)
                                {
                                    person.RefNo = readEvt["Details"].ToString().Trim();
                                }
                            }
                            else
                            {
                                blob = readEvt.GetSQLiteBlob("Details");
                                if (blob != null)
                                {
                                    person.RefNo = GetStringFromBlob(blob).Trim();
                                }
                            }
                        }
                        else
                        {
                            // Reached only for a type that none of the branches handle, and the IN
                            // filter in the query excludes such types.
                            continue;
                        }
                    }
                    fulldate = string.Empty;
                }
            }
            // Closes the reader so that the next per-person query starts without it.
            readEvt.Close();
        }

        /// <summary>
        /// Reads the linked ID for one person: from FamilySearchTable above RM7, otherwise from
        /// LinkTable with extSystem 1. When several links exist, the last one read is kept. With
        /// none, FSID keeps the value it already had.
        /// </summary>
        private void FillPersonFSFTId(ref CPerson person)
        {
            SQLiteCommand cmdLinks;
            SQLiteDataReader readLinks;
            string fsIDColName;
            if (rmVersion > (int)ERMVersion.RM7)
            {
                cmdLinks = new SQLiteCommand("SELECT [rmID], [fsID] FROM [FamilySearchTable] WHERE (([LinkType] = 0) AND ([rmID] = :rmID))", conMain);
                fsIDColName = "fsID";
            }
            else
            {
                cmdLinks = new SQLiteCommand("SELECT [rmID], [extID] FROM [LinkTable] WHERE (([extSystem] = 1) AND ([LinkType] = 0) AND ([rmID] = :rmID))", conMain);
                fsIDColName = "extID";
            }
            // The person's LinkedID is bound as the rmID parameter.
            cmdLinks.Parameters.Add(new SQLiteParameter("rmID", person.LinkedID));
            readLinks = cmdLinks.ExecuteReader();
            while (readLinks.Read())
            {
                person.FSID = readLinks[fsIDColName].ToString().Trim();
            }
            readLinks.Close();
        }

        /// <summary>
        /// Builds MarriageYear for one person from the events of families where the person is
        /// father or mother, in SortDate order. The SQL returns every event of those families; the
        /// loop keeps only Marriage events owned by a family. Dates are joined with " | ".
        /// </summary>
        private void FillPersonMarriages(ref CPerson person)
        {
            long mrEvt = GetEventType("Marriage");  //Start query for marital event type
            SQLiteCommand cmdMarriages = new SQLiteCommand("SELECT [EventTable].[EventType], [EventTable].[Date], [EventTable].[OwnerType], " +
                "[EventTable].[OwnerID], [EventTable].[SortDate], [FamilyTable].[FamilyID], [FamilyTable].[FatherID], [FamilyTable].[MotherID] " +
                "FROM [FamilyTable] INNER JOIN [EventTable] ON [FamilyTable].[FamilyID] = [EventTable].[OwnerID] " +
                "WHERE (([FamilyTable].[FatherID] = :PersonID) OR ([FamilyTable].[MotherID] = :PersonID)) " +
                "ORDER BY [EventTable].[SortDate]", conMain);
            cmdMarriages.Parameters.Add(new SQLiteParameter("PersonID", person.LinkedID));
            SQLiteDataReader readEvt = cmdMarriages.ExecuteReader();
            while (readEvt.Read())
            {
                string fulldate;
                fulldate = readEvt["Date"].ToString().Trim();
                // Dates of exactly "." are skipped before formatting.
                if (string.Compare(fulldate, ".", false) == 0)
                    continue;
                RMDate convdate = new RMDate(fulldate, true);
                fulldate = convdate.FormatedDate;

                long evType = TextUtils.ObjectToLong(readEvt["EventType"]);
                long owner = TextUtils.ObjectToLong(readEvt["OwnerType"]);
                //No need to process if the eventtype is not what we're looking for.
                if (!(evType == mrEvt & owner == (int)ERMOwnerType.Family))
                    continue;
                // IDs are compared as strings, so LinkedID must hold the plain decimal PersonID,
                // as GetExternalPersonByID sets it. Example: LinkedID "42" matches FatherID 42,
                // which is rendered as "42".
                if (person.LinkedID == TextUtils.ObjectToLong(readEvt["FatherID"]).ToString())
                {
                    if (string.Compare(person.MarriageYear, string.Empty, false) != 0)
                        person.MarriageYear = person.MarriageYear + " | " + fulldate;
                    else
                        person.MarriageYear = fulldate;
                }
                if (person.LinkedID == TextUtils.ObjectToLong(readEvt["MotherID"]).ToString())
                {
                    if (string.Compare(person.MarriageYear, string.Empty, false) != 0)
                        person.MarriageYear = person.MarriageYear + " | " + fulldate;
                    else
                        person.MarriageYear = fulldate;
                }
            }
            // Closes the reader before the caller continues with other queries.
            readEvt.Close();
        }

        /// <summary>
        /// Sets the person's name parts from the primary name rows. If several match, the last in
        /// NameID order wins. With no row, the name fields keep their previous values.
        /// </summary>
        private void FillPersonNames(ref CPerson person)
        {
            //Get only Primary names.
            SQLiteCommand cmdNames = new SQLiteCommand("SELECT [NameTable].[NameID], [NameTable].[OwnerID], [NameTable].[Surname], [NameTable].[Given], [NameTable].[Prefix], " +
                                                                         "[NameTable].[Suffix], [NameTable].[Nickname], [NameTable].[IsPrimary] " +
                                                                         "FROM [NameTable] WHERE (([NameTable].[IsPrimary] = 1 AND [NameTable].[NameType] = 0) AND ([NameTable].[OwnerID] = :OwnerID)) " +
                                                                         "ORDER BY [NameTable].[NameID]", conMain);
            // The person's LinkedID is bound as the OwnerID parameter.
            cmdNames.Parameters.Add(new SQLiteParameter("OwnerID", person.LinkedID));
            SQLiteDataReader readNames = cmdNames.ExecuteReader();
            while (readNames.Read())
            {
                // Get basic data from relevant fields.
                person.Surname = readNames["Surname"].ToString().Trim();
                person.Given = readNames["Given"].ToString();
                person.Suffix = readNames["Suffix"].ToString();
                person.Prefix = readNames["Prefix"].ToString();
                person.NickName = readNames["Nickname"].ToString() ?? string.Empty;

            }
            readNames.Close();
        }

        /// <summary>
        /// For each row of tblSource in dsDataSet, looks up the linked repository through
        /// AddressLinkTable. When a repository is linked, its ID and name are stored in the row.
        /// Each edited row is committed at once.
        /// </summary>
        private void FillSourceReposData()
        {
            try
            {
                if (dsDataSet != null)
                {
                    if (dsDataSet.Tables.Count > 0)
                    {
                        DataTable dt = dsDataSet.Tables["tblSource"];
                        foreach (DataRow dr in dt.Rows)
                        {
                            // SourceID is unboxed straight to long, so the column must hold Int64
                            // values. Any other type makes the cast throw, and the catch below
                            // then ends the whole loop.
                            long tReposID = GetRepositoryIDBySrcID((long)dr["SourceID"]);
                            if (tReposID > 0)
                            {
                                dr.BeginEdit();
                                dr["IDAR"] = tReposID;
                                // GetRepositoryByID runs one more query for each linked source to
                                // fetch the repository name.
                                dr["Repository Name"] = GetRepositoryByID(tReposID).AddrName;
                                dr.EndEdit();
                                dr.AcceptChanges();
                            }
                        }
                    }
                }
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to place repository info in source records.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
        }

        /// <summary>
        /// After the base class fills the common fields, this adds the article title and the actual
        /// text columns and copies tPublisher into Publisher.
        /// </summary>
        public override void FillSourceFromRow(CSource source, DataRow srcRow)
        {
            base.FillSourceFromRow(source, srcRow);

            source.ArticleTitle = TextUtils.ObjectToString(srcRow["ArticleTitle"]);
            source.SrcText = TextUtils.ObjectToString(srcRow["ActualText"]);
            source.Publisher = source.tPublisher;
        }

        /// <summary>
        /// Reads the fields information from the source, getting specific
        /// details and composing a useful citation string for use in the citation
        /// display of the app.
        /// </summary>
        /// <param name="udtSource">The local source object being processed.</param>
        /// <returns>No return value.</returns>
        private void FillSourceInfo(CSource udtSource)
        {
            // A null source is logged and otherwise ignored.
            if(udtSource == null)
            {
                LogUtil.Log("RMDataAccess.FillSourceInfo was given a null udtSource.", ELogPriority.Error);
                return;
            }
            // ExternalID is the SourceID in this file. It selects the tblSource row and the
            // repository link below.
            long srcID = udtSource.ExternalID;
            // Field names mapped to their values. It stays empty unless the Fields XML is parsed.
            Dictionary<string, string> tagValue = new Dictionary<string, string>();
            // Read as much of the source as possible, capturing key information such as journal title, volume number, etc.
            if (DataSet != null)
            {
                // Needs at least the people and source tables. The source row must be unique;
                // otherwise only a warning is logged and parsing is skipped, though the repository
                // and bulk-capture steps after this block still run.
                if (DataSet.Tables.Count > 1)
                {
                    // The ID is formatted as a quoted literal in a DataTable filter expression.
                    DataRow[] rows = DataSet.Tables["tblSource"].Select(string.Format("SourceID = '{0}'", srcID));
                    if (rows == null || rows.Length == 0)
                    {
                        LogUtil.XLog(string.Format("Source ID {0} missing from source table.", srcID), ELogPriority.Warning);
                    }
                    else if (rows.Length > 1)
                    {
                        LogUtil.XLog(string.Format("Multiple records for source ID {0} exist in source table.", srcID), ELogPriority.Warning);
                    }
                    else
                    {
                        // Declared outside the try so the catch can log the XML that failed to
                        // parse.
                        string sFields = "";
                        try
                        {
                            // Runs exactly once, since only a single-row result reaches this
                            // point.
                            for (int ctr = 0; ctr < rows.Length; ctr++)
                            {
                                DataRow SingleRow = rows[ctr];

                                // Fields is expected to be a byte array. Any other value makes the
                                // cast throw; the catch logs the error and shows a dialog.
                                var fieldabl = new SQLiteBlob((byte[])SingleRow["Fields"]);
                                sFields = GetStringFromBlob(fieldabl);
                                if (string.IsNullOrEmpty(sFields))
                                {
                                    LogUtil.XLog(string.Format("Fields blob item in source ID {0} was empty.", srcID), ELogPriority.Warning);
                                }
                                else
                                {
                                    //Strip off leading characters if there's a leading xml version definition
                                    int start = sFields.IndexOf("<Root>");
                                    // Text before <Root>, such as an XML declaration, is removed.
                                    if (start > -1)
                                    {
                                        sFields = sFields.Remove(0, start);
                                    }
                                    //  Strip off trailing characters if there are any after the end of the fields data element
                                    start = sFields.IndexOf("</Root>");
                                    // Anything after "</Root>" (7 characters) is cut off. Example:
                                    // with "</Root>" starting at index 100 in a 120-character
                                    // string, the first 107 characters are kept.
                                    if (start > -1 & sFields.Length > start + 7)
                                    {
                                        sFields = sFields.Remove(start + 7, (sFields.Length - start - 7));
                                    }
                                    // TemplateID 0 is treated as an untyped source here, matching
                                    // the count in GetCountUntypedSources.
                                    long citationType = TextUtils.ObjectToLong(SingleRow["TemplateID"]);
                                    string sFootnote = TextUtils.ObjectToString(SingleRow["Footnote"]);
                                    string sBibFootnote = string.Empty;     // Used to save creation of a field if Biblography exists, similar for short footnote
                                    // GetFieldHash turns the <Field><Name/><Value/></Field> list
                                    // into a name-to-value map. A repeated name makes its Add
                                    // throw, which ends processing in the catch.
                                    tagValue = GetFieldHash(sFields);

                                    //If the footnote def field exists and is not null, use it for the footnote.
                                    if (tagValue.ContainsKey("Footnote"))
                                    {
                                        // Fallback order for the free-form text: the Footnote
                                        // field, then Bibliography, then ShortFootnote. Each is
                                        // taken only when the earlier ones are empty or absent.
                                        sBibFootnote = tagValue["Footnote"];
                                        if (string.IsNullOrEmpty(sBibFootnote))
                                            sBibFootnote = string.Empty;
                                    }
                                    //If not, see if there's a Bibliography or ShortFootnote field and use it if found.
                                    if (string.IsNullOrEmpty(sBibFootnote) && tagValue.ContainsKey("Bibliography"))
                                    {
                                        sBibFootnote = tagValue["Bibliography"];
                                        if (string.IsNullOrEmpty(sBibFootnote))
                                            sBibFootnote = string.Empty;
                                    }
                                    if (string.IsNullOrEmpty(sBibFootnote) && tagValue.ContainsKey("ShortFootnote"))
                                    {
                                        sBibFootnote = tagValue["ShortFootnote"];
                                        if (string.IsNullOrEmpty(sBibFootnote))
                                            sBibFootnote = string.Empty;
                                    }

                                    // Template path: fill the template's footnote pattern with the
                                    // field values and derive the title, author and other fields
                                    // from well-known field names. The free-form text collected
                                    // above is used only when TemplateID is 0.
                                    if (citationType != 0)    //Valid template type (#='Elements'), or revert to Bibliography/ShortFootnote available
                                    {
                                        //Check to be sure no HTML tags are in the footnote.  Tags found are read and cleared.
                                        sFootnote = ClearFormatCodes(sFootnote);
                                        //Process footnote w/ field value
                                        string key, value;
                                        // Each field value replaces its [Name] or [Name:option]
                                        // placeholders. Empty values are skipped, so their
                                        // placeholders remain for CleanUnusedOptions to remove
                                        // together with any optional group that holds them.
                                        foreach (KeyValuePair<string, string> kvpEntry in tagValue)
                                        {
                                            key = kvpEntry.Key;
                                            value = kvpEntry.Value;
                                            FillSrcFields(value, key, ref sFootnote);
                                        }

                                        // Guards the cleanup step below against a null footnote.
                                        if (string.IsNullOrEmpty(sFootnote))
                                            sFootnote = string.Empty;
                                        //Strip characters that only have meaning if they're next to a field with actual data instead of a blank field on the input page.
                                        udtSource.BulkCapture = CleanUnusedOptions(sFootnote); //Remove tags and unused characters, then move into the field for the capture window.
                                        // The URL is reset here so that one left from earlier data
                                        // is not kept.
                                        udtSource.URL = string.Empty;   //Default only - overridden if the URL exists

                                        //Put the key values into appropriate locations for viewing/reference after importing and linking to a person.
                                        //Look for VERY specific fields to "know" how to move/interpret data.
                                        if (tagValue.ContainsKey("Title"))      //Books have their titles in the footnote
                                        {
                                            // The title comes from the first matching field in
                                            // this order: Title (plus SubTitle and CivilDivision),
                                            // Journal, PeriodicalTitle (with ArticleTitle),
                                            // WebsiteTitle, Cemetery (with Location in
                                            // parentheses), CensusID (with Jurisdiction,
                                            // CivilDivision and Schedule), Church_Author,
                                            // PubTitle. Example: Title "History" with SubTitle
                                            // "Vol. Two" gives "History: Vol. Two".
                                            udtSource.SourceTitle = tagValue["Title"];
                                            if (tagValue.ContainsKey("SubTitle"))
                                                udtSource.SourceTitle += ": " + tagValue["SubTitle"];
                                            if (tagValue.ContainsKey("CivilDivision"))
                                                udtSource.SourceTitle += ", " + tagValue["CivilDivision"];
                                        }
                                        else if (tagValue.ContainsKey("Journal"))
                                        {
                                            // This method has not set SourceTitle in this branch,
                                            // so ArticleTitle receives whatever title the source
                                            // already had.
                                            udtSource.ArticleTitle = udtSource.SourceTitle; //Move title into article title as it was likely an article in a Journal
                                            udtSource.SourceTitle = tagValue["Journal"];
                                        }
                                        else if (tagValue.ContainsKey("PeriodicalTitle"))
                                        {
                                            udtSource.SourceTitle = tagValue["PeriodicalTitle"];
                                            if (tagValue.ContainsKey("ArticleTitle"))
                                                udtSource.ArticleTitle = tagValue["ArticleTitle"];
                                        }
                                        else if (tagValue.ContainsKey("WebsiteTitle"))
                                            udtSource.SourceTitle = tagValue["WebsiteTitle"];
                                        else if (tagValue.ContainsKey("Cemetery"))
                                        {
                                            udtSource.SourceTitle = tagValue["Cemetery"];
                                            if (tagValue.ContainsKey("Location"))
                                                udtSource.SourceTitle += " (" + tagValue["Location"] + ")";
                                        }
                                        else if (tagValue.ContainsKey("CensusID"))
                                        {
                                            udtSource.SourceTitle = tagValue["CensusID"];
                                            if (tagValue.ContainsKey("Jurisdiction"))
                                                udtSource.SourceTitle += ", " + tagValue["Jurisdiction"];
                                            if (tagValue.ContainsKey("CivilDivision"))
                                                udtSource.SourceTitle += ", " + tagValue["CivilDivision"];
                                            if (tagValue.ContainsKey("Schedule"))
                                                udtSource.SourceTitle += ", " + tagValue["Schedule"];
                                        }
                                        else if (tagValue.ContainsKey("Church_Author"))
                                        {
                                            udtSource.SourceTitle = tagValue["Church_Author"];
                                        }
                                        else if (tagValue.ContainsKey("PubTitle"))
                                        {
                                            udtSource.SourceTitle = tagValue["PubTitle"];
                                        }
                                        // A URL field replaces the empty default set above.
                                        if (tagValue.ContainsKey("URL"))
                                            udtSource.URL = tagValue["URL"];

                                        string tempField = "";
                                        // The author comes from the first present field among
                                        // Author, Compiler, Creator and Writer. An empty or absent
                                        // value leaves tAuthor empty.
                                        if (tagValue.ContainsKey("Author"))
                                            tempField = tagValue["Author"];
                                        else if (tagValue.ContainsKey("Compiler"))
                                            tempField = tagValue["Compiler"];
                                        else if (tagValue.ContainsKey("Creator"))
                                            tempField = tagValue["Creator"];
                                        else if (tagValue.ContainsKey("Writer"))
                                            tempField = tagValue["Writer"];
                                        udtSource.tAuthor = "";
                                        if (string.Compare(tempField, string.Empty, false) != 0)
                                            udtSource.tAuthor = tempField;
                                        if (tagValue.ContainsKey("Edition"))
                                            udtSource.EditionNumber = tagValue["Edition"];
                                        if (tagValue.ContainsKey("Volume"))
                                            udtSource.VolumeNumber = tagValue["Volume"];
                                        if (tagValue.ContainsKey("Volumes"))
                                            udtSource.NumberOfVolumes = tagValue["Volumes"];
                                        if (tagValue.ContainsKey("Name"))
                                            udtSource.PersonName = tagValue["Name"];
                                        if (tagValue.ContainsKey("CertificateNo"))
                                            udtSource.CertificateNumber = tagValue["CertificateNo"];
                                        // FilmNo wins over FilmID when both exist.
                                        if (tagValue.ContainsKey("FilmNo"))
                                            udtSource.SrcRollNum = tagValue["FilmNo"];
                                        else if (tagValue.ContainsKey("FilmID"))
                                            udtSource.SrcRollNum = tagValue["FilmID"];
                                        // The publisher is written to both properties, so
                                        // FillSourceFromRow's later copy gives the same value.
                                        if (tagValue.ContainsKey("Publisher"))
                                        {
                                            udtSource.tPublisher = tagValue["Publisher"];
                                            udtSource.Publisher = tagValue["Publisher"];
                                        }

                                        // The template code is chosen from keywords in the
                                        // upper-cased document type, checked in this order: BOOK
                                        // (REGISTER if it also contains CHURCH or COURT), CENSUS
                                        // or DIRECTORY, CERTIFICATE, NEWS or OBITUARY, JOURNAL or
                                        // MAGAZINE or ARTICLE, WEBSITE or ONLINE or ON-LINE,
                                        // otherwise DOCUMENT. Example: "Church Record Book" gives
                                        // REGISTER.
                                        tempField = udtSource.SrcType.ToUpper();
                                        if (tempField.Contains("BOOK"))
                                        {
                                            if (tempField.Contains("CHURCH") || tempField.Contains("COURT"))
                                                udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_REGISTER;
                                            else
                                                udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_BOOK;
                                        }
                                        else if (tempField.Contains("CENSUS") || udtSource.SrcType.ToUpper().Contains("DIRECTORY"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_REGISTER;
                                        }
                                        else if (tempField.Contains("CERTIFICATE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_CERTIFICATE;
                                        }
                                        else if (tempField.Contains("NEWS") || tempField.Contains("OBITUARY"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_NEWSPAPER;
                                        }
                                        else if (tempField.Contains("JOURNAL") || tempField.Contains("MAGAZINE") || tempField.Contains("ARTICLE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_JOURNAL;
                                        }
                                        else if (tempField.Contains("WEBSITE") || tempField.Contains("ONLINE") || tempField.Contains("ON-LINE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_WEBSITE;
                                        }
                                        else
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_DOCUMENT;                 // Put to bulk capture window.
                                    }
                                    else if (!string.IsNullOrEmpty(sBibFootnote))
                                    {
                                        // Free-form path: the fallback text becomes the bulk
                                        // capture, and the template code is chosen from keywords
                                        // in that text, defaulting to DOCUMENT. Unlike the
                                        // template path, BOOK always maps to BOOK here, and
                                        // OBITUARY and ARTICLE are not checked.
                                        udtSource.BulkCapture = sBibFootnote;
                                        udtSource.URL = string.Empty;   //Default only - overridden if the URL exists.
                                        udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_DOCUMENT;            // Default to Bulk Capture window 
                                        string tempField = udtSource.BulkCapture.ToUpper();
                                        if (tempField.Contains("BOOK"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_BOOK;
                                        }
                                        else if (tempField.Contains("CENSUS") || tempField.Contains("DIRECTORY"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_REGISTER;
                                        }
                                        else if (tempField.Contains("CERTIFICATE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_CERTIFICATE;
                                        }
                                        else if (tempField.Contains("JOURNAL") || udtSource.BulkCapture.ToUpper().Contains("MAGAZINE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_JOURNAL;
                                        }
                                        else if (tempField.Contains("NEWS"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_NEWSPAPER;
                                        }
                                        else if (tempField.Contains("WEBSITE") || tempField.Contains("ONLINE") || tempField.Contains("ON-LINE"))
                                        {
                                            udtSource.TemplateCode = Constants.SOURCE_TEMPLATE_WEBSITE;
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception _exception)
                        {
                            // A parse failure is logged with the raw XML and shown to the user.
                            // The source keeps whatever fields were set before the error.
                            Fenvalix.Common.LogUtil.LogException(_exception);
                            LogUtil.Log(string.Format("XML fields: {0}", sFields), ELogPriority.Error);
                            _dialogService.ShowExceptionMessage(string.Format("An error occurred while attempting to read imported source ID: {0}.", srcID.ToString()), "Contact Fenvalix Support", _exception, true, null);
                        }
                    }
                }
            }
            //If the Repository for this source was set above, move the ID onto it
            udtSource.IDAR = GetRepositoryIDBySrcID(srcID);
            // The repository link is read again in every case, so IDAR reflects AddressLinkTable
            // even when parsing was skipped. Only a positive ID loads the repository name.
            if (udtSource.IDAR > 0)
            {
                //Get Repository and display.
                udtSource.tRepository = GetRepositoryByID(udtSource.IDAR).AddrName;
            }
            //Copy Source info to the bulk capture - the capture window input will separate fields appropriately.
            StringBuilder stb = new StringBuilder(udtSource.BulkCapture ?? string.Empty);
            // The source notes and then the actual text are appended to the bulk capture, each
            // starting on its own line when text is already there. Example: "A" plus the note "B"
            // gives "A", a line break, "B" and a final line break.
            if (!string.IsNullOrEmpty(udtSource.SrcNote))
            {
                if (stb.Length > 0)
                {
                    stb.AppendLine();
                }
                stb.AppendLine(udtSource.SrcNote);
            }
            if (!string.IsNullOrEmpty(udtSource.SrcText))
            {
                if (stb.Length > 0)
                {
                    stb.AppendLine();
                }
                stb.AppendLine(udtSource.SrcText);
            }
            udtSource.BulkCapture = stb.ToString();

            //Move all changes into the primary dataset for this data access object.
            try
            {
                StringBuilder _stb = new StringBuilder(15000);
                if (dsDataSet != null)
                {
                    if (dsDataSet.Tables.Count > 0)
                    {
                        // The results are written back to the tblSource row in dsDataSet whose
                        // ExternalID matches. Only the first match is updated; with no match, the
                        // values remain only on the source object.
                        DataRow[] Data = dsDataSet.Tables["tblSource"].Select(string.Format("ExternalID = '{0}'", srcID.ToString()));
                        if (Data.Length > 0)
                        {
                            DataRow dr = Data[0];
                            dr.BeginEdit();
                            // An empty title falls back to the source label.
                            dr["SourceTitle"] = string.IsNullOrEmpty(udtSource.SourceTitle) ? udtSource.SourceLabel : udtSource.SourceTitle;
                            dr["SourceAuthor"] = string.IsNullOrEmpty(udtSource.tAuthor) ? "" : udtSource.tAuthor;
                            dr["ArticleTitle"] = string.IsNullOrEmpty(udtSource.ArticleTitle) ? "" : udtSource.ArticleTitle;
                            dr["SrcPubl"] = string.IsNullOrEmpty(udtSource.tPublisher) ? "" : udtSource.tPublisher;
                            dr["SrcMPub"] = string.IsNullOrEmpty(udtSource.SrcMPub) ? "" : udtSource.SrcMPub;
                            dr["SrcRollNum"] = string.IsNullOrEmpty(udtSource.SrcRollNum) ? "" : udtSource.SrcRollNum;
                            dr["SrcCallNum"] = string.IsNullOrEmpty(udtSource.SrcCallNum) ? "" : udtSource.SrcCallNum;
                            dr["URL"] = string.IsNullOrEmpty(udtSource.URL) ? "" : udtSource.URL;
                            dr["BulkCapture"] = string.IsNullOrEmpty(udtSource.BulkCapture) ? "" : udtSource.BulkCapture;
                            dr["Document Type"] = string.IsNullOrEmpty(udtSource.SrcType) ? "" : udtSource.SrcType;
                            // UseStandard is stored as 1 or 0.
                            dr["UseStandard"] = udtSource.UseStandard ? 1 : 0;
                            dr["IDAR"] = udtSource.IDAR;
                            dr["Repository Name"] = string.IsNullOrEmpty(udtSource.tRepository) ? "" : udtSource.tRepository;
                            dr["TemplateCode"] = udtSource.TemplateCode;
                            dr.EndEdit();
                            // Commits the row so it is no longer marked as modified.
                            dr.AcceptChanges();
                        }
                    }
                }
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to process an imported source.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
        }

        /// <summary>
        /// Replaces every placeholder for one field in the footnote with its value. Placeholders
        /// look like [Name] or [Name:option]. The options are removed first; if a removed option
        /// contains :lower or :upper (checked without regard to case), the value is changed to that
        /// case. An empty value returns at once and leaves the placeholders in place. Example: the
        /// value "The Book" for Title turns "[Title:Lower], [Author]" into "the book, [Author]".
        /// </summary>
        private void FillSrcFields(string s, string strDef, ref string sFootnote)
        {
            if (string.IsNullOrEmpty(s))
            {
                return;
            }
            bool lower = false;
            bool upper = false;

            // Run through the footnote, processing any case options encountered for this field.
            strDef = string.Format("[{0}:", strDef);
            // Each pass finds the next "[Name:" that still carries options. Removing the options
            // turns it into "[Name]", so the loop ends once none are left.
            for (int istart = sFootnote.IndexOf(strDef); istart >= 0; istart = sFootnote.IndexOf(strDef))
            {
                // istart moves to the colon and iend to the closing bracket. The text between
                // them, such as ":Lower", is what gets removed.
                istart = sFootnote.IndexOf(":", istart);
                int iend = sFootnote.IndexOf("]", istart);
                if (iend > 0)
                {
                    string foo = sFootnote.Substring(istart, (iend - istart));
                    // The flags are overwritten for each placeholder, so the options of the last
                    // placeholder processed decide the case for every occurrence.
                    lower = foo.ToLower().IndexOf(":lower") >= 0;
                    upper = foo.ToLower().IndexOf(":upper") >= 0;
                    sFootnote = sFootnote.Remove(istart, (iend - istart));
                }
            }
            // "[Name:" becomes "[Name]" for the final replacement of all occurrences.
            strDef = strDef.Replace(":", "]");
            if (lower)
                s = s.ToLower();
            else if (upper)
                s = s.ToUpper();
            // Replaces every remaining "[Name]" in one call.
            sFootnote = sFootnote.Replace(strDef, s);
        }

        /// <summary>
        /// Resolves the text inside one optional group &lt;...&gt; of a footnote template. With "|"
        /// alternatives: a leading ? empties the first alternative, ! empties all but the first,
        /// and #, % and @ are dropped. Then any alternative that still holds an unreplaced
        /// [placeholder] is emptied, and the first non-empty one is returned. Without "|", the
        /// whole text is kept unless it still contains a placeholder. A "/" before "[" marks a
        /// literal bracket and is removed.
        /// </summary>
        private string CleanOptionalField(string subTemplate)
        {
            int iBracket;
            string _subTemplate = subTemplate;
            bool Substitute = false;
            bool Omit = false;
            if (subTemplate.IndexOf("|") >= 0)
            {
                // Only the first character is examined as an operator. " and $ stay in the text,
                // and any other character is kept as the start of the first alternative.
                char op = subTemplate[0];
                switch (op)
                {
                    case '?':
                        Substitute = true;
                        subTemplate = subTemplate.Remove(0, 1);
                        break;
                    case '!':
                        Omit = true;
                        subTemplate = subTemplate.Remove(0, 1);
                        break;
                    case '#':
                        subTemplate = subTemplate.Remove(0, 1);
                        break;
                    case '%':
                        subTemplate = subTemplate.Remove(0, 1);
                        break;
                    case '@':
                        subTemplate = subTemplate.Remove(0, 1);
                        break;
                    case '"':
                        break;
                    case '$':
                        break;
                }//End switch
                char[] delimiter = { '|' };
                // Empty alternatives are dropped by the split, so positions shift. Example: "a||b"
                // yields two values, "a" and "b".
                string[] vals = subTemplate.Split(delimiter, StringSplitOptions.RemoveEmptyEntries);

                for (int i = 0; i < vals.Length; i++)
                {
                    // After ?, the first alternative is blanked so the next non-empty one is used.
                    // After !, everything past the first alternative is blanked.
                    if (Substitute && i == 0)               //Remove the text value so the substitute can be made.
                        vals[i] = string.Empty;
                    else if (Omit && i > 0)                  //Remove these items
                        vals[i] = string.Empty;
                    else
                    {
                        iBracket = vals[i].IndexOf("[");
                        // When a slash is present, any [ not preceded by / counts as an unreplaced
                        // placeholder and empties the alternative. Alternatives that survive lose
                        // all their slashes. Example: "p. /[12/]" becomes "p. [12]".
                        if (vals[i].IndexOf("/") >= 0)
                        {
                            char[] chars = vals[i].ToCharArray();
                            for (int ctr = 0; ctr < chars.Length; ctr++)
                            {
                                if (chars[ctr] == '[')
                                {
                                    if ((ctr > 0 && chars[ctr - 1] != '/') || ctr == 0)
                                    {
                                        vals[i] = string.Empty;      //No stranded 'standard' brackets allowed.
                                        break;
                                    }
                                }
                            }
                            vals[i] = vals[i].Replace("/", "");
                        }
                        else if (iBracket >= 0)
                        {
                            // Without slashes, any [ means a placeholder was left unfilled, so the
                            // alternative is dropped.
                            vals[i] = string.Empty;
                        }
                    }
                }//End for

                //Reassemble the vals into the substitute for return value.
                StringBuilder sb = new StringBuilder();
                // Only the first non-empty alternative is returned. Example: "!12|more" returns
                // "12", "?12|none" returns "none" and "[Page]|none" returns "none".
                foreach (string s in vals)
                {
                    if (!string.IsNullOrEmpty(s))
                    {
                        sb.Append(s);
                        break;                  //Found first valid value, so leave
                    }
                }
                _subTemplate = sb.ToString();
            }
            else
            {
                // The same placeholder test is applied to the whole text when there are no
                // alternatives. Example: ", 3" is kept as it is, while ", [Volume]" becomes empty.
                iBracket = subTemplate.IndexOf("[");
                if (subTemplate.IndexOf("/") >= 0)
                {
                    char[] chars = subTemplate.ToCharArray();
                    for (int ctr = 0; ctr < chars.Length; ctr++)
                    {
                        if (chars[ctr] == '[')
                        {
                            if ((ctr > 0 && chars[ctr - 1] != '/') || ctr == 0)
                            {
                                subTemplate = string.Empty;      //No stranded 'standard' brackets allowed.
                                break;
                            }
                        }
                    }
                    _subTemplate = subTemplate.Replace("/", "");
                }
                else if (iBracket >= 0)
                {
                    _subTemplate = string.Empty;
                }
            }
            // An empty return tells CleanUnusedOptions to drop the whole group.
            return _subTemplate;
        }

        /// <summary>
        /// Resolves the optional groups in a filled footnote from the innermost outward, replacing
        /// each &lt;...&gt; with what CleanOptionalField returns. It then deletes every [..]
        /// placeholder still left. Example: after substitution, "Smith, &lt;X&gt;&lt; ([Year])&gt;"
        /// becomes "Smith, X", because the second group still holds an unfilled placeholder. Empty
        /// or null input returns an empty string.
        /// </summary>
        private string CleanUnusedOptions(string sFootnote)
        {
            int ctr = 0;
            if (string.IsNullOrEmpty(sFootnote))
            {
                return string.Empty;
            }
            int iend;
            // carray records the positions of '<' already pushed as nested openers, so they are
            // not pushed twice.
            List<int> carray = new List<int>();
            // bstack holds the positions of open '<' characters. The top is the innermost group
            // currently being resolved.
            Stack<int> bstack = new Stack<int>();
            // Starts at the first '<'. With none, ctr is -1 and the else branch ends the loop.
            ctr = sFootnote.IndexOf("<", ctr);
            while (ctr < sFootnote.Length)
            {
                if (ctr >= 0)
                {
                    bstack.Push(ctr);
                    // iend is the first '>' after the outer '<'. Every '<' before it is an inner
                    // opener and gets pushed, so the last one pushed is the innermost group, which
                    // closes at that '>'.
                    iend = sFootnote.IndexOf(">", ctr);
                    while ((bstack.Count > 0) && (iend > 0))
                    {
                        ctr = sFootnote.IndexOf("<", ctr + 1);    //Not trapping start for brackets, but the open bracket on every record is returned (presumably it saves time starting with it)
                        if (!carray.Contains(ctr))
                        {
                            while (ctr >= 0 && ctr < iend)
                            {
                                carray.Add(ctr);
                                bstack.Push(ctr);
                                ctr = sFootnote.IndexOf("<", ctr + 1);
                            }
                        }
                        // Pops the innermost opener and passes the text between it and iend to
                        // CleanOptionalField. The whole <...>, brackets included, is then replaced
                        // with the result, or with nothing.
                        ctr = bstack.Pop();
                        string _sub = sFootnote.Substring(ctr + 1, (iend - ctr - 1));
                        string fix = CleanOptionalField(_sub);
                        sFootnote = sFootnote.Remove(ctr, (iend - ctr + 1));
                        if (!string.IsNullOrEmpty(fix))
                            sFootnote = sFootnote.Insert(ctr, fix);
                        // Continues with the enclosing group. Its closing '>' is searched for
                        // again from its own start, because the string has just changed length.
                        if (bstack.Count > 0)
                        {
                            ctr = bstack.Peek();
                            iend = sFootnote.IndexOf(">", ctr);
                        }
                    }
                    // With no closing '>', the rest of the text cannot form a group. ctr is set to
                    // 99999 so the while test fails for any footnote shorter than that.
                    if (iend <= 0)
                    {
                        ctr = 99999;
                    }
                    else
                    {
                        // Searches for the next group from the position of the one just resolved.
                        // A result of -1 ends the loop through the else branch below.
                        ctr = sFootnote.IndexOf("<", ctr); //Goes to top of the loop, but breaks out as the condition is now met.
                    }
                }
                else
                {
                    ctr = 99999;
                }//End if ctr >= 0
            }// End while
            // Process Standard Field Options that didn't merit processing inside optional fields
            int istart = sFootnote.IndexOf("[");
            // Any [..] left is a placeholder with no value and is removed with its brackets. An
            // unmatched "[" stops the loop and stays in the text.
            while (istart >= 0)
            {
                int iLen = sFootnote.IndexOf("]", istart);
                if (iLen > 0)
                {
                    sFootnote = sFootnote.Remove(istart, iLen - istart + 1);
                }
                else
                {
                    break;
                }
                istart = sFootnote.IndexOf("[");
            }
            return sFootnote;
        }

        /// <summary>
        /// Counts the sources whose TemplateID is 0, passing 0 through a 4-byte integer parameter.
        /// </summary>
        private int GetCountUntypedSources()
        {
            SQLiteCommand cmdCount = new SQLiteCommand("SELECT COUNT(*) FROM [SourceTable] WHERE [SourceTable].[TemplateID]=:IDST", conMain);
            SQLiteDataReader readCount = null;
            var param = cmdCount.Parameters.Add("IDST", SQLiteType.Int, 4);
            param.Value = 0;
            readCount = cmdCount.ExecuteReader();
            int iCount = 0;
            // COUNT(*) always returns one row, so iCount stays 0 only when that count is 0.
            if (readCount.Read())
            {
                iCount = readCount.GetInt32(0);
            }
            return iCount;
        }

        /// <summary>
        /// Always returns an empty string; no database version string is reported.
        /// </summary>
        public override string GetDBVersion()
        {
            return string.Empty;
        }

        /// <summary>
        /// Returns the long integer value for the event type identified by the string passed in strEvent.
        /// </summary>
        /// <param name="strEvent">A string representing a valid event type for RootsMagic.
        /// Standard types are: Birth, Death, etc.  Custom types are: Ancestral File Number.
        /// </param>
        /// <returns>A long integer for the key field into the RootsMagic EventTypeTable.</returns>
        private long GetEventType(string strEvent)
        {
            // Scans every FactTypeTable row in ID order and returns the first whose Name equals
            // the trimmed argument, compared case-sensitively. Each call reads the whole table
            // again, so FillEvents and FillPersonEvents each run four scans per call.
            SQLiteCommand cmd = new SQLiteCommand("SELECT [FactTypeTable].[FactTypeID], [FactTypeTable].[Name] FROM [FactTypeTable] ORDER BY [FactTypeTable].[FactTypeID]", conMain);
            SQLiteDataReader readEvt = cmd.ExecuteReader();
            // -1 is returned when no name matches, and it matches no event ID in the callers' IN
            // filters.
            long evtValue = -1;
            while (readEvt.Read())
            {
                if (string.Compare(readEvt["Name"].ToString(), strEvent.Trim(), false) == 0)
                {
                    evtValue = TextUtils.ObjectToLong(readEvt["FactTypeId"]);
                    break;
                }
            }
            return evtValue;
        }

        /// <summary>
        /// Loads one person from PersonTable, by UniqueID if the CPerson has one and otherwise by
        /// LinkedID. It then fills in names, linked IDs, events and marriages. All output fields
        /// are reset first, and PersonID is set to -1 and not changed afterwards. Returns true only
        /// when a PersonTable row was read.
        /// </summary>
        public override bool GetExternalPersonByID(CPerson person)
        {
            bool bResult = false;

            // Resetting first stops values from an earlier lookup on a reused CPerson from
            // surviving a miss.
            person.Given = "";
            person.Surname = "";
            person.BirthYear = "";
            person.DeathYear = "";
            person.MarriageYear = "";
            person.MarriedNames = "";
            person.BirthLoc = "";
            person.DeathLoc = "";
            person.Sex = string.Empty;                //The user hasn't made a decision on sex
            person.Prefix = "";
            person.Suffix = "";
            person.NickName = "";
            person.AFN = "";
            person.RefNo = "";
            person.FSID = "";
            person.UID = "";
            person.IsLiving = true;
            person.PersonID = -1;

            //Build sql string to get the person from the file
            try
            {

                SQLiteCommand cmdPerson;
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    // The WHERE clause is completed below with either UniqueID or PersonID, bound
                    // as a parameter. Above RM7 the note is read as Remarks; otherwise as
                    // RemarksBlob.
                    cmdPerson = new SQLiteCommand("SELECT [PersonID], [UniqueID], [Sex], [Note] AS [Remarks] FROM [PersonTable] WHERE [PersonTable].", conMain);
                }
                else
                {
                    cmdPerson = new SQLiteCommand("SELECT [PersonID], [UniqueID], [Sex], [Note] AS [RemarksBlob], '' AS [Remarks] FROM [PersonTable] WHERE [PersonTable].", conMain);
                }
                if (!string.IsNullOrEmpty(person.UniqueID))
                {
                    // Example result: "... WHERE [PersonTable].UniqueID = :UniqueID ORDER BY
                    // [PersonID]".
                    cmdPerson.CommandText = string.Format("{0}{1} :UniqueID ORDER BY [PersonID]", cmdPerson.CommandText, "UniqueID =");
                    cmdPerson.Parameters.Add(new SQLiteParameter("UniqueID", person.UniqueID));
                }
                else
                {
                    cmdPerson.CommandText = string.Format("{0}{1} :PersonID ORDER BY [PersonID]", cmdPerson.CommandText, "PersonID =");
                    cmdPerson.Parameters.Add(new SQLiteParameter("PersonID", person.LinkedID));
                }
                SQLiteDataReader readPerson = cmdPerson.ExecuteReader();
                // Include becomes true only when a row is read, and the second phase below runs
                // only then.
                person.Include = false;
                while (readPerson.Read())
                {
                    // LinkedID is replaced by the row's PersonID, so a lookup by UniqueID also
                    // sets the numeric link. IDIR gets the parsed value and stays unchanged if
                    // parsing fails.
                    person.LinkedID = TextUtils.ObjectToString(readPerson["PersonID"]);
                    if (!string.IsNullOrEmpty(person.LinkedID))
                    {
                        int i;
                        if (int.TryParse(person.LinkedID, out i))
                        {
                            person.IDIR = i;
                        }
                    }
                    else
                    {
                        person.IDIR = 0;
                    }
                    person.UniqueID = TextUtils.ObjectToString(readPerson["UniqueID"]);
                    // UID takes the first 32 characters of UniqueID for now; the second phase
                    // replaces it with the full UniqueID. A UniqueID shorter than 32 characters
                    // makes Substring throw, and the catch below reports it.
                    person.UID = person.UniqueID.Substring(0, 32);

                    person.Given = "";
                    person.Surname = "";
                    person.BirthYear = "";
                    person.DeathYear = "";
                    person.MarriageYear = "";
                    person.MarriedNames = "";
                    // Sex codes map to "M" and "F"; every other value gives "?".
                    int iSex = TextUtils.ObjectToInt(readPerson["Sex"]);
                    if (iSex == (int)ERMSex.Male)
                    {
                        person.Sex = "M";
                    }
                    else if (iSex == (int)ERMSex.Female)
                    {
                        person.Sex = "F";
                    }
                    else
                    {
                        person.Sex = "?";
                    }
                    person.FSID = "";
                    person.AFN = "";
                    person.RefNo = "";
                    person.Prefix = "";
                    person.Suffix = "";
                    person.NickName = "";
                    person.Include = true;
                    bResult = true;
                }
                readPerson.Close();

                if (person == null)
                {
                    return false;
                }

            }
            catch (OleDbException _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to find a person by their ID.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to find a person by their ID.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            // Fill order is names, linked ID, events, then marriages, and each helper queries by
            // the LinkedID set above. Failures here are reported, but bResult keeps its value.
            try
            {
                //Fill other data into the structure
                if (person.Include)
                {
                    FillPersonNames(ref person);
                    FillPersonFSFTId(ref person);
                    FillPersonEvents(ref person);
                    FillPersonMarriages(ref person);

                    // The Inc flags record which optional IDs have values to include.
                    if (!string.IsNullOrEmpty(person.RefNo))
                    {
                        person.IncRefNo = true;
                    }
                    else
                        person.IncRefNo = false;
                    if (!string.IsNullOrEmpty(person.AFN))
                    {
                        person.IncAFN = true;
                    }
                    else
                        person.IncAFN = false;
                    if (!string.IsNullOrEmpty(person.FSID))
                    {
                        person.IncFSID = true;
                    }
                    else
                        person.IncFSID = false;

                    person.AlternatePersonID = "";
                    // AlternatePersonID is chosen by the AdvancedExport setting: reference number,
                    // ancestral file number or linked ID, each only when that value is non-empty.
                    // Otherwise it stays empty.
                    if (AdvancedExport == (int)EFenvalixAdvExport.RecnumIsAFN & !string.IsNullOrEmpty(person.RefNo))
                    {
                        person.AlternatePersonID = person.RefNo;
                    }
                    else if (AdvancedExport == (int)EFenvalixAdvExport.RecnumIsAncFile & !string.IsNullOrEmpty(person.AFN))
                    {
                        person.AlternatePersonID = person.AFN;
                    }
                    else if (AdvancedExport == (int)EFenvalixAdvExport.RecnumIsFamSearch & !string.IsNullOrEmpty(person.FSID))
                    {
                        person.AlternatePersonID = person.FSID;
                    }
                    // UID ends up as the full UniqueID, replacing the 32-character prefix set
                    // earlier.
                    person.UID = person.UniqueID;
                }
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to find a person by their ID.", "Contact Fenvalix Support", _exception.Message, true, null);
            }

            // true means a PersonTable row was found, even if the later fill steps reported an
            // error.
            return bResult;
        }

    // Used for retrieving repository data from rootsmagic. SourceID is internal, so repository is used.
    public override bool GetExternalRepositoryByName(CRepository repos)
        {
            // Matches the repository's AddrName against AddressTable.Name exactly and
            // case-sensitively, across all address types, and fills the CRepository from the first
            // match with quote-doubled values. An empty name returns false without clearing the
            // object. When nothing matches, the object is left cleared with IDAR 0.
            bool result = false;
            // The logic here should be fairly simple, just build a query, get the one result and return it.
            string compTxt = repos.AddrName;
            if (!string.IsNullOrEmpty(compTxt))
            {
                repos.Clear();
                repos.IDAR = 0;
                try
                {
                    SQLiteCommand cmdRepos = new SQLiteCommand("SELECT * FROM AddressTable ORDER BY [AddressTable].[AddressID]", conMain);
                    SQLiteDataReader readRepos = cmdRepos.ExecuteReader();
                    while (readRepos.Read())
                    {
                        // The comparison uses the name as read, while the stored AddrName is
                        // quote-doubled afterwards. A name containing a double quote therefore
                        // ends up different from the one passed in.
                        if (string.Compare(compTxt, TextUtils.ObjectToString(readRepos["Name"]), false) == 0)
                        {
                            repos.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Name"]));
                            repos.Address1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street1"]));
                            repos.Address2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street2"]));
                            repos.City = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["City"]));
                            repos.State = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["State"]));
                            repos.ZipCode = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Zip"]));
                            repos.Country = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Country"]));
                            repos.Phone1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone1"]));
                            repos.Phone2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone2"]));
                            repos.Email = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Email"]));
                            repos.HomePage = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["URL"]));
                            if (rmVersion > (int)ERMVersion.RM7)
                            {
                                repos.AddrNotes = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Note"]));
                            }
                            else
                            {
                                // For RM7 and below, the note is cast to a byte array and decoded.
                                // A note stored as anything else throws, and the catch reports it.
                                SQLiteBlob bloba = new SQLiteBlob((byte[])readRepos["Note"]);
                                repos.AddrNotes = TextUtils.QuoteDoubler(TextUtils.ObjectToString(GetStringFromBlob(bloba)));
                            }
                            result = true;
                            // Stops at the first match, so later rows with the same name are
                            // ignored.
                            break;
                        }
                    }
                    readRepos.Close();
                }
                catch (OleDbException _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to find a repository by name.", "Contact Fenvalix Support", _exception.Message, true, null);
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to find a repository by name.", "Contact Fenvalix Support", _exception.Message, true, null);
                }
            }
            return result;
        }

        // Used for reading source info.
        public override bool GetExternalSourceByID(CSource source)
        {
            // Fills a CSource from SourceTable by its ExternalID. A non-positive ID returns false
            // and leaves the object unchanged; otherwise the object is cleared first. Errors are
            // sent as import or export log messages and then rethrown to the caller, unlike most
            // lookups in this class.
            bool result = false;
            // The logic here should be fairly simple, just build a query, get the one result and return it.
            long compID = source.ExternalID;
            if (compID > 0)
            {
                source.Clear();
                source.SourceID = compID;
                try
                {
                    // The SQL selects the template columns and several empty placeholder columns,
                    // but only the ID, name, publisher, reference number, comments and actual text
                    // are copied below.
                    SQLiteCommand cmdRepos = new SQLiteCommand(string.Format("SELECT SourceTable.SourceID, SourceTable.Name, '' AS SourceTitle, '' AS SourceAuthor, '' as SrcPubl, " +
                                          "SourceTable.Comments, SourceTable.RefNumber, SourceTable.ActualText, [SourceTemplateTable].[Name] AS [Document Type], '' AS [URL], '' AS [BulkCapture], '' AS UseStandard, [SourceTable].[Fields], [SourceTable].[TemplateID], " +
                                          "[SourceTemplateTable].[Footnote], [SourceTemplateTable].[FieldDefs], '' as SrcMPub, '' as SrcRollNum, '' as SrcCallNum, '' as [Repository Name] " +
                                          "FROM [SourceTable] " +
                                          "LEFT JOIN [SourceTemplateTable] ON [SourceTable].[TemplateID] = [SourceTemplateTable].[TemplateID] " +
                                          "WHERE SourceTable.SourceID = {0}; ", compID.ToString()), conMain);
                    SQLiteDataReader readRepos = cmdRepos.ExecuteReader();
                    while (readRepos.Read())
                    {
                        source.ExternalID = TextUtils.ObjectToLong(readRepos["SourceID"]);
                        source.SourceID = source.ExternalID;
                        source.SourceTitle = "";
                        source.SourceLabel = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Name"]));
                        source.tPublisher = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["SrcPubl"]));
                        source.FilingRef = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Refnumber"]));
                        // Comments and actual text are copied without quote doubling, unlike the
                        // label, publisher and filing reference.
                        source.SrcNote = TextUtils.ObjectToString(readRepos["Comments"]);
                        source.SrcText = TextUtils.ObjectToString(readRepos["ActualText"]);
                        result = true;
                    }
                    readRepos.Close();
                }
                catch (SQLiteException soEx)
                {
                    // The log channel follows mbDocumentExportInProgress, so the same error is
                    // filed under export or import depending on which one is running.
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting source from RootsMagic.   {0}", compID.ToString()),
                        TechInfo = "",
                        exception = soEx,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.LogDataExport: EDataTransferType.LogDataImport
                    }
                    );
                    throw soEx;
                }
                catch (Exception _exception)
                {
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting source from RootsMagic.   {0}", compID.ToString()),
                        TechInfo = "",
                        exception = _exception,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.LogDataExport : EDataTransferType.LogDataImport
                    }
                    );
                    throw _exception;
                }
            }
            return result;
        }

        // Retrieving repository IDs for searching i.e. "15-List Sources in Rootsmagic"
        public override List<long> GetExternalRepositoryIDByName(string addrName)
        {
            // Returns every AddressID whose Name equals the argument, ignoring case and address
            // type. On an error, the error is shown and the IDs collected so far are returned.
            List<long> result = new List<long>();
            if (!string.IsNullOrEmpty(addrName))
            {
                try
                {
                    SQLiteCommand cmdRepos = new SQLiteCommand("SELECT AddressTable.AddressID, AddressTable.[Name] FROM AddressTable", conMain);
                    SQLiteDataReader readRepos = cmdRepos.ExecuteReader();
                    while (readRepos.Read())
                    {
                        if (string.Compare(TextUtils.ObjectToString(readRepos["Name"]), addrName, true) == 0)
                        {
                            result.Add(TextUtils.ObjectToLong(readRepos["AddressID"]));
                        }
                    }
                    readRepos.Close();
                }
                catch (SQLiteException _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to find a repository by name.", "Contact Fenvalix Support", _exception.Message, true, null);
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to find a repository by name.", "Contact Fenvalix Support", _exception.Message, true, null);
                }
            }
            return result;
        }

        /// <summary>
        /// Returns every SourceID whose Name equals the argument, ignoring case. Errors are only
        /// sent to the import or export log, and the IDs found before the error are returned.
        /// </summary>
        public override List<long> GetExternalSourceIDByName(string srcName)
        {
            List<long> result = new List<long>();
            // The logic here should be fairly simple, just build a query, get the one result and return it.
            if (!string.IsNullOrEmpty(srcName))
            {
                try
                {
                    SQLiteCommand cmdRepos = new SQLiteCommand("SELECT SourceTable.SourceID, SourceTable.[Name] FROM [SourceTable]", conMain);
                    SQLiteDataReader readRepos = cmdRepos.ExecuteReader();
                    while (readRepos.Read())
                    {
                        if (string.Compare(TextUtils.ObjectToString(readRepos["Name"]), srcName, true) == 0)
                        {
                            result.Add(TextUtils.ObjectToLong(readRepos["SourceID"]));
                        }
                    }
                    readRepos.Close();
                }
                catch (SQLiteException soEx)
                {
                    // Unlike GetExternalSourceByID, the exception is not rethrown here.
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting source IDs from RootsMagic.   {0}", srcName),
                        TechInfo = "",
                        exception = soEx,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.LogDataExport : EDataTransferType.LogDataImport
                    }                    
                    );                    
                }
                catch (Exception _exception)
                {
                    Messenger.Default.Send(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting source IDs from RootsMagic.   {0}", srcName),
                        TechInfo = "",
                        exception = _exception,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.LogDataExport : EDataTransferType.LogDataImport
                    }
                    );
                }
            }
            return result;
        }

        /// <summary>
        /// Takes a string containing XML markup tag, <Field><Name>Name</Name><Value>Value</Value></Field>, and converts it to the listing structure in the app,
        /// which contains the Name and Value using the private structure, tag_value.
        /// </summary>
        /// <param name="xmlData">A string containing the markup tag, &lt;Field&gt;&lt;Name&gt;Name&lt;/Name&gt;buffer&lt;Value&gt;Value&lt;/Value&gt;&lt;/Field&gt;</param>
        /// <returns>A structure listing the field name and value (see tag_value).</returns>
        private Dictionary<string, string> GetFieldHash(string xmlData)
        {
            // Returns a dictionary of field names to values, read with a forward-only XML reader.
            // Text is assigned to whichever of Name or Value was the most recent element, and a
            // pair is added at each </Field>. Values have their double quotes doubled. Example:
            // <Field><Name>Page</Name><Value>12</Value></Field> gives Page -> 12.
            string name = null;
            string value = null;
            Dictionary<string, string> rValue = new Dictionary<string, string>();
            XmlTextReader xr = new XmlTextReader(new StringReader(xmlData));
            // DTDs are ignored and whitespace-only nodes are skipped, so indentation between
            // elements never becomes text.
            xr.DtdProcessing = DtdProcessing.Ignore;
            bool readname = false;          //Used to track what element we're in.
            bool readvalue = false;
            xr.WhitespaceHandling = System.Xml.WhitespaceHandling.None;
            while (xr.Read())
            {
                XmlNodeType readtype = xr.NodeType;
                if (readtype == XmlNodeType.Element)
                {
                    // Element names are matched case-sensitively. Any other element clears both
                    // flags, so its text is ignored.
                    if (string.Compare(xr.Name, "Name", false) == 0)
                    {
                        readname = true;
                        readvalue = false;
                    }
                    else if (string.Compare(xr.Name, "Value", false) == 0)
                    {
                        readvalue = true;
                        readname = false;
                    }
                    else
                    {
                        readname = false;
                        readvalue = false;
                    }
                }
                else if (readtype == XmlNodeType.Text)
                {
                    if (readname)
                    {
                        name = xr.Value;
                    }
                    else if (readvalue)
                    {
                        // Double quotes are doubled, for example 'a "b"' becomes 'a ""b""'.
                        value = xr.Value.Replace("\"", "\"\"");
                    }
                }
                else if (readtype == XmlNodeType.EndElement)
                {
                    // A field with no Name text is added under an empty key, or under null for the
                    // first field, which makes Add throw. A repeated name also throws.
                    if (string.Compare(xr.Name, "Field", false) == 0)
                    {
                        rValue.Add(name, value);
                        // Resetting both means a field without a Value gets an empty string rather
                        // than the previous field's value.
                        name = "";
                        value = "";
                    }
                }
            }
            return rValue;
        }

        /// <summary>
        /// Chooses the person's unique ID in upper case: the stored UniqueID if set; else a
        /// checksummed form of the first ID in SubjectUIDList with its dashes removed; else a newly
        /// generated ID. The last two are also saved to TempUniqueID.
        /// </summary>
        public override string GetINDIUID(CPerson udtPerson)
        {
            string rString = "";

            if (!string.IsNullOrEmpty(udtPerson.UniqueID))
            {
                rString = udtPerson.UniqueID.ToUpper();
            }
            else if (!string.IsNullOrEmpty(udtPerson.SubjectUIDList))
            {
                rString = UIDUtils.ChecksummedUID(UIDUtils.GetFirstID(udtPerson.SubjectUIDList.Replace("-", "")), true).ToUpper();
                udtPerson.TempUniqueID = rString;
            }
            else
            {
                rString = UIDUtils.GetNewUID(true).ToUpper();
                udtPerson.TempUniqueID = rString;
            }
            return rString;
        }

        /// <summary>
        /// Reads the father and mother IDs and primary name parts for one family into the ref
        /// parameters. Returns true if at least one ID is positive; a non-positive ID gets the
        /// surname "Unknown" and an empty given name. With no row, every ref value keeps what the
        /// caller passed in and the result is false.
        /// </summary>
        private bool getMRdetails(long mrin, ref long idirHusb, ref string snameHusb, ref string gnameHusb, ref long idirWife, ref string snameWife, ref string gnameWife)
        {
            SQLiteDataReader readNames = new SQLiteCommand(string.Format("SELECT FAM.FatherID AS IDIRHusb, NH.Surname AS HusbSurname, NH.Given AS HusbGivenName, FAM.MotherID AS IDIRWife, NW.Surname AS WifeSurname, NW.Given AS WifeGivenName FROM FamilyTable FAM INNER JOIN NameTable NH ON FAM.FatherID = NH.OwnerID INNER JOIN NameTable NW ON FAM.MotherID = NW.OwnerID WHERE NH.IsPrimary = 1 AND NW.IsPrimary = 1 AND FAM.FamilyID = {0}", mrin), conMain).ExecuteReader();
            bool rval = false;
            // When a spouse has several primary names the join returns several rows, and the last
            // one read wins.
            while (readNames.Read())
            {
                idirHusb = TextUtils.ObjectToLong(readNames["IDIRHusb"]);
                if (idirHusb <= 0)
                {
                    snameHusb = "Unknown";
                    gnameHusb = "";
                }
                else
                {
                    snameHusb = TextUtils.ObjectToString(readNames["HusbSurname"]);
                    gnameHusb = TextUtils.ObjectToString(readNames["HusbGivenName"]);
                    rval = true;
                }

                idirWife = TextUtils.ObjectToLong(readNames["IDIRWife"]);
                if (idirWife <= 0)
                {
                    snameWife = "Unknown";
                    gnameWife = "";
                }
                else
                {
                    snameWife = TextUtils.ObjectToString(readNames["WifeSurname"]);
                    gnameWife = TextUtils.ObjectToString(readNames["WifeGivenName"]);
                    rval = true;
                }
            }
            readNames.Close();
            return rval;
        }
        /// <summary>
        /// Only delegates to the base class.
        /// </summary>
        protected override object GetNextINDIXREF()
        {
            return base.GetNextINDIXREF();
        }
        /// <summary>
        /// Copies a tblPeople row into a CPerson, maps the numeric sex code to a letter and lets
        /// ProcessMarriagesByID handle the marriage data.
        /// </summary>
        protected override void FillPersonStruct(CPerson person, DataRow pRow)
        {
            person.UniqueID = TextUtils.ObjectToString(pRow["UniqueID"]);
            person.LinkedID = TextUtils.ObjectToString(pRow["LinkedID"]);
            person.Given = TextUtils.ObjectToString(pRow["Given"]);
            person.Prefix = TextUtils.ObjectToString(pRow["Prefix"]);
            person.Suffix = TextUtils.ObjectToString(pRow["Suffix"]);
            person.Surname = TextUtils.ObjectToString(pRow["Surname"]);
            person.NickName = TextUtils.ObjectToString(pRow["Nickname"]);
            person.BirthYear = TextUtils.ObjectToString(pRow["BirthYear"]);
            person.BirthLoc = TextUtils.ObjectToString(pRow["BirthLoc"]);
            person.DeathYear = TextUtils.ObjectToString(pRow["DeathYear"]);
            person.DeathLoc = TextUtils.ObjectToString(pRow["DeathLoc"]);
            person.AFN = TextUtils.ObjectToString(pRow["AFN"]);
            person.RefNo = TextUtils.ObjectToString(pRow["RefNo"]);
            person.FSID = TextUtils.ObjectToString(pRow["FSID"]);
            person.UID = TextUtils.ObjectToString(pRow["UID"]);
            person.Remarks = TextUtils.ObjectToString(pRow["Remarks"]);
            // A DBNull sex is read as 2. Any value other than ERMSex.Male and ERMSex.Female
            // becomes "?".
            int iSex = TextUtils.ObjectToInt((Convert.IsDBNull(pRow["Sex"]) ? 2 : pRow["Sex"]));
            if (iSex == (int)ERMSex.Male)
            {
                person.Sex = "M";
            }
            else if (iSex == (int)ERMSex.Female)
            {
                person.Sex = "F";
            }
            else
            {
                person.Sex = "?";
            }
            ProcessMarriagesByID(person, pRow);
        }

        /// <summary>
        /// Retrieves a SQLDataReader object with data on the children for the IDMR argument 
        /// giving the mother record_id for the family that has children.
        /// </summary>
        /// <param name="mrin">A string containing the record_id for the mother.</param>
        /// <returns>A SQLDataReader object with the children data for the family.</returns>
        public IDataReader GetReaderForChildren(string mrin)
        {
            // The caller owns the returned reader and must close it. Returns null for an empty ID,
            // or after a query error that has been logged and shown.
            if (!string.IsNullOrEmpty(mrin))
            {
                try
                {
                    // The columns are aliased to IDCR, IDMR and IDIR; callers read IDIR as the
                    // child's PersonID.
                    SQLiteCommand cmdChildren = new SQLiteCommand("SELECT RecID AS IDCR, FamilyID AS IDMR, ChildID AS IDIR " +
                                    "FROM ChildTable WHERE FamilyID=:FamilyID", conMain);
                    cmdChildren.Parameters.Add(new SQLiteParameter("FamilyID", mrin));
                    return cmdChildren.ExecuteReader();
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to read children records from RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Retrieves a SQLDataReader object with data on the marriages of the person
        /// given by the IDIR argument.
        /// </summary>
        /// <param name="idir">A string containing the record_id for the husband or wife in the marriage family.</param>
        /// <returns>A SQLDataReader object with the marriage-related data.</returns>
        public IDataReader GetReaderForMarriages(string idir)
        {
            // Returns an open reader of the families where the person is father or mother,
            // together with the spouses' names. Both spouses are inner-joined to their primary
            // names, so a family appears only if both have one. The caller must close the reader.
            if (!string.IsNullOrEmpty(idir))
            {
                try
                {
                    SQLiteCommand cmdMarriages = new SQLiteCommand("SELECT FAM.FamilyID AS ID, FAM.FamilyID AS IDMR, FAM.FatherID AS IDIRHusb, FAM.HusbOrder AS HusbOrder, NH.Surname AS HusbSurname, " +
                                                                "NH.Given AS HusbGivenName, FAM.MotherID AS IDIRWife, FAM.WifeOrder AS WifeOrder, NW.Surname AS WifeSurname, " +
                                                                "NW.Given AS WifeGivenName FROM FamilyTable FAM INNER JOIN NameTable NH ON FAM.FatherID = NH.OwnerID " +
                                                                "INNER JOIN NameTable NW ON FAM.MotherID = NW.OwnerID " +
                                                                "WHERE NH.IsPrimary = 1 AND NW.IsPrimary = 1 AND (FAM.FatherID = :PersonID OR FAM.MotherID = :PersonID)", conMain);
                    cmdMarriages.Parameters.Add(new SQLiteParameter("PersonID", idir));
                    return cmdMarriages.ExecuteReader();
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to read family records from RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Retrieves a SQLDataReader object with data on the parents for the IDIR argument 
        /// giving the individual record_id for the parents family.
        /// </summary>
        /// <param name="idir">A string containing the record_id for the child.</param>
        /// <returns>A SQLDataReader object with the parents IDMR data for the person.</returns>
        public IDataReader GetReaderForParents(string idir)
        {
            // Returns an open reader of the person's ChildTable rows, where IDMR holds the ID of
            // each parent family. The caller closes it.
            if (!string.IsNullOrEmpty(idir))
            {
                try
                {
                    SQLiteCommand cmdParents = new SQLiteCommand("SELECT RecID AS IDCR, FamilyID AS IDMR, ChildID AS IDIR " +
                                    "FROM ChildTable WHERE ChildID=:ChildID", conMain);
                    cmdParents.Parameters.Add(new SQLiteParameter("ChildID", idir));
                    return cmdParents.ExecuteReader();
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to read parent records from RootsMagic.", "Contact Fenvalix Support", _exception.Message, true, null);
                    return null;
                }
            }
            return null;
        }


        /// <summary>
        /// Loads one address row by ID into a new CRepository with quote-doubled values. An ID
        /// below 1 returns an empty object with IDAR 0, and so does an ID with no row. On an error,
        /// the error is shown and a new CRepository is returned.
        /// </summary>
        public override CRepository GetRepositoryByID(long IDAR)
        {
            CRepository localRepos = new CRepository
            {
                IDAR = 0,
            };
            if (IDAR >= 1)
            {
                try
                {
                    SQLiteCommand cmdRepos = this.Connection.CreateCommand();
                    cmdRepos.CommandText = string.Format("SELECT * FROM AddressTable WHERE [AddressTable].[AddressID] = {0} ORDER BY [AddressTable].[AddressID]", IDAR.ToString());
                    SQLiteDataReader readRepos = cmdRepos.ExecuteReader();
                    if (readRepos.Read())
                    {
                        // The two branches differ only in how the note is read: as text above RM7,
                        // as a blob decoded by GetStringFromBlob otherwise.
                        if (rmVersion > (int)ERMVersion.RM7)
                        {
                            localRepos.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Name"]));
                            localRepos.Address1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street1"]));
                            localRepos.Address2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street2"]));
                            localRepos.City = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["City"]));
                            localRepos.State = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["State"]));
                            localRepos.ZipCode = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Zip"]));
                            localRepos.Country = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Country"]));
                            localRepos.Phone1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone1"]));
                            localRepos.Phone2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone2"]));
                            localRepos.Email = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Email"]));
                            localRepos.HomePage = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["URL"]));
                            localRepos.AddrNotes = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Note"]));
                            localRepos.IDAR = TextUtils.ObjectToLong(readRepos["AddressID"]);
                            localRepos.RepositoryID = TextUtils.ObjectToLong(readRepos["AddressID"]);
                            return localRepos;
                        }
                        else
                        {
                            localRepos.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Name"]));
                            localRepos.Address1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street1"]));
                            localRepos.Address2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Street2"]));
                            localRepos.City = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["City"]));
                            localRepos.State = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["State"]));
                            localRepos.ZipCode = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Zip"]));
                            localRepos.Country = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Country"]));
                            localRepos.Phone1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone1"]));
                            localRepos.Phone2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Phone2"]));
                            localRepos.Email = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["Email"]));
                            localRepos.HomePage = TextUtils.QuoteDoubler(TextUtils.ObjectToString(readRepos["URL"]));
                            // The blob is taken by column ordinal; GetStringFromBlob closes it
                            // after reading.
                            SQLiteBlob bloba = readRepos.GetSQLiteBlob(readRepos.GetOrdinal("Note"));
                            localRepos.AddrNotes = TextUtils.QuoteDoubler(GetStringFromBlob(bloba));
                            localRepos.IDAR = TextUtils.ObjectToLong(readRepos["AddressID"]);
                            localRepos.RepositoryID = TextUtils.ObjectToLong(readRepos["AddressID"]);
                            return localRepos;
                        }
                    }
                    return localRepos;
                }
                catch (Exception _exception)
                {
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    _dialogService.ShowExceptionMessage(string.Format("Error reading repository ({0}) from RootsMagic.", IDAR), "Contact Fenvalix Support", _exception.Message, true, null);
                    return new CRepository();
                }
            }
            return localRepos;
        }

        /// <summary>
        /// Returns the first AddressID linked to the source in AddressLinkTable with owner type 3,
        /// the source owner type. Errors are sent to the import or export log and 0 is returned.
        /// </summary>
        public long GetRepositoryIDBySrcID(long IDSR)
        {
            try
            {
                SQLiteCommand cmdSrc = this.Connection.CreateCommand();
                cmdSrc.CommandText = string.Format("SELECT AddressID FROM AddressLinkTable WHERE [AddressLinkTable].[OwnerType] = 3 AND [AddressLinkTable].[OwnerID] = {0}", IDSR.ToString());
                long idar = TextUtils.ObjectToLong(cmdSrc.ExecuteScalar());
                if (idar == 0)
                    idar = 0;
                return idar;
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error reading repository link for source ({0}) from RootsMagic.", IDSR),
                    TechInfo = "",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.LogDataExport : EDataTransferType.LogDataImport
                }
                );
            }
            return 0;
        }
        /// <summary>
        /// Asks the base class first. Only when the result has neither a title nor bulk capture is
        /// the template and footnote data parsed, which also writes the results into tblSource.
        /// </summary>
        public override CSource GetSourceBySrcID(string srcID)
        {
            CSource source = base.GetSourceBySrcID(srcID);
            //If not in the application structures, examine the source in the import dataset.
            if (string.IsNullOrEmpty(source.SourceTitle) && string.IsNullOrEmpty(source.BulkCapture))
            {
                FillSourceInfo(source);     //Used to process citation elements in the footnote tag to get key text values into application fields.
            }
            return source;
        }
        /// <summary>
        /// Adds one MediaRecModel to mediaLinks for every media item linked to the given owner,
        /// turning each stored folder code into a real path. The owner type's enum value is used as
        /// MediaLinkTable.OwnerType.
        /// </summary>
        private void InputMediaLinks(long ownerID, ERMOwnerType ownerType, List<MediaRecModel> mediaLinks)
        {
            int eType = (int)ownerType;
            SQLiteDataReader readMM = new SQLiteCommand(string.Format("SELECT mm.MediaID, mm.MediaPath, mm.MediaFile, mm.Caption, mm.URL, mm.RefNumber, mm.Description, mm.Date " +
                        "FROM MediaLinkTable ml INNER JOIN MultimediaTable mm ON ml.MediaID = mm.MediaID " +
                        "WHERE ml.OwnerType = {0} AND ml.OwnerID = {1};", eType.ToString(), ownerID.ToString()), conMain).ExecuteReader();
            while (readMM.Read())
            {
                string sDetail, baseMediaPath, filePath, file;
                // Below RM8, Description is a blob that is decoded and quote-doubled. Otherwise it
                // is taken as text without quote doubling.
                if (rmVersion < (int)ERMVersion.RM8)
                {
                    SQLiteBlob descBlob = new SQLiteBlob((byte[])readMM["Description"]);
                    sDetail = TextUtils.QuoteDoubler(TextUtils.ObjectToString(GetStringFromBlob(descBlob)));
                }
                else
                {
                    sDetail = TextUtils.ObjectToString(readMM["Description"]);
                }

                // Find the RootsMagic media folder from the RM user profile XML file.
                var baseFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RootsMagic");
                // The user settings file is found by scanning folders named Version* under the
                // roaming application data folder. This search runs again for every media row.
                string configFilePath = string.Empty;
                try
                {
                    // Enumerate subdirectories matching the pattern "Version*"
                    foreach (var directory in Directory.EnumerateDirectories(baseFolder, "Version*", SearchOption.TopDirectoryOnly))
                    {
                        // Extract the version number
                        var versionPart = directory.Substring(directory.IndexOf("Version") + "Version ".Length);
                        // The number after "Version " is parsed, and the first folder in
                        // enumeration order whose number is at least rmVersion is used. Example:
                        // folders "Version 8" and "Version 9" with rmVersion 8 both qualify, and
                        // whichever is enumerated first wins.
                        if (int.TryParse(versionPart, out int version) && version >= rmVersion)
                        {
                            configFilePath = Path.Combine(directory, "RootsMagicUser.xml");
                            break; // Exit loop once a valid path is found
                        }
                    }
                }
                catch (UnauthorizedAccessException ex)
                {
                    // Scan errors are written to the console only, leaving configFilePath as it
                    // was when the error occurred.
                    Console.WriteLine($"Access denied: {ex.Message}");
                }
                catch (PathTooLongException ex)
                {
                    Console.WriteLine($"Path too long: {ex.Message}");
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"Unexpected error: {ex.Message}");
                }

                // Stays empty when no settings file is found, and becomes null when the file has
                // no Folders/Media element.
                string customMediaFolder = string.Empty;

                try
                {
                    // Check if the file exists
                    if (File.Exists(configFilePath))
                    {
                        // Load the XML file
                        XElement xmlRoot = XDocument.Load(configFilePath).Root;

                        // Retrieve the value of the 'Folders/Media' element
                        customMediaFolder = xmlRoot?.Element("Folders")?.Element("Media")?.Value;

                        if (customMediaFolder == null)
                        {
                            Console.WriteLine("Element not found in XML.");
                        }
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"Error reading XML: {ex.Message}");
                }

                // MediaPath encodes the base folder: "?" stands for the user's media folder, "~\"
                // for the user documents folder and "*\" for the database file's folder. Anything
                // else is used as written.
                baseMediaPath = TextUtils.ObjectToString(readMM["MediaPath"]);
                file = TextUtils.ObjectToString(readMM["MediaFile"]);

                // Imported media. Process ? symbol.
                if(baseMediaPath.Contains("?"))
                {
                    // When no media folder was found, the "?" is replaced with nothing, the
                    // problem is logged, and the alert is shown only while
                    // _mediaFolderWarningShown is false.
                    filePath = baseMediaPath.Replace("?", customMediaFolder ?? string.Empty);
                    if(string.IsNullOrEmpty(customMediaFolder))
                    {
                        LogUtil.Log("RootsMagic Import Media Filepath Issue: " + FilePath + "  " + file, ELogPriority.Error);
                        if (!_mediaFolderWarningShown)
                        {
                            _dialogService.ShowAlertMessage("Default RootsMagic Media folder not found for RM user on this computer.", "Imported Media Filepath Issue", null);
                            _mediaFolderWarningShown = true;
                        }
                    }
                }
                else if (!string.IsNullOrEmpty(baseMediaPath) && baseMediaPath.StartsWith("~\\"))
                {
                    // Example: "~\Pictures" with the user documents folder "D:\Docs" gives
                    // "D:\Docs\Pictures".
                    filePath = Path.Combine(SystemInfo.UserDocsPath(), baseMediaPath.Substring(2));
                }
                else if (!string.IsNullOrEmpty(baseMediaPath) && baseMediaPath.StartsWith("*\\"))
                {
                    // Relative to the folder of FilePath, the open database file.
                    filePath = Path.Combine(Path.GetDirectoryName(FilePath), baseMediaPath.Substring(2));
                }
                else
                {
                    filePath = baseMediaPath;
                }

                // FileExists is set to true without checking the disk. ExternalID is -1, Include
                // is true, and the date is converted with RMDate.
                MediaRecModel mediaLink = new MediaRecModel()
                {
                    FilePath = Path.Combine(filePath, file),
                    FileName = file,
                    Caption = TextUtils.ObjectToString(readMM["Caption"]),
                    FDate = new RMDate(TextUtils.ObjectToString(readMM["Date"]), true).FormatedDate,
                    Description = sDetail,
                    FileRef = TextUtils.ObjectToString(readMM["RefNumber"]),
                    Include = true,
                    ExternalID = -1,
                    FileExists = true,
                };
                mediaLinks.Add(mediaLink);
            }
            readMM.Close();
        }

        /// <summary>
        /// Returns the citation IDs for one source, dropping non-positive IDs. The helpers below
        /// use the same pattern for families, events and names.
        /// </summary>
        private List<long> CitationsFromSourceID(long sourceID)
        {
            List<long> citations = new List<long>();
            SQLiteDataReader reader = new SQLiteCommand(string.Format("SELECT CitationID FROM CitationTable " +
                " WHERE SourceID = {0};", sourceID.ToString()), conMain).ExecuteReader();
            while (reader.Read())
            {
                long citationID = TextUtils.ObjectToLong(reader["CitationID"]);
                if(citationID > 0)
                {
                    citations.Add(citationID);
                }
            }
            reader.Close();
            return citations;
        }

        /// <summary>
        /// Families where the person is father or mother.
        /// </summary>
        private List<long> FamiliesFromPersonID(long personID)
        {
            List<long> families = new List<long>();
            SQLiteDataReader reader = new SQLiteCommand(string.Format("SELECT FamilyID FROM FamilyTable " +
                " WHERE FatherID = {0} OR MotherID = {0};", personID.ToString()), conMain).ExecuteReader();
            while (reader.Read())
            {
                long familyID = TextUtils.ObjectToLong(reader["FamilyID"]);
                if (familyID > 0)
                {
                    families.Add(familyID);
                }
            }
            reader.Close();
            return families;
        }

        /// <summary>
        /// Events owned by the person, OwnerType 0.
        /// </summary>
        private List<long> EventsFromPersonID(long personID)
        {
            List<long> events = new List<long>();
            SQLiteDataReader reader = new SQLiteCommand(string.Format("SELECT EventID FROM EventTable " +
                "WHERE OwnerID = {0} AND OwnerType = {1};", personID.ToString(), ((int)ERMOwnerType.Person).ToString()), conMain).ExecuteReader();
            while (reader.Read())
            {
                long eventID = TextUtils.ObjectToLong(reader["EventID"]);
                if (eventID > 0)
                {
                    events.Add(eventID);
                }
            }
            reader.Close();
            return events;
        }

        /// <summary>
        /// Events owned by the family, OwnerType 1.
        /// </summary>
        private List<long> EventsFromFamilyID(long familyID)
        {
            List<long> events = new List<long>();
            SQLiteDataReader reader = new SQLiteCommand(string.Format("SELECT EventID FROM EventTable " +
                "WHERE OwnerID = {0} AND OwnerType = {1};", familyID.ToString(), ((int)ERMOwnerType.Family).ToString()), conMain).ExecuteReader();
            while (reader.Read())
            {
                long eventID = TextUtils.ObjectToLong(reader["EventID"]);
                if (eventID > 0)
                {
                    events.Add(eventID);
                }
            }
            reader.Close();
            return events;
        }

        /// <summary>
        /// All of the person's names, primary or not.
        /// </summary>
        private List<long> NamesFromPersonID(long personID)
        {
            List<long> events = new List<long>();
            SQLiteDataReader reader = new SQLiteCommand(string.Format("SELECT NameID FROM NameTable " +
                " WHERE OwnerID = {0};", personID.ToString()), conMain).ExecuteReader();
            while (reader.Read())
            {
                long nameID = TextUtils.ObjectToLong(reader["NameID"]);
                if (nameID > 0)
                {
                    events.Add(nameID);
                }
            }
            reader.Close();
            return events;
        }

        /// <summary>
        /// Collects media for a source or a person. A source also gathers the media of each of its
        /// citations. A person also gathers the media of each family where they are father or
        /// mother and of those families' events, then of their own events and of their names.
        /// Repositories and other owner types return an empty list, and nothing is deduplicated.
        /// </summary>
        public override IEnumerable<MediaRecModel> GetMediaLinks(long attachedID, EMediaOwnerType attachType)
        {
            List<MediaRecModel> mediaLinks = new List<MediaRecModel>();
            ERMOwnerType usedType;
            long usedID = 0;

            switch (attachType)
            {
                case EMediaOwnerType.SOURCE:
                    usedType = ERMOwnerType.Source;
                    usedID = attachedID;
                    break;
                case EMediaOwnerType.REPOSITORY:
                    return mediaLinks;
                case EMediaOwnerType.SUBJECT:
                    usedID = attachedID;
                    usedType = ERMOwnerType.Person;
                    break;
                default:
                    return mediaLinks;
            }

            // Extract the media links/files from the selected entity
            InputMediaLinks(usedID, usedType, mediaLinks);

            // If the source is selected, also process citation (event) based media 
            if (attachType == EMediaOwnerType.SOURCE)
            {
                foreach (long citationID in CitationsFromSourceID(attachedID))
                {
                    InputMediaLinks(citationID, ERMOwnerType.Citation, mediaLinks);
                }
            }
            //If the person is selected, also process certain media in families and events
            if (attachType == EMediaOwnerType.SUBJECT)
            {
                foreach (long familyID in FamiliesFromPersonID(attachedID))
                {
                    InputMediaLinks(familyID, ERMOwnerType.Family, mediaLinks);
                    foreach(long eventID in EventsFromFamilyID(familyID))
                    {
                        InputMediaLinks(eventID, ERMOwnerType.Event, mediaLinks);
                    }
                }
                foreach (long eventID in EventsFromPersonID(attachedID))
                {
                    InputMediaLinks(eventID, ERMOwnerType.Event, mediaLinks);
                }
                foreach (long nameID in NamesFromPersonID(attachedID))
                {
                    InputMediaLinks(nameID, ERMOwnerType.Name, mediaLinks);
                }
            }
            return mediaLinks;
        }

        /// <summary>
        /// Returns a list of sources in the RM data that are associated with a repository
        /// whose ID is the value of repositoryID.
        /// </summary>
        /// <param name="repositoryID">A long integer identifying the repository ID for the
        /// repository whose list of sources is being sought.</param>
        /// <param name="srcTitleMode">Indicates whether the source title or the source label
        /// is preferred as the source name.</param>
        public override List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID, ESourceTitlingMode srcTitleMode)
        {
            // Reads the IDAR column of tblSource in dsDataSet, which FillSourceReposData fills.
            // Without that dataset the list is empty.
            List<ExtSourceModel> tResults = new List<ExtSourceModel>();
            if (dsDataSet != null)
            {
                if (dsDataSet.Tables.Count > 0)
                {
                    DataRow[] dr = dsDataSet.Tables["tblSource"].Select(string.Format("IDAR = {0}", repositoryID.ToString()));
                    foreach (DataRow dRow in dr)
                    {
                        string label = TextUtils.ObjectToString(Convert.IsDBNull(dRow["SourceLabel"]) ? "" : dRow["SourceLabel"]);
                        string title = TextUtils.ObjectToString(Convert.IsDBNull(dRow["SourceTitle"]) ? "" : dRow["SourceTitle"]);
                        string nameTemplate_1, nameTemplate_2;
                        // Name preference: TitleThenLabel uses the title and falls back to the
                        // label; any other mode does the reverse. Example: an empty title with the
                        // label "Parish register" gives "Parish register" in either mode.
                        if (srcTitleMode == ESourceTitlingMode.TitleThenLabel)
                        {
                            nameTemplate_1 = title;
                            nameTemplate_2 = label;
                        }
                        else
                        {
                            nameTemplate_1 = label;
                            nameTemplate_2 = title;
                        }
                        // DBNull IDs become 0.
                        ExtSourceModel sr = new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(Convert.IsDBNull(dRow["SourceID"]) ? 0 : dRow["SourceID"]),
                            ReposID = repositoryID,
                            SourceName = string.IsNullOrEmpty(nameTemplate_1) ? nameTemplate_2 : nameTemplate_1,
                        };
                        tResults.Add(sr);
                    }
                }
            }
            return tResults;
        }

        /// <summary>
        /// Returns a list of the target individual IDs of a source in the RM data.
        /// </summary>
        /// <param name="sourceID">A long integer identifying the source whose linked
        /// individuals are being sought.</param>
        public override List<TLinkModel> GetListSubjectIDsFromSourceID(long sourceID)
        {
            // Collects the people a source is cited for, each with the citation's Fields text.
            // Separate queries cover citations on persons, names, personal events, family events
            // and families. Families contribute their father and mother directly and their
            // children at the end. Above RM7 citations are linked through CitationLinkTable;
            // otherwise through CitationTable's own OwnerID and OwnerType. Only families and
            // children are checked for duplicates.
            List<TLinkModel> results = new List<TLinkModel>();
            try
            {
                string cmd = "";
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT PersonTable.PersonID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN CitationLinkTable ON CitationTable.CitationID = CitationLinkTable.CitationID " +
                                        " INNER JOIN PersonTable ON (CitationLinkTable.OwnerID = PersonTable.PersonID AND CitationLinkTable.OwnerType = 0) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT PersonTable.PersonID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN PersonTable ON (CitationTable.OwnerID = PersonTable.PersonID AND CitationTable.OwnerType = 0) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                SQLiteDataReader readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                    results.Add(new TLinkModel()
                    {
                        LinkID = TextUtils.ObjectToLong(readSR["PersonID"]),
                        TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                    }
                    );
                }
                readSR.Close();
                // Citations on names resolve to the name's owner, that is, the person.
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT NameTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN CitationLinkTable ON CitationTable.CitationID = CitationLinkTable.CitationID " +
                                        " INNER JOIN NameTable ON (CitationLinkTable.OwnerID = NameTable.NameID AND CitationLinkTable.OwnerType = 7) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT NameTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN NameTable ON (CitationTable.OwnerID = NameTable.NameID AND CitationTable.OwnerType = 7) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                    results.Add(new TLinkModel()
                    {
                        LinkID = TextUtils.ObjectToLong(readSR["OwnerID"]),
                        TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                    }
                    );
                }
                readSR.Close();
                // Citations on events owned by a person (event OwnerType 0) resolve to that
                // person.
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT EventTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN CitationLinkTable ON CitationTable.CitationID = CitationLinkTable.CitationID " +
                                        " INNER JOIN EventTable ON (CitationLinkTable.OwnerID = EventTable.EventID AND CitationLinkTable.OwnerType = 2 AND EventTable.OwnerType = 0) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT EventTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN EventTable ON (CitationTable.OwnerID = EventTable.EventID AND CitationTable.OwnerType = 2 AND EventTable.OwnerType = 0) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                    results.Add(new TLinkModel()
                    {
                        LinkID = TextUtils.ObjectToLong(readSR["OwnerID"]),
                        TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                    }
                    );
                }
                readSR.Close();
                // marriages collects the distinct family IDs from family-event and family
                // citations; their children are added at the end.
                List<TLinkModel> marriages = new List<TLinkModel>();
                // Family events (event OwnerType 1) add only the family to marriages, not its
                // father or mother.
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT EventTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN CitationLinkTable ON CitationTable.CitationID = CitationLinkTable.CitationID " +
                                        " INNER JOIN EventTable ON (CitationLinkTable.OwnerID = EventTable.EventID AND CitationLinkTable.OwnerType = 2 AND EventTable.OwnerType = 1) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT EventTable.OwnerID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN EventTable ON (CitationTable.OwnerID = EventTable.EventID AND CitationTable.OwnerType = 2 AND EventTable.OwnerType = 1) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                    // A family already in marriages is skipped, so the first citation's Fields
                    // text is the one kept.
                    long check = TextUtils.ObjectToLong(readSR["OwnerID"]);
                    bool exists = false;
                    if(check > 0)
                    {
                        foreach(TLinkModel item in marriages)
                        {
                            if(item.LinkID == check)
                            {
                                exists = true;
                            }
                        }
                    }
                    if (check > 0 && !exists)
                    {
                        marriages.Add(new TLinkModel()
                        {
                            LinkID = check,
                            TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                    }
                }
                readSR.Close();
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT FamilyTable.FatherID, FamilyTable.MotherID, FamilyTable.FamilyID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN CitationLinkTable ON CitationTable.CitationID = CitationLinkTable.CitationID " +
                                        " INNER JOIN FamilyTable ON (CitationLinkTable.OwnerID = FamilyTable.FamilyID AND CitationLinkTable.OwnerType = 1) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT FamilyTable.FatherID, FamilyTable.MotherID, FamilyTable.FamilyID, CitationTable.Fields " +
                                        "FROM SourceTable " +
                                        " INNER JOIN CitationTable ON SourceTable.SourceID = CitationTable.SourceID " +
                                        " INNER JOIN FamilyTable ON (CitationTable.OwnerID = FamilyTable.FamilyID AND CitationTable.OwnerType = 1) " +
                                        "WHERE SourceTable.SourceID = {0};", sourceID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                    // Direct family citations add both parents when their IDs are positive,
                    // without a duplicate check, and record the family for the child step.
                    long ownerid = TextUtils.ObjectToLong(readSR["FatherID"]);
                    if (ownerid > 0)
                    {
                        results.Add(new TLinkModel()
                        {
                            LinkID = ownerid,
                            TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                    }

                    ownerid = TextUtils.ObjectToLong(readSR["MotherID"]);
                    if (ownerid > 0)
                    {
                        results.Add(new TLinkModel()
                        {
                            LinkID = ownerid,
                            TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                    }
                    ownerid = TextUtils.ObjectToLong(readSR["FamilyID"]);
                    bool exists = false;
                    if (ownerid > 0)
                    {
                        foreach (TLinkModel item in marriages)
                        {
                            if (item.LinkID == ownerid)
                            {
                                exists = true;
                            }
                        }
                    }
                    if (ownerid > 0 && !exists)
                    {
                        marriages.Add(new TLinkModel()
                        {
                            LinkID = ownerid,
                            TargetDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                    }
                }
                readSR.Close();
                foreach(TLinkModel link in marriages)
                {
                    // Each child gets an empty TargetDetail and is added only if its ID is not
                    // already in results from any earlier query.
                    cmd = string.Format("SELECT ChildTable.ChildID FROM ChildTable WHERE ChildTable.FamilyID = {0};", link.LinkID.ToString());
                    readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                    while (readSR.Read())
                    {
                        long ownerid = TextUtils.ObjectToLong(readSR["ChildID"]);
                        bool exists = false;
                        if (ownerid > 0)
                        {
                            foreach (TLinkModel item in results)
                            {
                                if (item.LinkID == ownerid)
                                {
                                    exists = true;
                                }
                            }
                        }
                        if (ownerid > 0 && !exists)
                        {
                            results.Add(new TLinkModel()
                            {
                                LinkID = ownerid,
                                TargetDetail = "",
                            }
                            );
                        }
                    }
                    readSR.Close();
                }
            }
            catch (SQLiteException SQLEx)
            {
                // SQLite errors and other errors get different messages. In both cases the results
                // collected so far are returned.
                LogUtil.LogException(SQLEx);
                _dialogService.ShowExceptionMessage("An SQLite error occurred while attempting to read in data from the RootsMagic file.", "Contact Fenvalix Support", SQLEx.Message, true, null);
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the RootsMagic file.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            return results;
        }

        /// <summary>
        /// Returns a list of the sources in the RM data that refer to the target individual ID.
        /// </summary>
        /// <param name="subjectID">A long integer identifying the individual whose sources
        /// are being sought.</param>
        /// <param name="srcTitleMode">Indicates whether the source title or the source label
        /// is preferred as the source name.</param>
        public override List<ExtSourceModel> GetListSourceIDsFromSubjectID(long subjectID, ESourceTitlingMode srcTitleMode)
        {
            // Collects the sources cited for a person through five routes: the person, families
            // where the person is a spouse, the person's names, events owned by the person, and
            // events of those families. Each row carries the source's linked repository ID from an
            // optional link and the citation's Fields XML. The same source can appear many times.
            List<ExtSourceModel> tResults = new List<ExtSourceModel>();
            try
            {
                string cmd = "";
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM PersonTable " +
                                        "INNER JOIN CitationLinkTable ON (PersonTable.PersonID = CitationLinkTable.OwnerID AND CitationLinkTable.OwnerType = 0) " +
                                        "INNER JOIN CitationTable ON CitationLinkTable.CitationID = CitationTable.CitationID " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE PersonTable.PersonID = {0};", subjectID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM PersonTable " +
                                        "INNER JOIN CitationTable ON (PersonTable.PersonID = CitationTable.OwnerID " +
                                        " AND CitationTable.OwnerType = 0) " +  //For RM7, OwnerType = 0 indicates individual ref
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE PersonTable.PersonID = {0};", subjectID.ToString());
                }
                SQLiteDataReader readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                        string sourceName = TextUtils.ObjectToString(readSR["SourceName"]);
                        tResults.Add(new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(readSR["SourceID"]),
                            ReposID = TextUtils.ObjectToLong(readSR["ReposID"]),
                            SourceName = sourceName,
                            SourceDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                }
                readSR.Close();
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM FamilyTable " +
                                        "INNER JOIN CitationLinkTable ON (FamilyTable.FamilyID = CitationLinkTable.OwnerID AND CitationLinkTable.OwnerType = 1) " +
                                        "INNER JOIN CitationTable ON CitationLinkTable.CitationID = CitationTable.CitationID " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE (FamilyTable.FatherID = {0} OR FamilyTable.MotherID = {0});", subjectID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM FamilyTable " +
                                        "INNER JOIN CitationTable ON (FamilyTable.FamilyID = CitationTable.OwnerID AND CitationTable.OwnerType = 1) " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE (FamilyTable.FatherID = {0} OR FamilyTable.MotherID = {0});", subjectID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                        string sourceName = TextUtils.ObjectToString(readSR["SourceName"]);
                        tResults.Add(new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(readSR["SourceID"]),
                            ReposID = TextUtils.ObjectToLong(readSR["ReposID"]),
                            SourceName = sourceName,
                            SourceDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                }
                readSR.Close();
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM NameTable " +
                                        "INNER JOIN CitationLinkTable ON (NameTable.NameID = CitationLinkTable.OwnerID " +
                                        " AND CitationLinkTable.OwnerType = 7) " +
                                        "INNER JOIN CitationTable ON CitationLinkTable.CitationID = CitationTable.CitationID " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE NameTable.OwnerID = {0};", subjectID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM NameTable " +
                                        "INNER JOIN CitationTable ON (NameTable.NameID = CitationTable.OwnerID " +
                                        " AND CitationTable.OwnerType = 7) " +  //OwnerType = 7 indicates individual ref
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  AND AddressTable.AddressType = 1) " +
                                        "WHERE NameTable.OwnerID = {0};", subjectID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                        string sourceName = TextUtils.ObjectToString(readSR["SourceName"]);
                        tResults.Add(new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(readSR["SourceID"]),
                            ReposID = TextUtils.ObjectToLong(readSR["ReposID"]),
                            SourceName = sourceName,
                            SourceDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                }
                readSR.Close();
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM EventTable " +
                                        "INNER JOIN CitationLinkTable ON (EventTable.EventID = CitationLinkTable.OwnerID " +
                                        " AND CitationLinkTable.OwnerType = 2) " +
                                        "INNER JOIN CitationTable ON CitationLinkTable.CitationID = CitationTable.CitationID " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  " +
                                        " AND AddressTable.AddressType = 1) " +
                                        "WHERE EventTable.OwnerType = 0 " +
                                        " AND EventTable.OwnerID = {0};", subjectID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM EventTable " +
                                        "INNER JOIN CitationTable ON (EventTable.EventID = CitationTable.OwnerID " +
                                        " AND CitationTable.OwnerType = 2) " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID  " +
                                        " AND AddressTable.AddressType = 1) " +
                                        "WHERE EventTable.OwnerType = 0 " +
                                        " AND EventTable.OwnerID = {0};", subjectID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                        string sourceName = TextUtils.ObjectToString(readSR["SourceName"]);
                        tResults.Add(new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(readSR["SourceID"]),
                            ReposID = TextUtils.ObjectToLong(readSR["ReposID"]),
                            SourceName = sourceName,
                            SourceDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                }
                readSR.Close();
                if (rmVersion > (int)ERMVersion.RM7)
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM FamilyTable " +
                                        "INNER JOIN EventTable ON FamilyTable.FamilyID = EventTable.OwnerID " +
                                        "INNER JOIN CitationLinkTable ON (EventTable.EventID = CitationLinkTable.OwnerID " +
                                        " AND CitationLinkTable.OwnerType = 2) " +
                                        "INNER JOIN CitationTable ON CitationLinkTable.CitationID = CitationTable.CitationID " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID " +
                                        " AND AddressTable.AddressType = 1) " +
                                        "WHERE EventTable.OwnerType = 1 " +
                                        " AND (FamilyTable.FatherID = {0} OR FamilyTable.MotherID = {0});", subjectID.ToString());
                }
                else
                {
                    cmd = string.Format("SELECT SourceTable.Name AS SourceName, SourceTable.SourceID, AddressTable.AddressID AS ReposID, CitationTable.Fields " +
                                        "FROM FamilyTable " +
                                        "INNER JOIN EventTable ON FamilyTable.FamilyID = EventTable.OwnerID " +
                                        "INNER JOIN CitationTable ON (EventTable.EventID = CitationTable.OwnerID " +
                                        " AND CitationTable.OwnerType = 2) " +
                                        "INNER JOIN SourceTable ON CitationTable.SourceID = SourceTable.SourceID " +
                                        "LEFT JOIN AddressLinkTable ON (SourceTable.SourceID = AddressLinkTable.OwnerID AND AddressLinkTable.OwnerType = 3) " +
                                        "LEFT JOIN AddressTable ON (AddressLinkTable.AddressID = AddressTable.AddressID " +
                                        " AND AddressTable.AddressType = 1) " +
                                        "WHERE EventTable.OwnerType = 1 " +
                                        " AND (FamilyTable.FatherID = {0} OR FamilyTable.MotherID = {0});", subjectID.ToString());
                }
                readSR = new SQLiteCommand(cmd, conMain).ExecuteReader();
                while (readSR.Read())
                {
                        string sourceName = TextUtils.ObjectToString(readSR["SourceName"]);
                        tResults.Add(new ExtSourceModel()
                        {
                            SourceID = TextUtils.ObjectToLong(readSR["SourceID"]),
                            ReposID = TextUtils.ObjectToLong(readSR["ReposID"]),
                            SourceName = sourceName,
                            SourceDetail = GetStringFromBlob(readSR.GetSQLiteBlob("Fields")),
                        }
                        );
                }
                readSR.Close();
            }
            catch (Exception _exception)
            {
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the RootsMagic file.", "Contact Fenvalix Support", _exception.Message, true, null);
            }
            // tResults is never null here. Every collected detail, including rows gathered before
            // an error, is turned from XML into a "Name: Value;  " summary by DeserializeFields.
            if(tResults != null)
            {
                foreach (ExtSourceModel item in tResults)
                {
                    item.SourceDetail = DeserializeFields(item.SourceDetail);
                }
            }
            return tResults;
        }

        /// <summary>
        /// Only origdate is used: DateField parses it with the config and dialog services and its
        /// StoredFormat is returned. The sortdate and formatedDate references, the size limit and
        /// the colon flag are left untouched.
        /// </summary>
        public override string GetStoredDate(string origdate, ref int sortdate, ref string formatedDate,
                                             int sizeLimit = 999, bool bUseColon = true)
        {
            DateField dateField = new DateField(origdate, _configService, _dialogService, true);

            return dateField.StoredFormat;
        }

        /// <summary>
        /// Returns a string value derived from the blob passed in the argument.  It determines
        /// the length of the string to be created by reading the length of the stream in the blob.
        /// It moves to the beginning of the stream, then writes the string to a byte array
        /// using the buffer field, creates a string from the byte array, closes the stream and
        /// returns the string value to the caller.
        /// </summary>
        /// <param name="blob">The blob being read for its string value.</param>
        /// <returns>The string reflecting the text value of the stream within the blob.</returns>
        private string GetStringFromBlob(SQLiteBlob blob)
        {
            byte[] buffer = new byte[blob.Length + 1];
            blob.Seek(0, SeekOrigin.Begin);
            blob.Read(buffer, 0, buffer.Length);
            // The blob is closed here, so callers must not read from it again.
            blob.Close();
            return Encoding.UTF8.GetString(buffer);
        }

        /// <summary>
        /// Opens a connection to a RootsMagic file and determines the RootsMagic version of the file.
        /// </summary>
        /// <param name="afilepath">A string containing the full file path to the file to be opened.</param>
        /// <returns>A boolean indicating success or failure in opening the file.</returns>
        public override bool Open(string afilepath)
        {
            //See if the file exists before trying to open it
            if (File.Exists(afilepath))
            {
                // FilePath is set before the connection opens, so the media path code and the
                // later steps see it even if opening fails.
                FilePath = afilepath;
                // Set the default for the case where upcoming attempts to get RM version  fail.
                if (string.Compare(Path.GetExtension(afilepath), ".rmtree", true) == 0)
                {
                    // A .rmtree extension, compared without regard to case, sets RM8 as the
                    // default. Other extensions keep the current value, which starts at 7.
                    rmVersion = (int)ERMVersion.RM8;
                }
                ExtFileType = EFileInterfaceType.RootsMagic;
                // Open a connection to the datafile
                var _result = ConnectionOpen(ConnectionString(FilePath));
                //Get the rootsmagic version - if fail, continue with default
                int temp = GetVersionFromConfig();
                // GetVersionFromConfig runs on the connection just opened. Its 0 result on failure
                // keeps the default.
                if (temp > 0)   // Anything else was an invalid value from the unexpected format
                {
                    rmVersion = temp;
                }
                // Keep the folder containing the RootsMagic file.
                programFolder = Path.GetDirectoryName(afilepath);

                // Returns whether the connection opened, even if the version lookup failed.
                return _result;
            }

            // A file that does not exist shows an error, clears FilePath and returns false without
            // touching the connection.
            _dialogService.ShowErrorMessage(string.Format("{0}\r\nDoes not exist.", afilepath), "Data File Error", ownerWindow: null);
            FilePath = "";
            return false;
        }

        /// <summary>
        /// Reads the file's schema version from ConfigTable rows with RecType 1. The text between
        /// &lt;Version&gt; and &lt;/Version&gt; in the decoded blob is cut to one or two leading
        /// characters and parsed. Returns 0 when a tag is absent, when the text does not parse, or
        /// when any exception occurs; an exception also shows an alert.
        /// </summary>
        public int GetVersionFromConfig()
        {
            int retval = 0;

            try
            {
                SQLiteDataReader readConfig = new SQLiteCommand("SELECT ConfigTable.RecType, ConfigTable.Title, DataRec as [DataBlob] FROM ConfigTable WHERE ConfigTable.RecType = 1", conMain).ExecuteReader();
                while (readConfig.Read())
                {
                    var configblob = readConfig.GetSQLiteBlob("DataBlob");
                    if (configblob != null)
                    {
                        string sConfigblob = GetStringFromBlob(configblob).Trim();
                        // Typically the data starts with!--<<RootsMagic XML>>--><Root><SoftwareCompatibilityVersion><version>8.0.0.1</version>
                        int start, end;

                        // Extract the opening version element
                        start = sConfigblob.IndexOf("<Version>");
                        if (start == -1)
                        {
                            LogUtil.Log("Invalid RootsMagic Version string", ELogPriority.Warning);
                            return retval;
                        }
                        // 9 is the length of "<Version>", so start now points at the first
                        // character of the value.
                        start += 9;

                        // Extract the closing version element.
                        end = sConfigblob.IndexOf("</Version>");
                        if (end == -1)
                        {
                            LogUtil.Log("Invalid RootsMagic Version string", ELogPriority.Warning);
                            return retval;
                        }
                        // Compute the length of the embedded data
                        int length = end - start;

                        // Assume the version element will never be more than 2 chars long.
                        string sVal = sConfigblob.Substring(start, length);
                        if (sVal[0] > '1')
                        {
                            sVal = sVal.Substring(0, 1);       // RM data versions, at least at the last week of 2020, are single digit (in the 30xxx number space)
                        }
                        else
                        {
                            sVal = sVal.Substring(0, 2);
                        }

                        // Each config row overwrites retval, so with several rows the last one
                        // parsed counts. The method returns early on the first row that lacks
                        // either tag.
                        if (int.TryParse(sVal, out retval))
                        {
                            LogUtil.Log(string.Format("RootsMagic File Version: {0}", retval), ELogPriority.Error);
                        }
                        else
                        {
                            retval = 0;
                            LogUtil.Log("Invalid RootsMagic Version string", ELogPriority.Warning);
                        }
                    }
                }
                return retval;
            }
            catch (Exception _exception)
            {
                LogUtil.Log("An exception occurred while reading version of RootsMagic data.", ELogPriority.Error);
                Fenvalix.Common.LogUtil.LogException(_exception);
                _dialogService.ShowAlertMessage("Fenvalix could not determine version of RootsMagic file.", "Error Reading RootsMagic File", null);
            }
            return 0;
        }
        /// <summary>
        /// Stores the maximum FamilyID, or 0 for an empty table thanks to ifnull. The methods below
        /// set the person, source and repository maximums the same way.
        /// </summary>
        protected override void SetFAMXREF()
        {
            SQLiteDataReader readPeople = new SQLiteCommand("SELECT ifnull(max(FamilyID),0) as MaxID FROM FamilyTable;", conMain).ExecuteReader();
            while (readPeople.Read())
            {
                MaxFamXREF = TextUtils.ObjectToLong(readPeople["MaxID"]);
            }
            readPeople.Close();
        }
        /// <summary>
        /// Maximum PersonID, read by FillDTMgrDataSet after the repository table loads.
        /// </summary>
        protected override void SetINDIXREF()
        {
            SQLiteDataReader readPeople = new SQLiteCommand("SELECT ifnull(max(PersonID),0) as MaxID FROM PersonTable;", conMain).ExecuteReader();
            while (readPeople.Read())
            {
                MaxIndiXREF = TextUtils.ObjectToLong(readPeople["MaxID"]);
            }
            readPeople.Close();
        }
        /// <summary>
        /// Maximum SourceID, or 0 when there are no sources.
        /// </summary>
        protected override void SetSOURXREF()
        {
            SQLiteDataReader readPeople = new SQLiteCommand("SELECT ifnull(max(SourceID),0) as MaxID FROM SourceTable;", conMain).ExecuteReader();
            while (readPeople.Read())
            {
                MaxSourXREF = TextUtils.ObjectToLong(readPeople["MaxID"]);
            }
            readPeople.Close();
        }
        /// <summary>
        /// Maximum AddressID over all address types, not only repositories.
        /// </summary>
        protected override void SetREPOXREF()
        {
            SQLiteDataReader readPeople = new SQLiteCommand("SELECT ifnull(max(AddressID),0) as MaxID FROM AddressTable;", conMain).ExecuteReader();
            while (readPeople.Read())
            {
                MaxRepoXREF = TextUtils.ObjectToLong(readPeople["MaxID"]);
            }
            readPeople.Close();
        }

        /// <summary>
        /// Turns a citation's Fields XML into "Name: Value;  " pairs for the non-empty values, in
        /// document order. Example: Page "12" and an empty Note give "Page: 12;  ". Empty input, or
        /// XML that fails to deserialize into CitationFields, returns an empty string.
        /// </summary>
        private string DeserializeFields(string fields)
        {
            XmlSerializer reader = new XmlSerializer(typeof(CitationFields));
            if(string.IsNullOrEmpty(fields))
            {
                return "";
            }
            // The fields value has a <?xml...> element at the top beginning in RM8 (at least) which breaks deserialization, so strip it
            int firstelem = fields.IndexOf("<Root>");
            // Text before <Root> is cut only when <Root> is not at position 0; a string that
            // starts with <Root> is kept whole.
            if(firstelem > 0)
            {
                fields = fields.Substring(firstelem);
            }
            // For consistency with the old storage, truncate after the </Root> element
            int lastelem = fields.IndexOf("</Root>");
            if (lastelem > 0)
            {
                // Keeps the text up to and including the 7 characters of "</Root>".
                fields = fields.Substring(0, lastelem + 7);
            }

            CitationFields output;
            // Read the input file into memory.
            using (TextReader stringReader = new StringReader(fields))
            {
                // Read and deserialize source elements
                try
                {
                    output = (CitationFields)reader.Deserialize(stringReader);
                }
                catch (Exception _exception)
                {
                    LogUtil.Log("An exception occurred while deserializing RootsMagic data.", ELogPriority.Error);
                    Fenvalix.Common.LogUtil.LogException(_exception);
                    // A deserialization error is logged and the citation contributes an empty
                    // detail.
                    return "";
                }
            }
            StringBuilder sb = new StringBuilder();
            if(output != null && output.Fields != null)
            {
                foreach (Field field in output.Fields)
                {
                    if (!string.IsNullOrEmpty(field.Value))
                    {
                        sb.Append(field.Name);
                        sb.Append(": ");
                        sb.Append(field.Value);
                        sb.Append(";  ");
                    }
                }
            }
            return sb.ToString();
        }
        /// <summary>
        /// Pairs a start index with an end index, for example the positions of an opening and a
        /// closing bracket in a footnote.
        /// </summary>
        internal struct bracketpair
        {
            internal int start;
            internal int end;

            internal bracketpair(int s, int e)
            {
                start = s;
                end = e;
            }
        }
    }
}
