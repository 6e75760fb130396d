/*
 * Builds Jet/Access SQL text for writing repository, person and source records into a Legacy
 * database, and runs lookups that turn names, paths and spouse pairs into the database's integer
 * IDs. The builders only return strings; they open no command themselves, while the lookup methods
 * run their queries on the open connection right away and close each reader before returning. Text
 * values are embedded between double quotes after TextUtils.QuoteDoubler, and several fields are
 * cut to a maximum length first. Lookup failures are either sent as warning ImportExportLogMessage
 * objects through Messenger.Default or returned as sentinel values such as 0 or -1. Fresh person
 * and marriage IDs come from a deleted-ID table when it has a row, otherwise from the current
 * maximum plus one.
 */
using System;
using System.Data.OleDb;
using System.Linq;
using System.Text;
using System.Windows;

using Fenvalix;
using Fenvalix.AccessSupport;
using Fenvalix.Common;

using DevExpress.Mvvm;
using DevExpress.XtraPrinting;
using DevExpress.XtraReports.Parameters;
using DevExpress.XtraReports.UI;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Returns an INSERT when Repos.IDAR is zero or negative and an UPDATE of that IDAR
        /// otherwise. The truncated values are written back into Repos's own properties before any
        /// SQL is built, so the caller sees the shortened text afterwards. AddrNotes is the only
        /// text field that is not length-limited.
        /// </summary>
        private string GetLegacyReposSQLString(CRepository Repos)
        {
            //Check and trim string lengths
            Repos.AddrName = LimitStringLength(Repos.AddrName, 255);
            Repos.Address1 = LimitStringLength(Repos.Address1, 50);
            Repos.Address2 = LimitStringLength(Repos.Address2, 50);
            Repos.City = LimitStringLength(Repos.City, 50);
            Repos.State = LimitStringLength(Repos.State, 50);
            Repos.ZipCode = LimitStringLength(Repos.ZipCode, 50);
            Repos.Country = LimitStringLength(Repos.Country, 50);
            Repos.Phone1 = LimitStringLength(Repos.Phone1, 50);
            Repos.Phone2 = LimitStringLength(Repos.Phone2, 50);
            Repos.Email = LimitStringLength(Repos.Email, 255);
            Repos.HomePage = LimitStringLength(Repos.HomePage, 255);

            StringBuilder strBldr = new StringBuilder();

            // Insert path: every column gets a value, empty strings included, and Kind is fixed to
            // 2 so the new row matches the Kind filter used by the UPDATE branch.
            if (Repos.IDAR <= 0)
            {
                strBldr.Append("INSERT INTO tblAR(AddrName, Address1, Address2, City, State, ZipCode, Country, Phone1, Phone2, Email, HomePage, AddrNotes, Kind) VALUES(\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.AddrName));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Address1));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Address2));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.City));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.State));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.ZipCode));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Country));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Phone1));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Phone2));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.Email));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.HomePage));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(Repos.AddrNotes));
                strBldr.Append("\", 2)");
            }
            else
            {
                // Update path: only non-empty fields are added, so a blank property leaves the
                // stored column unchanged rather than clearing it. AddrName always comes first
                // without a leading comma, which is why every later field starts with ", ".
                strBldr.Append("UPDATE tblAR SET ");
                if (!string.IsNullOrEmpty(Repos.AddrName))
                {
                    strBldr.Append(string.Format("AddrName = \"{0}\"", TextUtils.QuoteDoubler(Repos.AddrName)));
                }
                else
                {
                    // A blank name is replaced by a fixed label, so the SET list is never empty
                    // and the commas of later fields always follow a real assignment.
                    strBldr.Append("AddrName = \"Unnamed Repository\"");
                }
                if (!string.IsNullOrEmpty(Repos.Address1))
                {
                    strBldr.Append(string.Format(", Address1 = \"{0}\"", TextUtils.QuoteDoubler(Repos.Address1)));
                }
                if (!string.IsNullOrEmpty(Repos.Address2))
                {
                    strBldr.Append(string.Format(", Address2 = \"{0}\"", TextUtils.QuoteDoubler(Repos.Address2)));
                }
                if (!string.IsNullOrEmpty(Repos.City))
                {
                    strBldr.Append(string.Format(", City = \"{0}\"", TextUtils.QuoteDoubler(Repos.City)));
                }
                if (!string.IsNullOrEmpty(Repos.State))
                {
                    strBldr.Append(string.Format(", State = \"{0}\"", TextUtils.QuoteDoubler(Repos.State)));
                }
                if (!string.IsNullOrEmpty(Repos.ZipCode))
                {
                    strBldr.Append(string.Format(", ZipCode = \"{0}\"", TextUtils.QuoteDoubler(Repos.ZipCode)));
                }
                if (!string.IsNullOrEmpty(Repos.Country))
                {
                    strBldr.Append(string.Format(", Country = \"{0}\"", TextUtils.QuoteDoubler(Repos.Country)));
                }
                if (!string.IsNullOrEmpty(Repos.Phone1))
                {
                    strBldr.Append(string.Format(", Phone1 = \"{0}\"", TextUtils.QuoteDoubler(Repos.Phone1)));
                }
                if (!string.IsNullOrEmpty(Repos.Phone2))
                {
                    strBldr.Append(string.Format(", Phone2 = \"{0}\"", TextUtils.QuoteDoubler(Repos.Phone2)));
                }
                if (!string.IsNullOrEmpty(Repos.Email))
                {
                    strBldr.Append(string.Format(", Email = \"{0}\"", TextUtils.QuoteDoubler(Repos.Email)));
                }
                if (!string.IsNullOrEmpty(Repos.HomePage))
                {
                    strBldr.Append(string.Format(", HomePage = \"{0}\"", TextUtils.QuoteDoubler(Repos.HomePage)));
                }
                if (!string.IsNullOrEmpty(Repos.AddrNotes))
                {
                    strBldr.Append(string.Format(", AddrNotes = \"{0}\"", TextUtils.QuoteDoubler(Repos.AddrNotes)));
                }

                // The row must match both IDAR and KIND = 2; an IDAR that belongs to a row of
                // another kind updates nothing.
                strBldr.Append(string.Format(" WHERE IDAR = {0} AND KIND = 2;", Repos.IDAR));
            }
            return strBldr.ToString();

        }

        /// <summary>
        /// Returns a single INSERT into tblIR that uses Person.IDIR as given, so the caller must
        /// already hold a free ID. Building the string is not free of side effects: AddLocation is
        /// called for the birth and death places before the text is assembled.
        /// </summary>
        private object GetLegacyPersonSQLString(CPerson Person)
        {
            int gender = 0;
            string sylData = null;
            string strSoundedSurname = "";
            string soundedSurName = Person.Surname;
            // Person.Sex must not be null, because ToUpper is called on it. Matching ignores case,
            // so "m" maps to Male; anything other than M or F, including an empty string, maps to
            // Neuter.
            string strSex = Person.Sex;

            if (strSex.ToUpper() == "M")
            {
                gender = (int) Gender.Male;
            }
            else if (strSex.ToUpper() == "F")
            {
                gender = (int)Gender.Female;
            }
            else
            {
                gender = (int)Gender.Neuter;
            }

            // Both sort values start at -99999999 and keep it when the matching year string is
            // null or empty; in that case the stored date text stays "".
            int birthDate = -99999999;
            int deathDate = -99999999;
            string strBirthD = "";
            string strDeathD = "";

            if (!string.IsNullOrEmpty(Person.BirthYear)) {
                // The sort value from getSortDate is passed by ref to GetStoredDate, so
                // GetStoredDate may replace it as well as return the display text. The same
                // sylData variable is reused for the death date.
                birthDate = TextUtils.ObjectToInt(MCommon.getSortDate(Person.BirthYear));
                strBirthD = GetStoredDate(Person.BirthYear, ref birthDate, ref sylData);
            }
            if (!string.IsNullOrEmpty(Person.DeathYear)) {
                deathDate = TextUtils.ObjectToInt(MCommon.getSortDate(Person.DeathYear));
                strDeathD = GetStoredDate(Person.DeathYear, ref deathDate, ref sylData);
            }

            // GetSoundex both fills its ref argument and returns a value; the return value is the
            // one kept.
            strSoundedSurname = MCommon.GetSoundex(soundedSurName, ref strSoundedSurname);
            int intLiving = Person.IsLiving ? 1 : 0;

            // Date text is cut to 100 characters after GetStoredDate has formatted it.
            strBirthD = LimitStringLength(strBirthD, 100);
            strDeathD = LimitStringLength(strDeathD, 100);

            // A location lookup or insert happens here for each place, even when the person row is
            // never executed. The returned IDs go into IDLRBirth and IDLRDeath unquoted.
            long idlrlBirth = AddLocation(Person.BirthLoc, 0);
            long idlrlDeath = AddLocation(Person.DeathLoc, 0);

            // One DateTime.Now value feeds both the date integer and the time text, so Added and
            // Updated get identical stamps.
            DateTime currDateTime = DateTime.Now;
            int iCurrentDateAsInt = TextUtils.MakeDateInt(currDateTime, EDateOrder.Hungarian, false);
            // Hours and minutes are zero-padded to two digits, for example 9:05 becomes "09:05".
            string strCurrentTime = $"{currDateTime.Hour.ToString("D2") }:{ currDateTime.Minute.ToString("D2")}";

            // Value order must follow the column list. Person.Suffix is written into the Title
            // column, and the soundex and date strings are embedded without QuoteDoubler. Numeric
            // values, including both location IDs, are unquoted.
            return " INSERT INTO tblIR (  IDIR,  Surname,  GivenName,  Prefix,  Title,  SoundsLike,  Gender,  BirthD,  BirthSD,  IDLRBirth,  DeathD,  DeathSD,  IDLRDeath,  Notes,  UserRef,  AncestralRef,  Added,  AddedTime,  Updated,  UpdatedTime,  Living )  Values (  " + TextUtils.ObjectToString(Person.IDIR) + ",\"" + TextUtils.QuoteDoubler(Person.Surname) + "\", \"" + TextUtils.QuoteDoubler(Person.Given) + "\", \"" + TextUtils.QuoteDoubler(Person.Prefix) + "\", \"" + TextUtils.QuoteDoubler(Person.Suffix) + "\", \"" + strSoundedSurname + "\", " + TextUtils.ObjectToString(gender) + ", \"" + strBirthD + "\", " + TextUtils.ObjectToString(birthDate) + ", " + idlrlBirth + ", \"" + strDeathD + "\", " + TextUtils.ObjectToString(deathDate) + ", " + idlrlDeath + ", \"" + TextUtils.QuoteDoubler(Person.Remarks) + "\", \"" + TextUtils.QuoteDoubler(Person.RefNo) + "\", \"" + TextUtils.QuoteDoubler(Person.AFN) + "\", " + TextUtils.ObjectToString(iCurrentDateAsInt) + ", \"" + strCurrentTime + "\", " + TextUtils.ObjectToString(iCurrentDateAsInt) + ", \"" + strCurrentTime + "\", " + TextUtils.ObjectToString(intLiving) + ") ";
        }

        /// <summary>
        /// Returns an UPDATE when bUpdate is true and otherwise an INSERT whose column list depends
        /// on mDBVersion. Like the repository builder, it writes truncated values back into the
        /// source object; tPublisher and SrcNote are not length-limited.
        /// </summary>
        private object GetLegacySrcSQLString(CSource source, bool bUpdate)
        {
            StringBuilder strBldr = new StringBuilder();

            //Check and trim string lengths
            source.SourceLabel = LimitStringLength(source.SourceLabel, 255);
            source.SourceTitle = LimitStringLength(source.SourceTitle, 255);
            source.tAuthor = LimitStringLength(source.tAuthor, 255);
            source.SrcCallNum = LimitStringLength(source.SrcCallNum, 255);
            source.SrcRollNum = LimitStringLength(source.SrcRollNum, 255);
            source.SrcMPub = LimitStringLength(source.SrcMPub, 255);
            source.FilingRef = LimitStringLength(source.FilingRef, 50);

            // Location takes priority for the URL column; source.URL is used only when Location is
            // null or empty.
            string strURL = source.Location;
            if (string.IsNullOrEmpty(strURL) && !string.IsNullOrEmpty(source.URL))
            {
                strURL = source.URL;
            }

            // The type index is computed for both branches even though the update uses it only
            // conditionally.
            int sourceTypeIndex = GetSourceTypeIndex(source.SrcType, source.SourceTitle);

            if (bUpdate)
            {
                // Update path: SrcName is always set first, falling back to SourceTitle when
                // SourceLabel is blank, so later fields can all begin with ", ".
                strBldr.Append("UPDATE tblSR SET ");
                if (!string.IsNullOrEmpty(source.SourceLabel))
                {
                    strBldr.Append(string.Format("SrcName = \"{0}\"", TextUtils.QuoteDoubler(source.SourceLabel)));
                }
                else
                {
                    strBldr.Append(string.Format("SrcName = \"{0}\"", TextUtils.QuoteDoubler(source.SourceTitle)));
                }
                if (!string.IsNullOrEmpty(source.SourceTitle))
                {
                    strBldr.Append(string.Format(", SrcTitle = \"{0}\"", TextUtils.QuoteDoubler(source.SourceTitle)));
                }
                if (!string.IsNullOrEmpty(source.tAuthor))
                {
                    strBldr.Append(string.Format(", SrcAuthor = \"{0}\"", TextUtils.QuoteDoubler(source.tAuthor)));
                }
                if (!string.IsNullOrEmpty(source.tPublisher))
                {
                    strBldr.Append(string.Format(", SrcPubl = \"{0}\"", TextUtils.QuoteDoubler(source.tPublisher)));
                }
                if (!string.IsNullOrEmpty(source.SrcNote))
                {
                    strBldr.Append(string.Format(", SrcNote = \"{0}\"", TextUtils.QuoteDoubler(source.SrcNote)));
                }
                // IDAR and IDST are written as quoted text here, while the insert path writes them
                // bare.
                if (source.IDAR > 0)
                {
                    strBldr.Append(string.Format(", IDAR = \"{0}\"", source.IDAR.ToString()));
                }
                // IDST is changed only when a positive index was found and SrcType is empty; a
                // source with a non-empty SrcType keeps its stored IDST.
                if (sourceTypeIndex > 0 && string.IsNullOrEmpty(source.SrcType))
                {
                    strBldr.Append(string.Format(", IDST = \"{0}\"", sourceTypeIndex.ToString()));
                }
                if (!string.IsNullOrEmpty(source.FilingRef))
                {
                    strBldr.Append(string.Format(", FilingRef = \"{0}\"", TextUtils.QuoteDoubler(source.FilingRef)));
                }
                if (!string.IsNullOrEmpty(source.SrcCallNum))
                {
                    strBldr.Append(string.Format(", SrcCallNum = \"{0}\"", TextUtils.QuoteDoubler(source.SrcCallNum)));
                }
                // Version gates: 871 and above may set URL, below 778 may set SrcMPub and
                // SrcRollNum, and 778 through 870 sets none of these three.
                if (mDBVersion >= 871)
                {
                    if (!string.IsNullOrEmpty(strURL))
                    {
                        strBldr.Append(string.Format(", URL = \"{0}\"", TextUtils.QuoteDoubler(strURL)));
                    }
                }
                else if (mDBVersion < 778)
                {
                    if (!string.IsNullOrEmpty(source.SrcMPub))
                    {
                        strBldr.Append(string.Format(", SrcMPub = \"{0}\"", TextUtils.QuoteDoubler(source.SrcMPub)));
                    }
                    if (!string.IsNullOrEmpty(source.SrcRollNum))
                    {
                        strBldr.Append(string.Format(", SrcRollNum = \"{0}\"", TextUtils.QuoteDoubler(source.SrcRollNum)));
                    }
                }

                // The row is located by source.ExternalID, not by any other ID field on the
                // source.
                strBldr.Append(string.Format(" WHERE IDSR = {0};", source.ExternalID.ToString()));
                return strBldr.ToString();
            }

            // Four column lists cover the version ranges 871+, 778–870, 765–777 and below 765. The
            // values appended below must keep exactly the same order and count for each range.
            if (mDBVersion >= 871)
            {
                strBldr.Append("INSERT INTO tblSR(SrcName, SrcTitle, SrcAuthor, SrcPubl, SrcNote, IDAR, FilingRef, SrcCallNum, UseStandard, IDST, [URL]) VALUES(\"");
            }
            else if (mDBVersion >= 778)
            {
                strBldr.Append("INSERT INTO tblSR(SrcName, SrcTitle, SrcAuthor, SrcPubl, SrcNote, IDAR, FilingRef, SrcCallNum, UseStandard, IDST) VALUES(\"");
            }
            else if (mDBVersion >= 765)
            {
                strBldr.Append("INSERT INTO tblSR(SrcName, SrcTitle, SrcAuthor, SrcPubl, SrcNote, IDAR, FilingRef, SrcCallNum, SrcMPub, SrcRollNum, UseStandard, IDST) VALUES(\"");
            }
            else
            {
                strBldr.Append("INSERT INTO tblSR(SrcName, SrcTitle, SrcAuthor, SrcPubl, SrcNote, IDAR, FilingRef, SrcCallNum, SrcMPub, SrcRollNum, IDST) VALUES(\"");
            }

            strBldr.Append(TextUtils.QuoteDoubler(source.SourceLabel));
            strBldr.Append("\",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.SourceTitle));
            strBldr.Append("\",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.tAuthor));
            strBldr.Append("\",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.tPublisher));
            strBldr.Append("\",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.SrcNote));
            strBldr.Append("\",");
            // IDAR is emitted without surrounding quotes, closing the quoted note and opening the
            // quoted FilingRef.
            strBldr.Append(TextUtils.QuoteDoubler(source.IDAR.ToString()));
            strBldr.Append(",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.FilingRef));
            strBldr.Append("\",\"");
            strBldr.Append(TextUtils.QuoteDoubler(source.SrcCallNum));
            if (mDBVersion < 778)
            {
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(source.SrcMPub));
                strBldr.Append("\",\"");
                strBldr.Append(TextUtils.QuoteDoubler(source.SrcRollNum));
            }
            // UseStandard exists only from 765, and its value is always 1. For version 800 the
            // tail reads "callnum", 1, idst); for version 700 it reads "rollnum",idst).
            strBldr.Append(mDBVersion >= 765 ? "\", 1, " : "\",");
            strBldr.Append(sourceTypeIndex.ToString());
            // Only 871+ adds the quoted URL as the last value, matching the [URL] column of that
            // list.
            if (mDBVersion >= 871)
            {
                strBldr.Append(",\"");
                strBldr.Append(TextUtils.QuoteDoubler(strURL));
                strBldr.Append("\")");
            }
            else
            {
                strBldr.Append(")");
            }

            return strBldr.ToString();
        }

        /// <summary>
        /// Returns the IDLR of the first tblLR row whose Location equals the given text. It returns
        /// 0 when no row matches or the query throws, and 1 when location is null or empty.
        /// </summary>
        private int GetLocationID(string location)
        {
            int locationID = 0;
            if (string.IsNullOrEmpty(location))
            {
                return 1;
            }
            // The 255-character cut is applied before Trim, so leading spaces count toward the
            // limit.
            if (location.Length > 255)
            {
                location = location.Substring(0, 255);
            }

            string strSQL = "SELECT * FROM tblLR WHERE [Location] = \"" + TextUtils.QuoteDoubler(location.Trim()) + "\"";
            OleDbCommand insertCommand = new OleDbCommand(strSQL, conMain);

            // Errors are logged as a warning carrying the SQL text and are not rethrown, so the
            // caller only sees the 0 result.
            try
            {
                OleDbDataReader reader = insertCommand.ExecuteReader();

                if (reader.Read())
                {
                    locationID = TextUtils.ObjectToInt(reader["IDLR"]);
                }
                reader.Close();
            }
            catch (Exception ex)
            {
                var msg = new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Warning,
                    Description = "Error getting location ID from Legacy.",
                    TechInfo = $"Get Location ID Error... SQL String: {strSQL}",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Import : EDataTransferType.Export
                };
                Messenger.Default.Send(msg);
                locationID = 0;
            }
            return locationID;
        }

        /// <summary>
        /// Finds the first tblMR row for the exact husband and wife pair, sets id from its ID
        /// column and returns its IDMR. When no row matches it returns -1 and leaves id unchanged.
        /// It does not swap roles, so the pair (wife, husband) is a different lookup.
        /// </summary>
        private int GetMarriageEvent(long idirHusb, long idirWife, ref long id)
        {
            int intResult = -1;
            OleDbCommand getCommand = conMain.CreateCommand();
            getCommand.CommandText = string.Format("SELECT * FROM tblMR WHERE tblMR.IDIRHusb={0} AND tblMR.IDIRWife={1}", idirHusb, idirWife);
            OleDbDataReader rdr = getCommand.ExecuteReader();
            if (rdr.Read())
            {
                id = TextUtils.ObjectToInt(rdr["ID"]);
                intResult = TextUtils.ObjectToInt(rdr["IDMR"]);
                rdr.Close();
                return intResult;
            }
            else
            {
                rdr.Close();
                return intResult;
            }
        }

        /// <summary>
        /// ptype is pasted after "IDIR" to form the column name, so "Husb" counts rows by IDIRHusb.
        /// Any query error is logged and the count stays 0.
        /// </summary>
        internal int GetMRCount(long idir, string ptype)
        {
            int _count = 0;
            OleDbCommand getCommand = conMain.CreateCommand();
            try
            {
                getCommand.CommandText = string.Format("SELECT COUNT(*) FROM tblMR WHERE IDIR{0} = {1}", ptype, idir);
                _count = TextUtils.ObjectToInt(getCommand.ExecuteScalar());
            }
            catch (Exception ex)
            {
                var msg = new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Warning,
                    Description = "Error checking marriage count in Legacy.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Import : EDataTransferType.Export
                };
                Messenger.Default.Send(msg);
            }
            return _count;
        }

        /// <summary>
        /// Fills the out-style refs from the tblMR row with the given IDMR. A partner ID of zero or
        /// less gets surname "Unknown" and an empty given name. Returns true only if at least one
        /// partner has a positive ID, and false when no row is found; in that case every ref keeps
        /// its incoming value.
        /// </summary>
        private bool getMRdetails(long mrin, ref long idirHusb, ref string snameHusb, ref string gnameHusb, ref long idirWife, ref string snameWife, ref string gnameWife)
        {
            OleDbCommand getCommand = conMain.CreateCommand();
            getCommand.CommandText = string.Format("SELECT IDIRHusb, HusbSurname, HusbGivenName, IDIRWife, WifeSurname, WifeGivenName FROM tblMR WHERE IDMR={0}", mrin);
            OleDbDataReader rdr = getCommand.ExecuteReader();
            bool bResult = false;
            // If several rows share the IDMR, each pass overwrites the refs, so the last row's
            // values remain, while bResult stays true once any row had a positive partner.
            while (rdr.Read())
            {
                idirHusb = TextUtils.ObjectToInt(rdr["IDIRHusb"]);
                if (idirHusb <= 0)
                {
                    snameHusb = "Unknown";
                    gnameHusb = "";
                }
                else
                {
                    snameHusb = rdr["HusbSurname"].ToString();
                    gnameHusb = rdr["HusbGivenName"].ToString();
                    bResult = true;
                }
                idirWife = TextUtils.ObjectToInt(rdr["IDIRWife"]);
                if (idirWife <= 0)
                {
                    snameWife = "Unknown";
                    gnameWife = "";
                }
                else
                {
                    snameWife = TextUtils.ObjectToString(rdr["WifeSurname"]);
                    gnameWife = TextUtils.ObjectToString(rdr["WifeGivenName"]);
                    bResult = true;
                }
            }
            rdr.Close();
            return bResult;
        }

        /// <summary>
        /// Returns a person ID to use next. When mbLegacyReuseRIN is set and tblXI has a row, that
        /// row's DeletedID is returned. Otherwise it returns the current maximum plus one.
        /// </summary>
        public int GetNextIDIR()
        {
            OleDbCommand getCommand = conMain.CreateCommand();
            getCommand.CommandText = "Select * FROM tblXI";

            OleDbDataReader rdr = getCommand.ExecuteReader();

            int iResult = 0;
            // May not find anything in the deleted persons table, and in that case go on.
            if (mbLegacyReuseRIN && rdr.Read())
            {
                LogUtil.Log("Legacy option set to reuse deleted RINs.");
                iResult = TextUtils.ObjectToInt(rdr["DeletedID"]);
                rdr.Close();
                return iResult;
            }
            rdr.Close();
            iResult = MaxLegacyPeopleIDGet();

            // Any maximum below 1 is treated as 0, so the result is at least 1: a maximum of 41
            // gives 42, and an empty table giving 0 yields 1.
            if (iResult == 0 | iResult < 1)
            {
                iResult = 0;
            }
            iResult += 1;
            return iResult;
        }

        /// <summary>
        /// Same scheme as GetNextIDIR for marriages, using tblXM and MaxLegacyMarriageIDGet. Here a
        /// deleted ID is reused whenever tblXM has a row, with no option check.
        /// </summary>
        public int GetNextMDIR()
        {

            OleDbCommand getCommand = conMain.CreateCommand();
            getCommand.CommandText = "Select * FROM tblXM";

            OleDbDataReader rdr = getCommand.ExecuteReader();

            int iResult = 0;
            if (rdr.Read())
            {
                // May not find anything in the deleted events table, and in that case go on.
                iResult = TextUtils.ObjectToInt(rdr["DeletedID"]);
                rdr.Close();
                return iResult;
            }
            rdr.Close();

            iResult = MaxLegacyMarriageIDGet();
            // A maximum of 0 or less gives 1; a maximum of 17 gives 18.
            if (iResult == 0 | iResult < 1)
            {
                iResult = 0;
            }
            iResult += 1;
            return iResult;
        }

        /// <summary>
        /// Returns the IDBP of the first tblBP row whose PicPath matches exactly, or -1 when there
        /// is no match or the query fails. This query runs on Connection, whereas the other lookups
        /// use conMain.
        /// </summary>
        internal int GetPathID(string PicPath)
        {
            int pathID = -1;
            try
            {
                OleDbCommand getCommand = Connection.CreateCommand();

                getCommand.CommandText = string.Format("SELECT * FROM tblBP WHERE PicPath=\"{0}\"", TextUtils.QuoteDoubler(PicPath));

                OleDbDataReader dr = getCommand.ExecuteReader();
                if (dr.Read())
                {
                    pathID = TextUtils.ObjectToInt(dr["IDBP"]);
                    dr.Close();
                    return pathID;
                }
                dr.Close();
            }
            catch (Exception ex)
            {
                var msg = new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Warning,
                    Description = $"Error checking file path list ({PicPath}) in Legacy.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Import : EDataTransferType.Export
                };
                Messenger.Default.Send(msg);
            }
            // Reached both after a failed search and after a logged exception, so -1 alone does
            // not tell the caller which one happened.
            return -1;
        }
    }
}
