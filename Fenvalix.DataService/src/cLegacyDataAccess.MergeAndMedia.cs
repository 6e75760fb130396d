/*
 * Reads and patches a Legacy genealogy Access database through OleDb, and turns its marriage and
 * media records into the shapes the rest of the service uses. Open must run first: it opens the
 * connection, loads the tblHR settings into mLegacyHROptions, and from them sets the version
 * fields, the baptism flag, the default media folder, the record-number reuse flag and the Legacy
 * folder name. RemoveMyDocsToken and RepairMediaRecs later branch on those fields. The marriage
 * methods flatten tblMR rows into " | "-joined strings on tblPeople rows or CPerson objects.
 * Problems go out as ImportExportLogMessage via Messenger, tagged as export or import by
 * mbDocumentExportInProgress.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Data.OleDb;
using DevExpress.Mvvm;

using Fenvalix.AccessSupport;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {







        /// <summary>
        /// Fills two parallel lists from tblST, so retlist[i] and idList[i] come from the same row.
        /// idList is cleared first, so the caller's list is reused rather than appended to. There
        /// is no ORDER BY, so the order is whatever the reader returns. An empty table yields two
        /// empty lists.
        /// </summary>
        private List<string> GetSrcTypeList(ref List<int> idList)
        {
            List<string> retlist = new List<string>();
            idList.Clear();
            OleDbCommand cmd = conMain.CreateCommand();
            cmd.CommandText = "SELECT * FROM tblST";
            OleDbDataReader reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                retlist.Add(reader["SrcType"].ObjectToString());
                idList.Add(reader["IDST"].ObjectToInt());
            }
            reader.Close();
            return retlist;
        }

        /// <summary>
        /// On a good parse it returns the parsed date string and sets formatedDate and sortdate. On
        /// a bad parse it returns the original text with a leading ":" and leaves sortdate as it
        /// was. With bUseColon false it instead returns the text unchanged and sets sortdate to -1.
        /// For example, an unparseable "about spring" becomes ":about spring". An over-long
        /// formatted date only causes a warning; formatedDate is returned exactly as FormatDate
        /// produced it.
        /// </summary>
        public override string GetStoredDate(string origdate, ref Int32 sortdate, ref string formatedDate, Int32 sizeLimit = 100, bool bUseColon = true)
        {
            string strRetDate;
            string sDateStr = null;
            Int32 iDateSortOrder = 0;
            string sDateValue = origdate;
            // EnglishDates_ lives in modDateRoutines and is shared, so it is reset before every
            // parse. Otherwise a setting left by an earlier call would change how this date is
            // read.
            modDateRoutines.EnglishDates_ = 0;
            // This -2 pass only sets BadDateFlag_, which the next line tests. The sDateStr it
            // writes is replaced by the mode-1 parse below.
            modParseDate.ParseDate(sDateValue, ref sDateStr, -2, iDateSortOrder);
            if (modDateRoutines.BadDateFlag_ == 0)
            {
                modParseDate.ParseDate(sDateValue, ref sDateStr, 1, iDateSortOrder);
                // FormatDate takes a long by reference, so the Int32 sort date goes through a long
                // and is cast back afterwards.
                long yank_date = sortdate;
                modDateRoutines.FormatDate(sDateStr, ref formatedDate, ref yank_date);
                sortdate = (Int32)yank_date;
                if (formatedDate.Length > sizeLimit)
                {
                    string msg = string.Format("Date field: {0} was too long, and truncated.  Correct this date using Legacy.", formatedDate);
                    // The "Date of file" wording is chosen when sizeLimit equals the
                    // IDERTYPE_INDIV_EVENTS constant; every other limit gets the "Date field"
                    // wording.
                    if (sizeLimit == IDERTYPE_INDIV_EVENTS)
                    {
                        msg = string.Format("Date of file: {0} was too long, and truncated.  Correct this date using Legacy.", formatedDate);
                    }

                    // The same TransferMode expression appears in every log message in this class,
                    // so the log entry shows whether a document export or an import was running.
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                    {
                        Priority = ELogPriority.Warning,
                        Description = msg,
                        TechInfo = "",
                        exception = null,
                        TransferMode = (mbDocumentExportInProgress ?
                                    EDataTransferType.fenvalixDocExport :
                                    EDataTransferType.Import)
                    });

                }

                strRetDate = sDateStr;
            }
            else                         //  legit Legacy dates start with a colon
            {
                // In this failure branch no formatting happens. The only choice is whether to mark
                // the raw text with the colon.
                if (!bUseColon)
                {
                    sortdate = -1;
                    strRetDate = origdate;
                }
                else
                    strRetDate = ":" + origdate;
            }

            return strRetDate;
        }

        public override string GetDisplayDate(object dbDateField)
        {
            // Display formatting is left entirely to modDateRoutines.DisplayDate.
            return modDateRoutines.DisplayDate(dbDateField);
        }



        /// <summary>
        /// Finds the IDNR of a surname in tblNR by exact match. It returns 0 when no row matches or
        /// when reading fails. Only the first matching row counts.
        /// </summary>
        private Int32 GetSurnameID(string surname)
        {
            Int32 retID = 0;
            // The name is cut to 120 characters before it is trimmed. A 130-character name with
            // leading spaces keeps its first 120 characters, spaces included, and is trimmed only
            // then.
            if (surname.Length > 120)
                surname = surname.Substring(0, 120);
            string sqlstr = "SELECT * FROM tblNR WHERE tblNR.Surname = ?";
            OleDbCommand cmd = conMain.CreateCommand();
            cmd.CommandText = sqlstr;
            // OleDb binds "?" placeholders by position, so "@Surname" is only a label. The value
            // goes in as a parameter, not as part of the SQL text.
            cmd.Parameters.AddWithValue("@Surname", surname.Trim());
            OleDbDataReader reader = cmd.ExecuteReader();
            try
            {
                // Only the first row is read; duplicate surnames give whichever IDNR the reader
                // returns first.
                if (reader.Read())
                {
                    retID = reader["IDNR"].ObjectToInt();
                    reader.Close();
                    return retID;
                }
                else
                {
                    reader.Close();
                    return retID;
                }

            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "Error getting surname ID.",
                    TechInfo = $"  SQL String: {sqlstr}",
                    exception = ex,
                    TransferMode = (mbDocumentExportInProgress ?
                                        EDataTransferType.fenvalixDocExport :
                                        EDataTransferType.Import)
                });

            }
            // This line is reached only after the catch has logged the error, so a failed lookup
            // looks the same to callers as "not found".
            return 0;
        }


        /// <summary>
        /// Reports whether an individual's birth, christening, death or burial event has any data.
        /// iderType 1 to 4 picks the column prefix: Birth, Chris, Death or Buried. Any other value
        /// leaves evtType null, which string concatenation treats as empty. The result is true if
        /// any row has a sort date, a real date text, a location id above 1 or a note.
        /// </summary>
        private bool IndivEventSet(Int64 idir, byte iderType)
        {
            string evtType = null;
            OleDbCommand cmd = conMain.CreateCommand();
            switch (iderType)
            {
                case 1:
                    evtType = "Birth";
                    break;
                case 2:
                    evtType = "Chris";
                    break;
                case 3:
                    evtType = "Death";
                    break;
                case 4:
                    evtType = "Buried";
                    break;
            }
            string evtField = evtType + "SD";
            string evtDate = evtType + "D";
            string evtLoc = "IDLR" + evtType;
            string evtNoteField = evtType + "Note";
            // idir is formatted straight into the SQL as a number. With evtType "Death" the query
            // reads DeathSD, DeathD, IDLRDeath and DeathNote.
            string sqlstr = string.Format("SELECT {0}SD, {0}D, IDLR{0}, {0}Note FROM tblIR WHERE IDIR = {1}", evtType, idir);
            cmd.CommandText = sqlstr;
            OleDbDataReader reader = cmd.ExecuteReader();
            bool retBool = false;
            string strResult;
            while (reader.Read())
            {
                // A null sort date is replaced by -99999999 so that it fails the strict
                // comparison. Any stored value above it, 0 included, counts as a date.
                if ((reader[evtField].IsDBNull() ? -99999999 : reader[evtField]).ObjectToInt() > -99999999)
                    retBool = true;
                strResult = reader[evtDate].IsDBNull() ? "" : reader[evtDate].ToString();
                // A lone ":" is what a failed date parse with an empty original produces (see
                // GetStoredDate), so it is treated as no date.
                if (string.Compare(strResult, ":", false) == 0)
                    strResult = "";
                if (strResult.Length > 0)
                    retBool = true;
                // Only location ids above 1 count, so null, 0 and 1 all mean no location here.
                if ((reader[evtLoc].IsDBNull() ? 0 : reader[evtLoc]).ObjectToInt() > 1)
                    retBool = true;
                strResult = reader[evtNoteField].IsDBNull() ? "" : reader[evtNoteField].ToString();
                if (strResult.Length > 0)
                    retBool = true;
            }
            reader.Close();
            return retBool;
        }

        public Int64 LegacyIdentityGet()
        {
            // @@Identity returns the last autonumber created on mDALegacy's connection. It must be
            // called right after the insert, on that same connection.
            return Convert.ToInt64(mDALegacy.SQLExecuteScalar("Select @@Identity"));
        }

        public Int32 MaxLegacyMarriageIDGet()
        {
            // Uses mDALegacy.Connection, not conMain. On an empty tblMR, MAX returns DBNull, and
            // the result then depends on how ObjectToInt converts DBNull; the same applies to the
            // three methods below.
            string SQLstmt = "Select max(IDMR) as MaxID from tblMR";
            OleDbCommand cmdReader = new OleDbCommand(SQLstmt, mDALegacy.Connection);
            return cmdReader.ExecuteScalar().ObjectToInt();
        }

        public Int32 MaxLegacyPeopleIDGet()
        {
            string SQLstmt = "Select max(IDIR) as MaxID from tblIR";
            OleDbCommand cmdReader = new OleDbCommand(SQLstmt, mDALegacy.Connection);
            return cmdReader.ExecuteScalar().ObjectToInt();
        }

        public Int32 MaxLegacyReposIDGet()
        {
            string SQLstmt = "Select max(IDAR) as MaxID from tblAR";
            OleDbCommand cmdReader = new OleDbCommand(SQLstmt, mDALegacy.Connection);
            return cmdReader.ExecuteScalar().ObjectToInt();
        }

        public Int32 MaxLegacySourceIDGet()
        {
            string SQLstmt = "Select max(IDSR) as MaxID from tblSR";
            OleDbCommand cmdReader = new OleDbCommand(SQLstmt, mDALegacy.Connection);
            return cmdReader.ExecuteScalar().ObjectToInt();
        }

        /// <summary>
        /// Merging is a deliberate no-op for Legacy files, so callers of the base contract get no
        /// error.
        /// </summary>
        public override void MergeDatabase()
        {
            // no implementation for Legacy files.
            return;
        }

        /// <summary>
        /// Returns true only when the file exists, the connection opens and tblHR can be read. A
        /// missing file shows an error dialog and clears FilePath. A tblHR read failure is logged,
        /// shown and returns false, although the connection stays open. The settings read here
        /// drive later calls, so this must run before RemoveMyDocsToken or RepairMediaRecs.
        /// </summary>
        public override bool Open(string filepath)
        {
            bool bRet;
            // The file type is set before the existence check, so it is Legacy even when opening
            // fails.
            ExtFileType = EFileInterfaceType.Legacy;
            if (File.Exists(filepath))
            {
                FilePath = filepath;
                bool bOpened = ConnectionOpen(ConnectionString(filepath));
                if (bOpened)
                {
                    try
                    {
                        // Cleared before reloading so settings from a previously opened file do
                        // not carry over into this one.
                        mLegacyHROptions.Clear();
                        OleDbCommand myCommand = conMain.CreateCommand();
                        myCommand.CommandText = "SELECT * FROM tblHR";
                        OleDbDataReader myReader = myCommand.ExecuteReader();
                        while (myReader.Read())
                        {
                            // tblHR is a key/value table; each Item becomes a key and its Setting
                            // becomes the value.
                            mLegacyHROptions.Add(myReader["Item"].ObjectToString(), myReader["Setting"].ObjectToString());
                        }
                        myReader.Close();
                    }
                    catch (Exception ex)
                    {
                        Common.LogUtil.Log("Error in LegacyDataAccess", ELogPriority.Error);
                        Common.LogUtil.LogException(ex);
                        _dialogService.ShowExceptionMessage("Failure reading Legacy file", "Contact support@helpdesk.example",
                                                            ex.Message, true, null);
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                        {
                            Priority = ELogPriority.Error,
                            Description = "Error opening Legacy file.",
                            TechInfo = "",
                            exception = ex,
                            TransferMode = (mbDocumentExportInProgress ?
                                            EDataTransferType.fenvalixDocExport :
                                            EDataTransferType.Import)
                        });
                        return false;
                    }
                    // A version starting with "1" is read as a two-digit major number plus one
                    // letter; any other version is read as one digit plus one letter. The letter
                    // is upper-cased.
                    if (mLegacyHROptions.ContainsKey("Version"))
                    {
                        string verStg = mLegacyHROptions["Version"];
                        mDBVersion = 0;
                        mDBMajorVersion = 0;
                        mDBMinorVersion = " ";
                        if (!string.IsNullOrEmpty(verStg))
                        {
                            if (verStg.StartsWith("1"))
                            {
                                Int32.TryParse(verStg.Substring(0, 2), out mDBMajorVersion);
                                mDBMinorVersion = verStg.Substring(2, 1).ToUpper();
                            }
                            else
                            {
                                Int32.TryParse(verStg.Substring(0, 1), out mDBMajorVersion);
                                mDBMinorVersion = verStg.Substring(1, 1).ToUpper();
                            }
                        }
                        // The minor version is a char, so its character code is added. For
                        // example, "9c" gives 9*100+67 = 967, and "10a" gives 1000+65 = 1065. An
                        // empty version string keeps the " " minor and gives 32.
                        mDBVersion = mDBMajorVersion * 100 + mDBMinorVersion[0];
                    }
                    if (mLegacyHROptions.ContainsKey("SrcRefresh"))
                    {
                        // TryParse leaves mSrcRefresh at 0 when the setting is not a number.
                        Int32.TryParse(mLegacyHROptions["SrcRefresh"], out mSrcRefresh);
                    }
                    if (mDBMajorVersion < 8)
                    {
                        // get UseBaptism flag from the .usr file
                        // [fi31] is value of UseBaptism in Legacy when it was around
                        // [fi31]=1 means use [fd1] as usual with Baptism in place of Christening; otherwise set LDS flag to false
                        // works for version 7.
                        try
                        {
                            string usrfilename = "";
                            string progfolder = SystemInfo.FenvalixLocalAppData(false);
                            // A LocalAppData path without ":\Users\" takes the older fixed-folder
                            // route. There, Program Files\Legacy is tried before C:\Legacy.
                            if (!progfolder.Contains(@":\Users\"))
                            {       // work for XP
                                progfolder = @"C:\Program Files\Legacy\";
                                if (!Directory.Exists(progfolder))
                                {
                                    progfolder = @"C:\Legacy\";
                                    if (Directory.Exists(progfolder))
                                        usrfilename = progfolder + @"Legacy.usr";
                                }
                                else
                                    usrfilename = progfolder + @"Legacy.usr";
                            }
                            else
                            {
                                progfolder = progfolder.Substring(0, progfolder.IndexOf(@"\Roaming\"));
                                progfolder += @"\Local\VirtualStore\Program Files";   // mimic Vista and later O/S's
                                string p86 = @" (x86)\Legacy\";
                                string p64 = @"\Legacy\";
                                // The " (x86)" folder is tried first. Legacy.usr is appended only
                                // to a folder that exists, so usrfilename may end as a bare folder
                                // path, which the File.Exists test rejects.
                                usrfilename = progfolder + p86;
                                if (!Directory.Exists(usrfilename))
                                {
                                    usrfilename = progfolder + p64;
                                    if (Directory.Exists(usrfilename))
                                        usrfilename += @"Legacy.usr";

                                }
                                else
                                    usrfilename += @"Legacy.usr";
                            }

                            if (string.IsNullOrEmpty(usrfilename) || !File.Exists(usrfilename))
                            {
                                mbLegacyUseBaptism = false;
                            }
                            else
                            {
                                System.IO.StreamReader usrread = new System.IO.StreamReader(usrfilename);
                                // ic starts at 1 and goes up after each read, and the loop ends
                                // when it reaches 212. So s holds the 211th line. A shorter file
                                // makes ReadLine return null, and s.Trim then throws into the
                                // catch.
                                int ic = 1;
                                string s;
                                do
                                {
                                    s = usrread.ReadLine();
                                    ic++;
                                }
                                while (ic <= 211);
                                if (!s.Trim().StartsWith("1"))
                                {
                                    mbLegacyUseBaptism = false;
                                }
                                else
                                {
                                    mbLegacyUseBaptism = true;
                                }
                                usrread.Close();
                            }
                        }
                        catch (Exception ex)
                        {
                            Common.LogUtil.Log("Error in LegacyDataAccess", ELogPriority.Error);
                            Common.LogUtil.LogException(ex);
                            _dialogService.ShowExceptionMessage("Failure reading Legacy file", "Contact support@helpdesk.example",
                                                                ex.Message, true, null);
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                            {
                                Priority = ELogPriority.Error,
                                Description = "Error opening Legacy file.",
                                TechInfo = "",
                                exception = ex,
                                TransferMode = (mbDocumentExportInProgress ?
                                                EDataTransferType.fenvalixDocExport :
                                                EDataTransferType.Import)
                            });
                            mbLegacyUseBaptism = false;
                        }
                    }
                    // A [fi31] entry in tblHR overrides whatever the .usr file gave, for any
                    // version. A value of exactly 1 means use baptism.
                    if (mLegacyHROptions.ContainsKey("[fi31]"))
                    {
                        if (mLegacyHROptions["[fi31]"].ObjectToInt() != 1)
                        {
                            mbLegacyUseBaptism = false;
                        }
                        else
                        {
                            mbLegacyUseBaptism = true;
                        }
                    }

                    if (mLegacyHROptions.ContainsKey("[fs122]"))
                    {
                        // This folder replaces the [Default Media Folder] token in
                        // RemoveMyDocsToken.
                        mDefaultMediaFolder = mLegacyHROptions["[fs122]"];
                    }
                    if (mLegacyHROptions.ContainsKey("UseDelIR"))
                    {
                        // Any nonzero UseDelIR value turns on mbLegacyReuseRIN.
                        mbLegacyReuseRIN = (mLegacyHROptions["UseDelIR"].ObjectToInt() != 0);
                    }
                    mMyDocsFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments);
                    // The match is case-insensitive, on the folder of the opened file. mLFTFolder
                    // is later used to expand [MyDocsLFTPath] under My Documents.
                    if (!EndingBackSlash(Path.GetDirectoryName(filepath)).ToLower().Contains("legacy family tree beta"))      // filepath is actually the file (.FTW likely)
                        mLFTFolder = "Legacy Family Tree";
                    else
                        mLFTFolder = "Legacy Family Tree Beta";
                }
                // Still false here if ConnectionOpen failed; in that case none of the settings
                // above were read.
                bRet = bOpened;
            }
            else
            {
                _parentService.GetDialogService().ShowErrorMessage($"{filepath}\r\nDoes not exist.", "Data File Error", null);
                FilePath = "";
                bRet = false;
            }
            return bRet;
        }

        /// <summary>
        /// Puts str at index psn and pads the list with "No details available." up to that index.
        /// An empty str is stored as that same text. For example, on an empty list with psn 2,
        /// three placeholders are added and then index 2 is replaced. A negative psn skips the
        /// loop, and the indexer then throws.
        /// </summary>
        private void AddToList(string str, List<string> list, Int32 psn)
        {
            int npos = list.Count;
            if (string.IsNullOrEmpty(str))
            {
                str = "No details available.";
            }
            while (psn >= list.Count)
            {
                list.Add("No details available.");
            }
            list[psn] = str;
        }


        /// <summary>
        /// For every tblMR marriage, adds its date and place to the matching husband and wife rows
        /// of tblPeople. It also records the husband's surname in the wife's MarriedNames. Rows are
        /// matched through LinkedID. The wife side is handled only when the marriage has a nonzero
        /// husband id, because that block is nested inside the husband check.
        /// </summary>
        private void ProcessMarriages()
        {
            string WifeName, marDate, marLoc;

            List<string> spouseList = new List<string>();
            DataTable ppls = dsDataSet.Tables["tblPeople"];
            OleDbCommand cmd = conMain.CreateCommand();
            // The LEFT JOIN keeps marriages that have no location. For those, MarriageLoc is null
            // and ObjectToString decides the text.
            cmd.CommandText = "SELECT *, tblLR.Location AS MarriageLoc FROM tblMR LEFT JOIN tblLR ON tblMR.IDLRMar = tblLR.IDLR ";
            OleDbDataReader reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                 // spouseList is emptied for each marriage, so it only ever holds the entry for
                 // the current row.
                 spouseList.Clear();
                string sHusbSex, sHusbName, sWifeSex;
                sHusbSex = sHusbName = sWifeSex = "";
                string strSpouseList = null;
                Int32 intVal = reader["IDIRHusb"].ObjectToInt();
                if (intVal != 0)
                {

                    // DataTable.Select takes a filter expression, so the numeric id is written
                    // into it as text.
                    DataRow[] husbs = ppls.Select("LinkedID = " + intVal.ObjectToString());
                    foreach (DataRow dr in husbs)
                    {
                        sHusbName = dr["Surname"].ToString();
                        sHusbSex = dr["Sex"].ToString();
                        // The display text uses the reader's MarriageYear column through
                        // DisplayDate. The people rows below receive the raw MarD value instead.
                        marDate = modDateRoutines.DisplayDate(reader["MarriageYear"].ObjectToString());
                        marLoc = reader["MarriageLoc"].ObjectToString();
                        WifeName = $"{reader["WifeGivenName"].ObjectToString()} {reader["WifeSurname"].ObjectToString()}".Trim();
                        if (string.IsNullOrEmpty(WifeName))
                        {
                            WifeName = "?";
                        }
                        StringBuilder str = new StringBuilder(WifeName);   // format "Given Surname on {date?}, {loc?}"
                        if (!string.IsNullOrEmpty(marDate))
                        {
                            str.Append(" on " + marDate);
                        }
                        if (!string.IsNullOrEmpty(marLoc))
                        {
                            str.Append(", " + marLoc);
                        }
                        // WifeOrder gives the entry's index; gaps are filled by AddToList.
                        AddToList(str.ToString(), spouseList, reader["WifeOrder"].ObjectToInt());
                        // A person married more than once accumulates values joined with " | ".
                        // For example, an existing "1900" plus MarD "1910" becomes "1900 | 1910".
                        if (!string.IsNullOrEmpty(dr["MarriageYear"].ToString()) || !string.IsNullOrEmpty(dr["MarriageLoc"].ToString()))
                        {
                            dr["MarriageYear"] = dr["MarriageYear"].ToString() + " | " + reader["MarD"].ObjectToString();
                            dr["MarriageLoc"] = dr["MarriageLoc"].ToString() + " | " + reader["MarriageLoc"].ObjectToString();
                        }
                        else
                        {
                            dr["MarriageYear"] = reader["MarD"].ObjectToString();
                            dr["MarriageLoc"] = reader["MarriageLoc"].ObjectToString();
                        }
                    }
                    intVal = reader["IDIRWife"].ObjectToInt();
                    if (intVal != 0)
                    {
                        foreach (DataRow dr in ppls.Select("LinkedID = " + intVal.ObjectToString()))
                        {
                            sWifeSex = dr["Sex"].ToString();
                            marDate = dr["MarriageYear"].ToString();
                            marLoc = dr["MarriageLoc"].ToString();
                            if (string.Compare(marDate, string.Empty) != 0 || string.Compare(marLoc, string.Empty) != 0)     // save SQL overwrites
                            {
                                dr["MarriageYear"] = marDate + " | " + reader["MarD"].ObjectToString();
                                dr["MarriageLoc"] = marLoc + " | " + reader["MarriageLoc"].ObjectToString();
                            }
                            else
                            {
                                dr["MarriageYear"] = reader["MarD"].ObjectToString();
                                dr["MarriageLoc"] = reader["MarriageLoc"].ObjectToString();
                            }
                            // sHusbSex and sHusbName hold the values from the last husband row
                            // matched above. If none matched, the name is empty and this block is
                            // skipped. The wife must have Sex "1" and a sex different from the
                            // husband's.
                            if (string.Compare(sWifeSex, "1", false) == 0 && string.Compare(sWifeSex, sHusbSex) != 0
                                    && !string.IsNullOrEmpty(sHusbName))
                            {
                                strSpouseList = dr["MarriedNames"].ToString();
                                if (string.Compare(strSpouseList, string.Empty) == 0)
                                {
                                    dr["MarriedNames"] = sHusbName;
                                }
                                else
                                {
                                    // Contains is a substring test, so "Smith" is not added when
                                    // "Smithson" is already listed.
                                    if (!strSpouseList.Contains(sHusbName))
                                    {
                                        dr["MarriedNames"] = strSpouseList + " | " + sHusbName;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // AcceptChanges marks all edits to tblPeople as unchanged, so they will not appear as
            // pending modifications later.
            ppls.AcceptChanges();
            reader.Close();
            return;

        }

        /// <summary>
        /// Rebuilds one person's marriage fields from every tblMR row where the person is husband
        /// or wife. The IIf columns choose the person's own order and the other spouse's names, and
        /// rows are sorted by that order. The four fields are reset and then built up row by row.
        /// The husband's surname goes into MarriedNames only when the person is the wife and Sex is
        /// "F", in any case.
        /// </summary>
        protected override void ProcessMarriagesByID(CPerson person, DataRow subject)
        {
            if (!string.IsNullOrEmpty(person.LinkedID))
            {
                long linkedID;
                // If LinkedID is not a number, TryParse leaves linkedID at 0, and the query then
                // matches rows whose husband or wife id is 0.
                long.TryParse(person.LinkedID, out linkedID);
                string sqlstr = string.Format("SELECT *, IIf([tblMR].[IDIRHusb]={0},[tblMR].[HusbOrder],[tblMR].[WifeOrder]) AS MarOrder, " +
                                               "tblMR.IDIRHusb, tblMR.IDIRWife, tblMR.MarD, tblMR.MarSD, " +
                                               "IIf([tblMR].[IDIRHusb]={0},[tblMR].[WifeSurname],[tblMR].[HusbSurname]) AS SpouseSurname, " +
                                               "IIf([tblMR].[IDIRHusb]={0},[tblMR].[WifeGivenName],[tblMR].[HusbGivenName]) AS SpouseGiven, " +
                                               "tblLR.Location " +
                                               "FROM tblMR LEFT JOIN tblLR ON tblMR.IDLRMar = tblLR.IDLR " +
                                               "WHERE(((tblMR.IDIRHusb) = {0})) OR(((tblMR.IDIRWife) = {0})) ORDER BY IIf([tblMR].[IDIRHusb] = {0},[tblMR].[HusbOrder],[tblMR].[WifeOrder]);", linkedID);

                OleDbCommand cmd = conMain.CreateCommand();
                cmd.CommandText = sqlstr;
                string strWife, strLoc, strDate;
                OleDbDataReader reader = cmd.ExecuteReader();
                // Reset before the loop so that repeated calls do not pile up values from earlier
                // runs.
                person.MarriageYear = person.MarriedNames = person.MarriageLoc = person.MarriageSpouse = "";
                while (reader.Read())
                {
                    string sHusbandName = "";
                    strDate = reader["MarD"].IsDBNull() ? "" : reader["MarD"].ObjectToString();
                    strDate = modDateRoutines.DisplayDate(strDate);
                    strLoc = reader["Location"].IsDBNull() ? "" : reader["Location"].ObjectToString();
                    strWife = $"{(reader["SpouseGiven"].IsDBNull() ? "" : reader["SpouseGiven"].ObjectToString())} " +
                                $"{(reader["SpouseSurname"].IsDBNull() ? "" : reader["SpouseSurname"].ObjectToString())}".Trim();      // MarriageSpouse

                    // A separator is added only once the accumulated text is non-empty. So
                    // locations "Boston" then "" give "Boston | ", while "" then "Boston" give
                    // just "Boston".
                    if (!string.IsNullOrEmpty(person.MarriageYear))
                    {
                        person.MarriageYear = $"{person.MarriageYear} | {strDate}";
                    }
                    else
                    {
                        person.MarriageYear = strDate;
                    }
                    if (!string.IsNullOrEmpty(person.MarriageLoc))
                    {
                        person.MarriageLoc = $"{person.MarriageLoc} | {strLoc}";
                    }
                    else
                    {
                        person.MarriageLoc = strLoc;
                    }
                    if (!string.IsNullOrEmpty(person.MarriageSpouse))
                    {
                        person.MarriageSpouse = $"{person.MarriageSpouse} | {strWife}";
                    }
                    else
                    {
                        person.MarriageSpouse = strWife;
                    }

                    string sHusband = reader["IDIRHusb"].ObjectToString();


                    if (!string.IsNullOrEmpty(sHusband) && sHusband != "0")              // woman with a husband
                    {
                        sHusbandName = reader["HusbSurname"].ObjectToString();
                        string sWife = reader["IDIRWife"].ObjectToString();
                        // IDs are compared as strings, so this only matches when IDIRWife's text
                        // equals LinkedID exactly.
                        if (!string.IsNullOrEmpty(sWife) && sWife != "0" && string.Compare(sWife, person.LinkedID, false) == 0
                                    && string.Compare(person.Sex, "F", true) == 0)
                        {
                            // strLoc is reused here to hold the current MarriedNames, not a
                            // location.
                            strLoc = person.MarriedNames.ToString();
                            if (string.IsNullOrEmpty(strLoc))
                            {
                                person.MarriedNames = sHusbandName;
                            }
                            else
                            {
                                // A substring test, as in ProcessMarriages, so a surname contained
                                // in one already listed is skipped.
                                if (!strLoc.Contains(sHusbandName))
                                {
                                    person.MarriedNames = strLoc + " | " + sHusbandName;
                                }
                            }
                        }
                    }
                }
                reader.Close();
            }
            return;

        }
        /// <summary>
        /// For major version 8 and above, replaces a leading path token with a real folder. The
        /// tokens are tried in this order: [Family File Folder], [Default Media Folder], [My
        /// Documents], [My Pictures], [Desktop]. The first match wins, and matching ignores case.
        /// The character after the token is dropped, so "[Desktop]\a.jpg" becomes the Desktop
        /// folder with its trailing backslash plus "a.jpg". Older versions, empty names and names
        /// without a token come back unchanged.
        /// </summary>
        public string RemoveMyDocsToken(string sName)
        {
            string retString;
            if (mDBMajorVersion >= 8)              // if so, filenames can have enviornment variables at the begging of path
            {
                if (!string.IsNullOrEmpty(sName))
                {
                    // This overwrites the mMyDocsFolder field itself, so the trailing backslash
                    // stays for later calls.
                    mMyDocsFolder = EndingBackSlash(mMyDocsFolder);
                    string fileFolder = Path.GetDirectoryName(this.FilePath);
                    fileFolder = EndingBackSlash(fileFolder);
                    int nameLen = fileFolder.Length;
                    // Each token is checked only when its folder resolved to a non-empty string.
                    if (nameLen > 0)
                    {
                        nameLen = "[Family File Folder]".Length;
                        if (sName.ToLower().StartsWith("[family file folder]"))
                        {
                            // Substring(nameLen + 1) skips the token and one separator character.
                            // For a token of length 20, the text from index 21 on is kept.
                            retString = fileFolder + sName.Substring(nameLen + 1);
                            return retString;
                        }
                    }

                    mDefaultMediaFolder = EndingBackSlash(mDefaultMediaFolder);
                    nameLen = mDefaultMediaFolder.Length;
                    if (nameLen > 0)
                    {
                        nameLen = "[Default Media Folder]".Length;
                        if (sName.ToLower().StartsWith("[default media folder]"))
                        {
                            sName = mDefaultMediaFolder + sName.Substring(nameLen + 1);
                            // This test runs on the already substituted name, so it only fires
                            // when mDefaultMediaFolder itself begins with the token. Replace
                            // matches only the exact casing "[MyDocsLFTPath]".
                            if (sName.ToLower().StartsWith("[mydocslftpath]"))
                            {
                                sName = sName.Replace("[MyDocsLFTPath]", mMyDocsFolder + mLFTFolder);
                            }
                            retString = sName;
                            return retString;
                        }
                    }
                    if (mMyDocsFolder.Length > 0)
                    {
                        nameLen = "[My Documents]".Length;
                        if (sName.ToLower().StartsWith("[my documents]"))
                        {
                            retString = mMyDocsFolder + sName.Substring(nameLen + 1);
                            return retString;
                        }
                    }
                    // My Pictures and Desktop are looked up on each call; they are not cached in
                    // fields as My Documents is.
                    fileFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures);
                    fileFolder = EndingBackSlash(fileFolder);
                    if (fileFolder.Length > 0)
                    {
                        nameLen = "[My Pictures]".Length;
                        if (sName.ToLower().StartsWith("[my pictures]"))
                        {
                            retString = fileFolder + sName.Substring(nameLen + 1);
                            return retString;
                        }
                    }
                    fileFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory);
                    fileFolder = EndingBackSlash(fileFolder);
                    if (fileFolder.Length > 0)
                    {
                        nameLen = "[Desktop]".Length;
                        if (sName.ToLower().StartsWith("[desktop]"))
                        {
                            retString = fileFolder + sName.Substring(nameLen + 1);
                            return retString;
                        }
                    }
                }
                retString = sName;
            }
            else
            {
                retString = sName;
            }
            return retString;
        }


        /// <summary>
        /// Rewrites some tblBR media rows so that placeholder images and URLs sit in the expected
        /// columns. It runs only when mDBVersion is at least 800, which major version 8 and above
        /// always meet. An update failure is logged with its SQL and rethrown, and the outer
        /// handler then logs it again and rethrows.
        /// </summary>
        private void RepairMediaRecs()
        {
            // some legacy media rec types corrupted, attempting to repair
            try
            {
                if (mDBVersion >= 800)
                {
                    OleDbCommand cmd = Connection.CreateCommand();
                    // Rows are picked only when PicType is above zero, IDBPPic is above 1 and the
                    // lower-cased FilingRef contains "fenvalix".
                    cmd.CommandText = "SELECT * FROM tblBR WHERE ((PicType>0) AND (IDBPPic>1) AND (InStr(LCase([FilingRef]),'fenvalix')>0));";
                    OleDbDataReader reader = cmd.ExecuteReader();
                    while (reader.Read())
                    {
                        int iderBR = reader["IDBR"].ObjectToInt();
                        string picname = reader["PicName"].IsDBNull() ? "" : reader["PicName"].ObjectToString();
                        string picsoundname = reader["PicSoundname"].IsDBNull() ? "" : reader["PicSoundname"].ObjectToString();
                        // Quotes are doubled because these values are embedded in double-quoted
                        // literals in the UPDATE built below.
                        picname = picname.QuoteDoubler();
                        picsoundname = picsoundname.QuoteDoubler();
                        string picurl = reader["PicNameURL"].IsDBNull() ? "" : reader["PicNameURL"].ObjectToString();
                        string picsoundurl = reader["PicSoundNameURL"].IsDBNull() ? "" : reader["PicSoundNameURL"].ObjectToString();
                        picurl = picurl.QuoteDoubler();
                        picsoundurl = picsoundurl.QuoteDoubler();
                        int idbpPic = reader["IDBPPic"].ObjectToInt();
                        int idbpSound = reader["IDBPSound"].ObjectToInt();
                        int nMediaType = reader["PicType"].ObjectToInt();
                        bool bChanged = false;

                        switch (nMediaType)
                        {
                            // The letter, vital and form cases differ only in the placeholder
                            // image. If the URL is empty, the old picture name becomes the URL,
                            // the picture id moves into IDBPSound, IDBPPic becomes 1 and the sound
                            // fields are cleared.
                            case (int)EMediaType.emtLetter:
                                if (string.IsNullOrEmpty(picurl))
                                {
                                    picsoundurl = "";
                                    picsoundname = "";
                                    picurl = picname;
                                    picname = "ls.jpg";
                                    idbpSound = idbpPic;
                                    idbpPic = 1;
                                    bChanged = true;
                                }
                                break;
                            case (int)EMediaType.emtVital:
                                if (string.IsNullOrEmpty(picurl))
                                {
                                    picsoundurl = "";
                                    picsoundname = "";
                                    picurl = picname;
                                    picname = "lv.jpg";
                                    idbpSound = idbpPic;
                                    idbpPic = 1;
                                    bChanged = true;
                                }
                                break;
                            case (int)EMediaType.emtForm:
                                if (string.IsNullOrEmpty(picurl))
                                {
                                    picsoundurl = "";
                                    picsoundname = "";
                                    picurl = picname;
                                    picname = "lf.jpg";
                                    idbpSound = idbpPic;
                                    idbpPic = 1;
                                    bChanged = true;
                                }
                                break;
                            // For video, the sound name moves into the empty sound URL, the
                            // picture becomes the placeholder and both path ids become 1. PicType
                            // values without a case are left unchanged.
                            case (int)EMediaType.Video:
                                if (string.IsNullOrEmpty(picsoundurl))
                                {
                                    picsoundurl = picsoundname;
                                    picsoundname = "";
                                    picname = "lw.jpg";
                                    picurl = "";
                                    idbpPic = 1;
                                    idbpSound = 1;
                                    bChanged = true;
                                }
                                break;

                        }
                        if (bChanged)
                        {
                            bChanged = false;
                            string SQLstmt = $"UPDATE tblBR SET PicName = \"{picname}\", PicSoundname = \"{picsoundname}\", PicNameURL = \"{picurl}\", " +
                                            $"PicSoundNameURL = \"{picsoundurl}\", IDBPPic = {idbpPic}, IDBPSound = {idbpSound} WHERE IDBR = {iderBR}";
                            // The UPDATE runs on conMain while the reader from Connection is still
                            // open, one row at a time.
                            OleDbCommand updateCMD = new OleDbCommand(SQLstmt, conMain);
                            try
                            {
                                updateCMD.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                                {
                                    Priority = ELogPriority.Error,
                                    Description = $"Repairing Media Records.  SQL String: {SQLstmt}",
                                    TechInfo = "",
                                    exception = ex,
                                    TransferMode = (mbDocumentExportInProgress ?
                                            EDataTransferType.fenvalixDocExport :
                                            EDataTransferType.Import)
                                });

                                throw ex;
                            }
                        }
                    }
                    reader.Close();
                }
            }
            catch (OleDbException ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "Error repairing media records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = (mbDocumentExportInProgress ?
                                            EDataTransferType.fenvalixDocExport :
                                            EDataTransferType.Import)
                });

                throw ex;
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "Error repairing media records.",
                    TechInfo = "",
                    exception = ex,
                    TransferMode = (mbDocumentExportInProgress ?
                                            EDataTransferType.fenvalixDocExport :
                                            EDataTransferType.Import)
                });


                throw ex;
            }
        }

        /// <summary>
        /// Adds each item whose Include is set through AddFileToLegacy and logs each success. For
        /// iderType values below DBIdSelfDefine.Event, ider is replaced by idir, and that
        /// assignment lasts for the rest of the loop. An item whose FileName is "&lt;URL&gt;" is
        /// logged by its FilePath alone. Any other item first gets a trailing backslash added to
        /// the model's FilePath.
        /// </summary>
        public override void SaveMediaLinks(List<MediaRecModel> mediaList, byte iderType, long ider, long idir)
        {
            foreach (MediaRecModel mediaRecModel in mediaList)
            {
                if (mediaRecModel.Include)
                {
                    // Record types ranked below Event are attached to the individual, so the
                    // individual's id is used as the owner.
                    if (iderType < DBIdSelfDefine.Event)
                        ider = idir;
                    bool bOK = AddFileToLegacy(mediaRecModel.FilePath, ider, iderType, mediaRecModel);

                    if (bOK)
                    {
                        if (string.Compare(mediaRecModel.FileName, "<URL>", false) != 0)
                        {
                            if (!mediaRecModel.FilePath.EndsWith(@"\"))
                            {
                                mediaRecModel.FilePath = mediaRecModel.FilePath + @"\";
                            }
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                            {
                                Priority = ELogPriority.Information,
                                Description = $"Event media added to Legacy Db: {mediaRecModel.FilePath + mediaRecModel.FileName}",
                                TechInfo = "",
                                exception = null,
                                TransferMode = (mbDocumentExportInProgress ?
                                                EDataTransferType.fenvalixDocExport :
                                                EDataTransferType.Import)
                            });

                        }
                        else
                        {
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage
                            {
                                Priority = ELogPriority.Information,
                                Description = $"Media added to Legacy Db: {mediaRecModel.FilePath}",
                                TechInfo = "",
                                exception = null,
                                TransferMode = (mbDocumentExportInProgress ?
                                                EDataTransferType.fenvalixDocExport :
                                                EDataTransferType.Import)
                            });
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Returns the path-table id for a file path. Paths beginning with "http" or "ftp:", in any
        /// case, get id 1 with no lookup. Any other path is converted with AddMyDocsToken and then
        /// looked up. GetPathID returning -1 means not found, in which case AddFilePath adds it and
        /// its result is returned.
        /// </summary>
        internal long SetFilePath(string PicPath)       // Legacy only, handle default token stuff
        {
            long retval;
            // The single "|" evaluates both StartsWith calls; the result is the same as with "||".
            if (!(PicPath.ToLower().StartsWith("http") | PicPath.ToLower().StartsWith("ftp:")))
            {
                string picpath = this.AddMyDocsToken(PicPath);
                long pathID = -1;
                pathID = GetPathID(picpath);
                if (pathID != -1)
                {
                    retval = pathID;
                }
                else
                {
                    retval = AddFilePath(picpath);
                }
            }
            else
            {
                retval = 1;
            }
            return retval;
        }
    }
}
