/*
 * Reads genealogy records out of a Legacy database over the OLE DB connections conMain and
 * Connection, and maps them into the program's person, source, repository and media models.
 * FillPersonStruct and FillSourceFromRow work on DataRows loaded elsewhere. The GetReaderFor
 * methods return open OleDbDataReaders that the caller must read and close. Where a method catches
 * an error, it sends an ImportExportLogMessage through the DevExpress Messenger, tagged export or
 * import from mbDocumentExportInProgress. The reader and source-type methods then rethrow, while
 * the repository lookups return a CRepository instead. GetMediaLinks collects media by calling
 * InputMediaLinks once per numeric owner type, appending every hit to one shared list.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using DevExpress.Mvvm;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Text;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Copies one person row into a CPerson. Text columns pass through
        /// TextUtils.ObjectToString, and the date columns go through modDateRoutines.DisplayDate.
        /// It may also trigger marriage processing and build a last-update timestamp from two
        /// separate date and time columns.
        /// </summary>
        protected override void FillPersonStruct(CPerson person, DataRow pRow)
        {
            person.UniqueID = TextUtils.ObjectToString(pRow["UniqueID"]);
            person.LinkedID = TextUtils.ObjectToString(pRow["LinkedID"]);
            // IDIR is the numeric form of LinkedID, so it is only as good as
            // TextUtils.ObjectToInt's handling of a non-numeric or empty LinkedID.
            person.IDIR = TextUtils.ObjectToInt(person.LinkedID);

            person.Given = TextUtils.ObjectToString(pRow["Given"]);
            person.Prefix = TextUtils.ObjectToString(pRow["Prefix"]);
            person.Suffix = TextUtils.ObjectToString(pRow["Suffix"]);
            person.Surname = TextUtils.ObjectToString(pRow["Surname"]);
            person.BirthYear = modDateRoutines.DisplayDate(pRow["BirthYear"]);
            person.BirthLoc = TextUtils.ObjectToString(pRow["BirthLoc"]);
            person.DeathYear = modDateRoutines.DisplayDate(pRow["DeathYear"]);
            person.DeathLoc = TextUtils.ObjectToString(pRow["DeathLoc"]);
            // For these optional columns a DBNull is replaced by an empty string before
            // conversion, so the person never carries DBNull.Value.
            person.AFN = TextUtils.ObjectToString(Convert.IsDBNull(pRow["AFN"]) ? "" : pRow["AFN"]);
            person.RefNo = TextUtils.ObjectToString(Convert.IsDBNull(pRow["RefNo"]) ? "" : pRow["RefNo"]);
            person.FSID = TextUtils.ObjectToString(Convert.IsDBNull(pRow["FSID"]) ? "" : pRow["FSID"]);
            person.UID = TextUtils.ObjectToString(Convert.IsDBNull(pRow["UID"]) ? "" : pRow["UID"]);
            person.Remarks = TextUtils.ObjectToString(Convert.IsDBNull(pRow["Remarks"]) ? "" : pRow["Remarks"]);


            // A missing Sex is treated as 2, which lands in the default branch. The result is 0
            // gives "M", 1 gives "F", and anything else, including null, gives "?".
            int iSex = TextUtils.ObjectToInt(Convert.IsDBNull(pRow["Sex"]) ? 2 : pRow["Sex"]);
            switch (iSex)
            {
                case 0:
                    person.Sex = "M";
                    break;
                case 1:
                    person.Sex = "F";
                    break;
                default:
                    person.Sex = "?";
                    break;
            }
            // A person whose row has no MarriageYear text goes through ProcessMarriagesByID with a
            // null second argument.
            if (string.IsNullOrEmpty(TextUtils.ObjectToString(pRow["MarriageYear"])))
            {
                ProcessMarriagesByID(person, null);
            }
            // iTmp and sTmp stay 0 and "" when their columns are DBNull, which keeps the
            // update-date block below from running.
            int iTmp = 0;
            int iHr;
            int iMn;
            string sTmp = "";
            // The direct casts require UpdtdDate to come back as an Int32 and UpdtdTime as a
            // string. A different column type throws here rather than being converted.
            if (!Convert.IsDBNull(pRow["UpdtdDate"])) iTmp = (int)pRow["UpdtdDate"];
            if (!Convert.IsDBNull(pRow["UpdtdTime"])) sTmp = (string)pRow["UpdtdTime"];
            // Only date values above 1000 are converted. For smaller or missing values, UpdateDate
            // is left as it was.
            if (iTmp > 0x3e8)
            {
                // If DateTimeUtils.DateTimeFromLong yields null, the date falls back to
                // DateTime.MinValue before any hours or minutes are added.
                person.UpdateDate = (DateTimeUtils.DateTimeFromLong(iTmp) ?? DateTime.MinValue);
                // The time text needs more than four characters. Characters 0-1 are read as hours
                // and 3-4 as minutes; for example "14:35" adds 14 hours and 35 minutes. A part
                // that does not parse is skipped on its own.
                if (!string.IsNullOrEmpty(sTmp) && sTmp.Length > 0x4)
                {
                    if (int.TryParse(sTmp.Substring(0, 0x2), out iHr))
                        person.UpdateDate = person.UpdateDate.AddHours(iHr);
                    if (int.TryParse(sTmp.Substring(0x3, 0x2), out iMn))
                        person.UpdateDate = person.UpdateDate.AddMinutes(iMn);
                }
            }
        }


        /// <summary>
        /// Returns an open reader over the tblCR rows (IDCR, IDMR, IDIR) linked to the marriage
        /// mrin. The caller owns the reader and must close it. It returns null for a null or empty
        /// mrin.
        /// </summary>
        public IDataReader GetReaderForChildren(string mrin)
        {
            OleDbDataReader pReader;


            if (!string.IsNullOrEmpty(mrin))
            {
                try
                {
                    var pCmd = conMain.CreateCommand();
                    pCmd.CommandText = "SELECT IDCR, IDMR, IDIR FROM tblCR WHERE IDMR=?";
                    // long.Parse throws on a non-numeric mrin. That exception is caught below,
                    // logged and rethrown like a database error.
                    pCmd.Parameters.AddWithValue("@IDMR", long.Parse(mrin));
                    // The reader is returned while still open on conMain, so conMain must stay
                    // open until the caller finishes with it.
                    pReader = pCmd.ExecuteReader();
                    return pReader;
                }
                catch (Exception ex)
                {
                    var report = new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error reading children from Legacy. Marriage: {0} ", mrin.ToString()),
                        TechInfo = @"",
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                    };

                    // The log message is broadcast to any Messenger recipients registered for
                    // ImportExportLogMessage before the exception is rethrown to the caller.
                    Messenger.Default.Send(report);
                    // The caller sees the original exception after it has already been logged, so
                    // a caller that also logs will record it twice.
                    throw ex;
                }
            }
            else return null;

        }

        /// <summary>
        /// Returns an open reader over every tblMR row in which the person idir is either the
        /// husband or the wife, with each side's order and name columns. It returns null for a null
        /// or empty idir.
        /// </summary>
        public IDataReader GetReaderForMarriages(string idir)
        {
            OleDbDataReader pReader;


            if (!string.IsNullOrEmpty(idir))
            {
                try
                {
                    var pCmd = conMain.CreateCommand();
                    pCmd.CommandText = "SELECT ID, IDMR, IDIRHusb, HusbOrder, HusbSurname, HusbGivenName, IDIRWife, WifeOrder, WifeSurname, WifeGivenName " +
                                       "FROM tblMR WHERE tblMR.IDIRHusb=? OR tblMR.IDIRWife=?";
                    long personID = long.Parse(idir);
                    // OLE DB binds '?' placeholders by position, not by name, so the same ID is
                    // added twice: once for the husband test and once for the wife test, in that
                    // order.
                    pCmd.Parameters.AddWithValue("@IDIRHusb", personID);
                    pCmd.Parameters.AddWithValue("@IDIRWife", personID);
                    pReader = pCmd.ExecuteReader();
                    return pReader;
                }
                catch (Exception ex)
                {
                    var report = new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error reading marriages from Legacy.   {0}", idir.ToString()),
                        TechInfo = @"",
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                    };

                    Messenger.Default.Send(report);
                    throw ex;
                }
            }
            else return null;

        }

        /// <summary>
        /// Returns an open reader over the tblCR rows in which idir appears as a child, giving the
        /// IDMR of each parents' marriage. The caller must close it. It returns null for a null or
        /// empty idir.
        /// </summary>
        public IDataReader GetReaderForParents(string idir)
        {
            OleDbDataReader pReader;


            if (!string.IsNullOrEmpty(idir))
            {

                try
                {
                    var pCmd = conMain.CreateCommand();
                    pCmd.CommandText = "SELECT IDCR, IDMR, IDIR FROM tblCR WHERE IDIR=?";
                    pCmd.Parameters.AddWithValue("@IDIR", long.Parse(idir));
                    pReader = pCmd.ExecuteReader();
                    return pReader;
                }
                catch (Exception ex)
                {
                    var report = new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting Legacy reader for parents.  Person: {0} ", idir.ToString()),
                        TechInfo = @"",
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                    };

                    Messenger.Default.Send(report);
                    throw ex;
                }
            }
            else return null;
        }
        /// <summary>
        /// Loads one repository from tblAR by its IDAR. A found row fills every address and contact
        /// field. When no row is found or the ID is below 1, it returns a repository whose IDAR is
        /// 0. Errors are logged and not rethrown.
        /// </summary>
        public override CRepository GetRepositoryByID(long IDAR)
        {
            CRepository repo = new CRepository();
            // repoNull starts with IDAR 0 and becomes the returned object in both the not-found
            // and found cases; when a row is read its fields are overwritten from that row.
            CRepository repoNull = new CRepository()
            {
                IDAR = 0
            };

            // IDs of 0 or below skip the query entirely and give the IDAR 0 result.
            if (IDAR >= 1)
            {
                try
                {
                    var pCmd = Connection.CreateCommand();
                    // The ID is written into the SQL text instead of bound as a parameter; it is a
                    // long, so only digits and an optional minus sign can appear.
                    pCmd.CommandText = string.Format("SELECT * FROM tblAR WHERE tblAR.IDAR = {0}", IDAR.ToString());
                    OleDbDataReader pReader = pCmd.ExecuteReader();
                    if (pReader.Read())
                    {
                        // Each text field has DBNull turned into "" and then passes through
                        // TextUtils.QuoteDoubler, so the stored values are already quote-doubled
                        // for later output.
                        repoNull.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["AddrName"]) ? "" : pReader["AddrName"]));
                        repoNull.Address1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Address1"]) ? "" : pReader["Address1"]));
                        repoNull.Address2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Address2"]) ? "" : pReader["Address2"]));
                        repoNull.City = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["City"]) ? "" : pReader["City"]));
                        repoNull.State = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["State"]) ? "" : pReader["State"]));
                        repoNull.ZipCode = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["ZipCode"]) ? "" : pReader["ZipCode"]));
                        repoNull.Country = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Country"]) ? "" : pReader["Country"]));
                        repoNull.Phone1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Phone1"]) ? "" : pReader["Phone1"]));
                        repoNull.Phone2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Phone2"]) ? "" : pReader["Phone2"]));
                        repoNull.Email = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["Email"]) ? "" : pReader["Email"]));
                        repoNull.HomePage = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["HomePage"]) ? "" : pReader["HomePage"]));
                        repoNull.AddrNotes = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["AddrNotes"]) ? "" : pReader["AddrNotes"]));
                        // IDAR is reread from the row instead of copied from the argument; a
                        // DBNull there gives 0.
                        repoNull.IDAR = TextUtils.ObjectToInt(Convert.IsDBNull(pReader["IDAR"]) ? 0 : pReader["IDAR"]);
                        pReader.Close();
                        repo = repoNull;
                        return repo;
                    }
                    // No matching row: the reader is closed and the repository with IDAR 0 is
                    // returned.
                    pReader.Close();
                    repo = repoNull;
                    return repo;
                }
                catch (Exception ex)
                {
                    var report = new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = string.Format("Error getting repository ({0}) from Legacy.", IDAR),
                        TechInfo = @"",
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                    };

                    Messenger.Default.Send(report);
                    // On an exception, the first CRepository is returned, not repoNull. Its IDAR
                    // is whatever CRepository's constructor sets, and the reader opened above is
                    // not closed on this path.
                    return repo;
                }
            }
            repo = repoNull;
            return repo;
        }


        /// <summary>
        /// Looks up a repository in tblAR by its exact AddrName and returns only its IDAR and
        /// AddrName. IDAR is 0 when no row matches. Other fields keep CRepository's defaults.
        /// </summary>
        public override CRepository GetRepositoryByName(string addrName)
        {
            var repo = new CRepository();
            CRepository repoEmpty = new CRepository();
            try
            {
                var pCmd = Connection.CreateCommand();
                // Apostrophes in the name are doubled by TextUtils.ApostropheDoubler so the value
                // stays inside the single-quoted SQL literal; for example O'Neil becomes
                // 'O''Neil'.
                pCmd.CommandText = string.Format("SELECT * FROM tblAR WHERE tblAR.AddrName = '{0}'", TextUtils.ApostropheDoubler(addrName));
                OleDbDataReader pReader = pCmd.ExecuteReader();
                if (pReader.Read())
                {
                    // The first matching row wins if several repositories share the same name.
                    repoEmpty.IDAR = TextUtils.ObjectToInt(pReader["IDAR"]);
                    repoEmpty.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString(Convert.IsDBNull(pReader["AddrName"]) ? "" : pReader["AddrName"]));
                    pReader.Close();
                    repo = repoEmpty;
                    return repo;
                }
                repoEmpty.IDAR = 0;
                pReader.Close();
                repo = repoEmpty;
                return repo;
            }
            catch (Exception ex)
            {
                var report = new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error checking repository ({0}) in Legacy.", addrName),
                    TechInfo = @"",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                };

                Messenger.Default.Send(report);
            }
            // Reached only after an exception has been logged. It returns a CRepository that
            // nothing in this method has filled.
            return repo;
        }

        /// <summary>
        /// Reorders the comma-separated parts of a place name according to the LocSortBy0 to
        /// LocSortBy8 options. Slot i takes part number LocSortBy[i], and the filled slots are
        /// rejoined with ", ". With the default identity mapping, "Springfield,Clark,Ohio,USA" only
        /// gains trimmed parts and ", " separators. With LocSortBy0..3 set to 3,2,1,0 it becomes
        /// "USA, Ohio, Clark, Springfield".
        /// </summary>
        private string GetSortLocation(string loc)
        {
            int iDir = 0;
            // Defaults map slot i to part i, so a missing option leaves that position unchanged.
            int[] locDex = { 0, 1, 2, 3, 4, 5, 6, 7, 8 };
            // "^" marks an empty slot; any slot still holding it is skipped when the result is
            // built.
            string[] sortLoc = { "^", "^", "^", "^", "^", "^", "^", "^", "^" };


            if (mLegacyHROptions.ContainsKey("LocSortDir"))
                int.TryParse(mLegacyHROptions["LocSortDir"], out iDir);

            // int.TryParse writes 0 into the slot when the option text is not a number, so a
            // malformed option maps that slot to the first part of the place rather than keeping
            // its default.
            if (mLegacyHROptions.ContainsKey("LocSortBy0"))
                int.TryParse(mLegacyHROptions["LocSortBy0"], out locDex[0]);

            if (mLegacyHROptions.ContainsKey("LocSortBy1"))
                int.TryParse(mLegacyHROptions["LocSortBy1"], out locDex[1]);

            if (mLegacyHROptions.ContainsKey("LocSortBy2"))
                int.TryParse(mLegacyHROptions["LocSortBy2"], out locDex[2]);

            if (mLegacyHROptions.ContainsKey("LocSortBy3"))
                int.TryParse(mLegacyHROptions["LocSortBy3"], out locDex[3]);

            if (mLegacyHROptions.ContainsKey("LocSortBy4"))
                int.TryParse(mLegacyHROptions["LocSortBy4"], out locDex[4]);

            if (mLegacyHROptions.ContainsKey("LocSortBy5"))
                int.TryParse(mLegacyHROptions["LocSortBy5"], out locDex[5]);

            if (mLegacyHROptions.ContainsKey("LocSortBy6"))
                int.TryParse(mLegacyHROptions["LocSortBy6"], out locDex[6]);

            if (mLegacyHROptions.ContainsKey("LocSortBy7"))
                int.TryParse(mLegacyHROptions["LocSortBy7"], out locDex[7]);

            if (mLegacyHROptions.ContainsKey("LocSortBy8"))
                int.TryParse(mLegacyHROptions["LocSortBy8"], out locDex[8]);

            // A place with no comma gives a single part. An empty string gives one empty part,
            // which produces an empty result.
            var parts = loc.Split(new string[] { "," }, StringSplitOptions.None);

            for (int i = 0; i <= parts.Length - 1 && i < 9; i++)
            {
                // Only as many slots as there are parts are filled, and a mapped index past the
                // end leaves the "^" marker. At most nine slots are filled, whatever the number
                // of parts.
                if (locDex[i] >= 0 && locDex[i] < parts.Length)
                {
                    // The same part can be placed in several slots if two options name the same
                    // index, and it then appears more than once in the output.
                    sortLoc[i] = (parts[locDex[i]]).Trim();
                }
            }

            StringBuilder sLocation = new StringBuilder();
            bool addComma = false;
            // Slots are emitted in slot order 0 to 8. A part left as an empty string after
            // trimming is still emitted, so "A,,B" yields "A, , B".
            for (int i = 0; i < 9; i++)
            {
                // The comparison is exact, so a place part that is literally "^" is
                // indistinguishable from an empty slot and is dropped.
                if (string.Compare(sortLoc[i], "^", false) != 0)
                {
                    if (addComma)
                        sLocation.Append(", ");
                    addComma = true;
                    sLocation.Append(sortLoc[i]);
                }
            }
            return sLocation.ToString();
        }

        /// <summary>
        /// Fills a CSource from a source row. It runs the base mapping first, then sets the
        /// Legacy-specific type, template, notes and reference fields. Every text field written
        /// here has double quotes doubled.
        /// </summary>
        public override void FillSourceFromRow(CSource source, DataRow srcRow)
        {
            // The base call must run first: SourceTitle, used for the template choice below, comes
            // from it, and several fields it may set are overwritten afterwards.
            base.FillSourceFromRow(source, srcRow);

            source.SrcType = TextUtils.ObjectToString((Convert.IsDBNull(srcRow["Document Type"])) ? "" : srcRow["Document Type"]);
            // UseStandard is true only when the column converts to exactly 1.
            source.UseStandard = TextUtils.ObjectToInt(srcRow["UseStandard"]) == 1;
            // Template matching is case-insensitive and first match wins. The Document Type
            // keywords are checked before the title keywords, so a "Book" type with "Census" in
            // the title still gets the book template. When nothing matches, TemplateCode keeps
            // whatever the base mapping set.
            if (source.SrcType.ToUpper().Contains("BOOK"))
            {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_BOOK;
            }
            else if (source.SrcType.ToUpper().Contains("JOURNAL"))
            {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_JOURNAL;
            }
            else if (source.SrcType.ToUpper().Contains("NEWSPAPER"))
            {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_NEWSPAPER;
            }
            else if (source.SrcType.ToUpper().Contains("WEBSITE"))
            {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_WEBSITE;
            }
            else if (source.SourceTitle.ToUpper().Contains("CERTIFICATE"))
            {
                source.TemplateCode = Constants.SOURCE_TEMPLATE_CERTIFICATE;
            }
            else if (source.SourceTitle.ToUpper().Contains("CENSUS"))
            {
                // A title containing "census" gets the register template, not a census-specific
                // one.
                source.TemplateCode = Constants.SOURCE_TEMPLATE_REGISTER;
            }

            // These three are reset so no value from the base mapping survives. Location stays
            // empty, while URL and BulkCapture are refilled below.
            source.URL = "";
            source.BulkCapture = "";
            source.Location = "";
            // Each reference field is read and then has every " replaced by "" so it can sit
            // inside a double-quoted output value; for example 5" roll becomes 5"" roll.
            source.SrcNote = TextUtils.ObjectToString(srcRow["SrcNote"]) ?? "";
            if (source.SrcNote != null)
            {
                if (source.SrcNote.IndexOf('\"') > -1)
                    source.SrcNote = source.SrcNote.Replace("\"", "\"\"");
            }
            source.SrcMPub = TextUtils.ObjectToString(srcRow["SrcMPub"]) ?? "";
            if (source.SrcMPub != null)
            {
                if (source.SrcMPub.IndexOf('\"') > -1)
                    source.SrcMPub = source.SrcMPub.Replace("\"", "\"\"");
            }

            source.SrcRollNum = TextUtils.ObjectToString(srcRow["SrcRollNum"]) ?? "";
            if (source.SrcRollNum != null)
            {
                if (source.SrcRollNum.IndexOf('\"') > -1)
                    source.SrcRollNum = source.SrcRollNum.Replace("\"", "\"\"");
            }

            source.FilingRef = TextUtils.ObjectToString(srcRow["FilingRef"]) ?? "";
            if (source.FilingRef != null)
            {
                if (source.FilingRef.IndexOf('\"') > -1)
                    source.FilingRef = source.FilingRef.Replace("\"", "\"\"");
            }

            source.SrcCallNum = TextUtils.ObjectToString(srcRow["SrcCallNum"]) ?? "";
            if (source.SrcCallNum != null)
            {
                if (source.SrcCallNum.IndexOf('\"') > -1)
                    source.SrcCallNum = source.SrcCallNum.Replace("\"", "\"\"");
            }

            source.URL = TextUtils.ObjectToString(srcRow["URL"]) ?? "";
            if (source.URL != null)
            {
                if (source.URL.IndexOf('\"') > -1)
                    source.URL = source.URL.Replace("\"", "\"\"");
            }

            // BulkCapture is built from the raw column objects; a DBNull formats as an empty
            // string, giving for example "Source Type:  \r\nPublisher Info: ".
            source.BulkCapture = string.Format("Source Type: {0} \r\nPublisher Info: {1}", srcRow["Document Type"], srcRow["SrcPubl"]);
            if (source.BulkCapture != null)
            {
                if (source.BulkCapture.IndexOf('\"') > -1)
                    source.BulkCapture = source.BulkCapture.Replace("\"", "\"\"");
            }

        }

        /// <summary>
        /// Runs one tblBR query for the owner extID and media type idType, and appends a
        /// MediaRecModel for each picture or sound that has either a stored folder path or a URL.
        /// Rows are added to the caller's list and nothing is removed from it.
        /// </summary>
        private void InputMediaLinks(long extID, int idType, ref List<MediaRecModel> mediaLinks)
        {

            var pCmd = conMain.CreateCommand();
            // Media rows for idType 41 are not keyed by the owner ID directly; they are matched
            // through the person's own tblSX citation rows, whose IDIME equals extID.
            if (idType == 41 && mDBVersion < 768)
            {
                // Databases with mDBVersion below 768 are queried with empty literals in place of
                // PicNameURL and PicSoundNameURL, so the loop below can read both columns from
                // every query. The two LEFT JOINs on tblBP supply the picture folder and the sound
                // folder separately.
                pCmd.CommandText = string.Format("SELECT tblBR.IDBR, tblBR.IDIR, tblBR.IDType, tblBR.PicType, tblBR.PicName, tblBR.IDBPPic, tblBR.PicCaption, " +
                    "tblBR.PicDate, tblBR.PicDesc, tblBR.PicSoundName, tblBR.IDBPSound, tblBR.FilingRef, '' As PicNameURL, '' As PicSoundNameURL, " +
                                                                          "picBP.PicPath, sndBP.PicPath AS sndPath FROM (tblBR LEFT JOIN tblBP AS sndBP ON tblBR.IDBPSound = sndBP.IDBP) " +
                                                                                "LEFT JOIN tblBP AS picBP ON tblBR.IDBPPic = picBP.IDBP " +
                                                                          "WHERE ((tblBR.IDType = {1}) " +
                                                                          "AND (tblBR.IDIR IN " +
                                                                          "(SELECT tblSX.IDSX FROM tblSX WHERE tblSX.IDIME= {0} AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27))))); ", extID.ToString(), idType.ToString());
            }
            else if (idType == 41)
            {
                // Same citation-based match as above, but reading the real URL columns.
                pCmd.CommandText = string.Format("SELECT tblBR.IDBR, tblBR.IDIR, tblBR.IDType, tblBR.PicType, tblBR.PicName, tblBR.IDBPPic, tblBR.PicCaption, " +
                    "tblBR.PicDate, tblBR.PicDesc, tblBR.PicSoundName, tblBR.IDBPSound, tblBR.FilingRef, tblBR.PicNameURL As PicNameURL, tblBR.PicSoundNameURL As PicSoundNameURL, " +
                                                                                    "picBP.PicPath, sndBP.PicPath AS sndPath FROM (tblBR LEFT JOIN tblBP AS sndBP ON tblBR.IDBPSound = sndBP.IDBP) " +
                                                                                        "LEFT JOIN tblBP AS picBP ON tblBR.IDBPPic = picBP.IDBP " +
                                                                                    "WHERE ((tblBR.IDType = {1}) " +
                                                                                    "AND (tblBR.IDIR IN " +
                                                                                    "(SELECT tblSX.IDSX FROM tblSX WHERE tblSX.IDIME= {0} AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27))))); ", extID.ToString(), idType.ToString());
            }
            else if (mDBVersion < 768)
            {
                // For every other idType the media row is matched directly by owner ID and type,
                // with empty URL columns.
                pCmd.CommandText = string.Format("SELECT tblBR.IDBR, tblBR.IDIR, tblBR.IDType, tblBR.PicType, tblBR.PicName, tblBR.IDBPPic, tblBR.PicCaption, " +
                    "tblBR.PicDate, tblBR.PicDesc, tblBR.PicSoundName, tblBR.IDBPSound, tblBR.FilingRef, '' As PicNameURL, '' As PicSoundNameURL, " +
                       "picBP.PicPath, sndBP.PicPath AS sndPath FROM (tblBR LEFT JOIN tblBP AS sndBP ON tblBR.IDBPSound = sndBP.IDBP) " +
                             "LEFT JOIN tblBP AS picBP ON tblBR.IDBPPic = picBP.IDBP " +
                       "WHERE(((tblBR.IDIR) = {0} And (tblBR.IDType) = {1})); ", extID.ToString(), idType.ToString());
            }
            else
            {
                // Direct owner match reading the real URL columns.
                pCmd.CommandText = string.Format("SELECT tblBR.IDBR, tblBR.IDIR, tblBR.IDType, tblBR.PicType, tblBR.PicName, tblBR.IDBPPic, tblBR.PicCaption, " +
                    "tblBR.PicDate, tblBR.PicDesc, tblBR.PicSoundName, tblBR.IDBPSound, tblBR.FilingRef, tblBR.PicNameURL As PicNameURL, tblBR.PicSoundNameURL As PicSoundNameURL, " +
                                       "picBP.PicPath, sndBP.PicPath AS sndPath FROM (tblBR LEFT JOIN tblBP AS sndBP ON tblBR.IDBPSound = sndBP.IDBP) " +
                                             "LEFT JOIN tblBP AS picBP ON tblBR.IDBPPic = picBP.IDBP " +
                                       "WHERE(((tblBR.IDIR) = {0} And (tblBR.IDType) = {1})); ", extID.ToString(), idType.ToString());
            }

            // The reader is closed only after the loop finishes; an exception while reading leaves
            // it open.
            OleDbDataReader pReader = pCmd.ExecuteReader();
            //
            // PicType 0 is picture, 1 is sound.

            while (pReader.Read())
            {
                // Any PicType other than 0 takes the sound branch.
                if (TextUtils.ObjectToInt(pReader["PicType"]) == 0)
                {
                    // Picture

                    string sPath = TextUtils.ObjectToString(pReader["picPath"]);
                    string sName = TextUtils.ObjectToString(pReader["PicName"]);
                    string NameURL = TextUtils.ObjectToString(pReader["PicNameURL"]);

                    // A folder path takes priority over a URL. The file name is appended with no
                    // separator, so the stored PicPath must already end with its separator, and
                    // RemoveMyDocsToken is applied to the joined path.
                    if (!string.IsNullOrEmpty(sPath))
                    {
                        sPath = sPath + sName;
                        sPath = RemoveMyDocsToken(sPath);

                        var row = new MediaRecModel
                        {
                            FilePath = sPath,
                            FileName = TextUtils.ObjectToString(pReader["PicName"]),
                            Caption = TextUtils.ObjectToString(pReader["PicCaption"]),
                            FDate = TextUtils.ObjectToString(pReader["PicDate"]),
                            Description = TextUtils.ObjectToString(pReader["PicDesc"]),
                            FileRef = TextUtils.ObjectToString(pReader["FilingRef"]),
                            Include = true,
                            ExternalID = -1,
                            FileExists = true
                        };

                        mediaLinks.Add(row);
                    }
                    else
                    {
                        // Only when there is no folder path is the URL used. A row with neither is
                        // skipped.
                        if (!string.IsNullOrEmpty(NameURL))
                        {
                            if (!NameURL.ToLower().StartsWith("http"))
                                NameURL = "http://" + NameURL;

                            var row = new MediaRecModel
                            {
                                FilePath = NameURL,
                                FileName = TextUtils.ObjectToString(pReader["PicName"]),
                                Caption = TextUtils.ObjectToString(pReader["PicCaption"]),
                                FDate = TextUtils.ObjectToString(pReader["PicDate"]),
                                Description = TextUtils.ObjectToString(pReader["PicDesc"]),
                                FileRef = TextUtils.ObjectToString(pReader["FilingRef"]),
                                Include = true,
                                ExternalID = -1,
                                FileExists = true
                            };

                            mediaLinks.Add(row);
                        }
                    }
                }
                else
                {
                    // Sound

                    string sPath = TextUtils.ObjectToString(pReader["sndPath"]);
                    string sName = TextUtils.ObjectToString(pReader["PicSoundName"]);
                    string NameURL = TextUtils.ObjectToString(pReader["PicSoundNameURL"]);

                    // Sound rows use the sound folder and sound file name for the path. The other
                    // fields are still read from the picture columns of the same row.
                    if (!string.IsNullOrEmpty(sPath))
                    {
                        sPath = sPath + sName;
                        sPath = RemoveMyDocsToken(sPath);

                        var row = new MediaRecModel
                        {
                            FilePath = sPath,
                            FileName = TextUtils.ObjectToString(pReader["PicName"]),
                            Caption = TextUtils.ObjectToString(pReader["PicCaption"]),
                            FDate = TextUtils.ObjectToString(pReader["PicDate"]),
                            Description = TextUtils.ObjectToString(pReader["PicDesc"]),
                            FileRef = TextUtils.ObjectToString(pReader["FilingRef"]),
                            Include = true,
                            ExternalID = -1,
                            FileExists = true
                        };

                        mediaLinks.Add(row);
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(NameURL))
                        {
                            if (!NameURL.ToLower().StartsWith("http"))
                                NameURL = "http://" + NameURL;

                            var row = new MediaRecModel
                            {
                                FilePath = NameURL,
                                FileName = TextUtils.ObjectToString(pReader["PicName"]),
                                Caption = TextUtils.ObjectToString(pReader["PicCaption"]),
                                FDate = TextUtils.ObjectToString(pReader["PicDate"]),
                                Description = TextUtils.ObjectToString(pReader["PicDesc"]),
                                FileRef = TextUtils.ObjectToString(pReader["FilingRef"]),
                                Include = true,
                                ExternalID = -1,
                                FileExists = true
                            };

                            mediaLinks.Add(row);
                        }
                    }

                }


            }

            pReader.Close();

        }
        /// <summary>
        /// Maps the owner type to Legacy media type numbers and gathers media for each one in turn.
        /// An individual uses 40 and then 41, a family uses 70, and a source uses 0 through 4.
        /// Results come back in that query order, and duplicates are not merged.
        /// </summary>
        public override IEnumerable<MediaRecModel> GetMediaLinks(long extID, EMediaOwnerType attachType)
        {
            List<MediaRecModel> mediaLinks = new List<MediaRecModel>();

            int idType;
            switch (attachType)
            {
                case EMediaOwnerType.Individual:
                    idType = 40;
                    break;
                case EMediaOwnerType.Family:
                    idType = 70;
                    break;
                case EMediaOwnerType.SOURCE:
                    idType = 0;
                    break;
                // Any other owner type returns the empty list without touching the database.
                default:
                    return mediaLinks;
            }
            // The list is passed by ref so every InputMediaLinks call appends to the same
            // collection.
            InputMediaLinks(extID, idType, ref mediaLinks);
            if (attachType == EMediaOwnerType.Individual)
            {
                idType = 41;
                // For idType 41 InputMediaLinks takes the media of the person's own citations
                // (tblSX rows whose IDIME is the person's ID).
                InputMediaLinks(extID, idType, ref mediaLinks);
            }
            // Sources run four more queries after type 0, one for each of the types 1, 2, 3 and 4.
            if (attachType == EMediaOwnerType.SOURCE)
            {
                idType = 1;
                InputMediaLinks(extID, idType, ref mediaLinks);
                idType = 2;
                InputMediaLinks(extID, idType, ref mediaLinks);
                idType = 3;
                InputMediaLinks(extID, idType, ref mediaLinks);
                idType = 4;
                InputMediaLinks(extID, idType, ref mediaLinks);
            }

            return mediaLinks;

        }

        /// <summary>
        /// Finds a person in the first table of dsDataSet by UniqueID and fills a new CPerson from
        /// the first matching row. If the data set is missing or empty, or no row matches, it
        /// returns a CPerson whose UniqueID is "".
        /// </summary>
        public override CPerson GetPersonByUniqueID(string UniqueID)
        {
            CPerson retPerson = new CPerson();

            retPerson.UniqueID = "";

            if (dsDataSet != null)
            {
                if (dsDataSet.Tables.Count > 0)
                {
                    // An empty ID is replaced with -1 so the filter expression below stays
                    // syntactically valid and simply matches nothing for a non-negative ID column.
                    if (string.IsNullOrEmpty(UniqueID))
                        UniqueID = "-1";
                    // The ID is put into the DataTable.Select filter unquoted, so it is read as a
                    // number; a non-numeric ID makes Select throw.
                    string sTemp = string.Format("UniqueID = {0}", UniqueID);

                    DataRow[] foundRows = dsDataSet.Tables[0].Select(sTemp);

                    if (foundRows.Length > 0)
                    {
                        DataRow pRow = foundRows[0];
                        FillPersonStruct(retPerson, pRow);
                    }
                }
            }

            return retPerson;
        }

        /// <summary>
        /// Finds the tblST IDST for a source type name. It returns 1 as the default whenever the
        /// type is empty or unknown. A found type can then be refined to a census, vital or church
        /// type from keywords in the title.
        /// </summary>
        int GetSourceTypeIndex(string sType, string sTitle)
        {
            int sIndex = 1;

            // sType is cut to at most IDERTYPE_INDIV_EVENTS characters before the lookup.
            if (!string.IsNullOrEmpty(sType) && sType.Length > IDERTYPE_INDIV_EVENTS)
                sType = sType.Substring(0, IDERTYPE_INDIV_EVENTS);
            else if (string.IsNullOrEmpty(sType))
            {
                return 1;  // Return Book as default
            }

            // The lookup is case-insensitive on both sides through UCASE, and the type is trimmed
            // before binding.
            string sql = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) = UCASE(?)";
            OleDbCommand cmd = new OleDbCommand(sql, conMain);
            cmd.CommandText = sql;
            cmd.Parameters.AddWithValue("@SrcType", sType.Trim());
            try
            {
                sIndex = (TextUtils.ObjectToInt(cmd.ExecuteScalar()));
                // ExecuteScalar gives the first IDST found. No row, or a value that converts to 0,
                // falls back to 1.
                sIndex = (sIndex == 0 ? 1 : sIndex);  //  Returns book if not found

                // Refinement runs only when the first lookup found a type other than 1. The
                // "Census" test is case-sensitive, and it is checked before the Certificate rule.
                if (sIndex > 1 && sTitle.Contains("Census"))
                {
                    sql = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE \"%CENSUS%\"";
                    cmd = new OleDbCommand(sql, conMain);
                    sIndex = (TextUtils.ObjectToInt(cmd.ExecuteScalar()));
                    sIndex = (sIndex == 0 ? 1 : sIndex);  //  Returns book if not found
                }
                else if (sIndex > 1 && string.Compare(sType, "Certificate", false) == 0)
                {
                    // This branch needs sType to equal "Certificate" exactly, case included. A
                    // title mentioning birth, death or marriage moves the type to the first one
                    // containing VITAL; baptism or confirmation moves it to the first one
                    // containing CHURCH; any other title keeps the certificate type.
                    if (sTitle.ToLower().Contains("birth") | sTitle.ToLower().Contains("death") | sTitle.ToLower().Contains("marriage"))
                    {
                        sql = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE \"%VITAL%\"";
                        cmd = new OleDbCommand(sql, conMain);
                        sIndex = (TextUtils.ObjectToInt(cmd.ExecuteScalar()));
                        sIndex = (sIndex == 0 ? 1 : sIndex);  //  Returns book if not found
                    }
                    else if (sTitle.ToLower().Contains("baptism") | sTitle.ToLower().Contains("confirmation"))
                    {
                        sql = "SELECT tblST.IDST FROM tblST WHERE UCASE(tblST.SrcType) LIKE \"%CHURCH%\"";
                        cmd = new OleDbCommand(sql, conMain);
                        sIndex = (TextUtils.ObjectToInt(cmd.ExecuteScalar()));
                        sIndex = (sIndex == 0 ? 1 : sIndex);  //  Returns book if not found
                    }
                }
            }
            catch (Exception ex)
            {
                var report = new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = @"Error getting source type from Legacy.",
                    TechInfo = string.Format("GetSourceTypeIndex, SQL String: {0}", sql),
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import
                };

                Messenger.Default.Send(report);
                // The SQL text last assigned is logged in TechInfo, so after a refinement query
                // fails it shows that query, not the first lookup.
                throw ex;
            }

            return sIndex;

        }

        /// <summary>
        /// Counts the tblSX rows that link source idsr to owner idime with detail type SXType. The
        /// three numbers are formatted straight into the SQL text, and a database error is not
        /// caught here.
        /// </summary>
        int GetSrcDetailCount(long idsr, long idime, byte SXType)
        {

            var pCmd = conMain.CreateCommand();
            pCmd.CommandText = string.Format("SELECT COUNT(*) FROM tblSX WHERE IDSR={0} and IDIME={1} and [Type]={2}", idsr.ToString(), idime.ToString(), SXType.ToString());
            return (TextUtils.ObjectToInt(pCmd.ExecuteScalar()));

        }

    }
}
