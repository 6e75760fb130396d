/*
 * Loads person, source and repository rows from the OLE DB connection into an in-memory DataSet,
 * and provides the lookups used while exporting events: alternate names, counts, event ordering
 * and event type matching. GetDBVersion sets mDBVersion, mDBMajorVersion and mDBMinorVersion, and
 * FillDTMgrDataSet and several helpers read those fields to choose their tables and SQL, so the
 * version must be read before they run. Most queries go through conMain; GetDBVersion uses
 * Connection. Failures are reported in two ways: through _dialogService dialogs, or as
 * ImportExportLogMessage entries sent on the DevExpress Messenger. GetEventType chains
 * GetEventTypeIndex, the stored ExternalEventTypeLinks and, as a last resort, a modal picker built
 * from GetEvtTypeList.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Reflection.Emit;
using System.Runtime;
using System.Security.Policy;
using System.Windows;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /////////////////////////////////////////////////////////////////////
        // FillDTMgrDataSet
        //
        //	Load the database data into the data set
        //	This is a simple brute force approach so that we have the data in
        //	memory and can look up records with relative ease.
        //
        public override bool FillDTMgrDataSet()
        {
            // dsDataSet is replaced before anything is read, so after a failure it holds only the
            // tables added before the exception, never the earlier data.
            dsDataSet = new DataSet();

            // Load Person Table
            try
            {
                // mDBVersion is major*100 plus the character code of the minor letter (see
                // GetDBVersion), so a version string of "8A" gives 865 and runs the media repair
                // first.
                if (mDBVersion >= 800)
                {
                    RepairMediaRecs();
                }

                // Each command gets its own adapter and fills exactly one table; they all share
                // conMain.
                OleDbCommand cmd = conMain.CreateCommand();
                _ = conMain.CreateCommand();
                OleDbCommand cmdSource = conMain.CreateCommand();
                OleDbCommand cmdRepository = conMain.CreateCommand();

                dsDataSet = new DataSet();
                // The three person queries return the same column names and differ only in where
                // FSID comes from. For example, "7J" gives 700+74 = 774 and takes this branch with
                // an empty FSID. "7N" gives 778 and joins tblFS. 776 and 777 fall through to the
                // last branch, which reads IR.FSID.
                if (mDBVersion < 776)
                {
                    // GivenT adds separators only when a part is non-empty: Prefix "Dr", GivenName
                    // "Ann" and Title "Jr" give "Dr Ann, Jr", while an empty Prefix and Title give
                    // just "Ann". Literal '' columns keep the column set identical across the
                    // branches, and WHERE IR.ID > 1 leaves out the rows with ID 0 and 1.
                    cmd.CommandText = ("SELECT IR.ID AS UniqueID, IR.IDIR AS LinkedID, '' AS AlternatePersonID, '' AS AltSurnames, IR.Surname AS Surname, " +
                        "IIf([IR]![Prefix]>'',[IR]![Prefix]+' ','')+[IR]![GivenName]+IIf([IR]![Title]>'',', '+[IR]![Title],'') AS GivenT, " +
                        "IR.GivenName AS Given, '' AS Nickname, '' AS Alias, IR.Prefix AS Prefix, IR.Title AS Suffix, '' AS MarriedNames, IR.Gender AS Sex, " +
                        "IR.BirthD AS BirthYear, '' AS MarriageYear, IR.DeathD AS DeathYear, IR.UserRef AS RefNo, IR.AncestralRef AS AFN, '' AS FSID, " +
                        "IR.Updated AS UpdtdDate, IR.UpdatedTime AS UpdtdTime, '' AS MarriageLoc, IB.Location AS BirthLoc, ID.Location AS DeathLoc, " +
                        "'' AS MarOrder, IR.Notes AS Remarks, IR.ChrisD As BaptismDate, IC.Location As BaptismLoc, " +
                        "IR.BuriedD As BuriedDate, IU.Location As BuriedLoc, IR.ChrTerm, IR.IntelliShare AS UID " +
                        "FROM(((tblIR AS IR LEFT JOIN tblLR AS IB ON IR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON IR.IDLRDEATH = ID.IDLR) " +
                        "LEFT JOIN tblLR As IC ON IR.IDLRChris = IC.IDLR) LEFT JOIN tblLR AS IU ON IR.IDLRBuried = IU.IDLR WHERE IR.ID > 1; ");
                }
                else if (mDBVersion >= 778)
                {
                    // Added switch from HistoryEvent to tblLR ties (by EPeron IDLRs) for burial and baptism
                    // Added link for FS
                    cmd.CommandText = ("SELECT IR.ID AS UniqueID, IR.IDIR AS LinkedID, '' AS AlternatePersonID, '' AS AltSurnames, IR.Surname AS Surname, " +
                        "IIf([IR]![Prefix]>'',[IR]![Prefix]+' ','')+[IR]![GivenName]+IIf([IR]![Title]>'',', '+[IR]![Title],'') AS GivenT, " +
                        "IR.GivenName AS Given, '' AS Nickname, '' AS Alias, IR.Prefix AS Prefix, IR.Title AS Suffix, '' AS MarriedNames, IR.Gender AS Sex, " +
                        "IR.BirthD AS BirthYear, '' AS MarriageYear, IR.DeathD AS DeathYear, IR.UserRef AS RefNo, IR.AncestralRef AS AFN, FS.FSID AS FSID, " +
                        "IR.Updated AS UpdtdDate, IR.UpdatedTime AS UpdtdTime, '' AS MarriageLoc, IB.Location AS BirthLoc, ID.Location AS DeathLoc, " +
                        "'' AS MarOrder, IR.Notes AS Remarks, IR.ChrisD As BaptismDate, IC.Location As BaptismLoc, " +
                        "IR.BuriedD As BuriedDate, IU.Location As BuriedLoc, IR.ChrTerm, IR.IntelliShare AS UID " +
                        "FROM((((tblIR AS IR LEFT JOIN tblLR AS IB ON IR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON IR.IDLRDEATH = ID.IDLR) " +
                        "LEFT JOIN tblLR As IC ON IR.IDLRChris = IC.IDLR) LEFT JOIN tblLR AS IU ON IR.IDLRBuried = IU.IDLR) LEFT JOIN tblFS FS ON IR.IDIR = FS.IDIR " +
                        "WHERE IR.ID > 1; ");
                }
                else
                {
                    // This branch is reached only for mDBVersion 776 and 777.
                    cmd.CommandText = ("SELECT IR.ID AS UniqueID, IR.IDIR AS LinkedID, '' AS AlternatePersonID, '' AS AltSurnames, IR.Surname AS Surname, " +
                        "IIf([IR]![Prefix]>'',[IR]![Prefix]+' ','')+[IR]![GivenName]+IIf([IR]![Title]>'',', '+[IR]![Title],'') AS GivenT, " +
                        "IR.GivenName AS Given, '' AS Nickname, '' AS Alias, IR.Prefix AS Prefix, IR.Title AS Suffix, '' AS MarriedNames, IR.Gender AS Sex, " +
                        "IR.BirthD AS BirthYear, '' AS MarriageYear, IR.DeathD AS DeathYear, IR.UserRef AS RefNo, IR.AncestralRef AS AFN, IR.FSID AS FSID, " +
                        "IR.Updated AS UpdtdDate, IR.UpdatedTime AS UpdtdTime, '' AS MarriageLoc, IB.Location AS BirthLoc, ID.Location AS DeathLoc, " +
                        "'' AS MarOrder, IR.Notes AS Remarks, IR.ChrisD As BaptismDate, IC.Location As BaptismLoc, " +
                        "IR.BuriedD As BuriedDate, IU.Location As BuriedLoc, IR.ChrTerm, IR.IntelliShare AS UID " +
                        "FROM (((tblIR AS IR LEFT JOIN tblLR AS IB ON IR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON IR.IDLRDEATH = ID.IDLR) " +
                        "LEFT JOIN tblLR As IC ON IR.IDLRChris = IC.IDLR) LEFT JOIN tblLR AS IU ON IR.IDLRBuried = IU.IDLR WHERE IR.ID > 1; ");
                }
                // OleDbDataAdapter.Fill opens conMain if it is closed and then returns it to its
                // previous state, so no explicit Open is needed here.
                OleDbDataAdapter personAdapter =
                    new OleDbDataAdapter(cmd);

                // Fill the DataSet with values from the Data
                // source using the DataAdapter.
                dsDataSet.Tables.Add(new DataTable());
                // Tables are addressed by index straight after Add, so the order of the three Add
                // calls decides which index each table name gets.
                _ = personAdapter.Fill(dsDataSet.Tables[0]);
                dsDataSet.Tables[0].TableName = "tblPeople";

                // Primary Key
                dsDataSet.Tables[0].PrimaryKey = new DataColumn[] { dsDataSet.Tables[0].Columns["LinkedID"] };

                // Source Table
                // Added use standard here for the event detail (which goes away after the FillEventPersons call for legacy)
                if (mDBMajorVersion > 6)
                {
                    // The INNER JOIN to tblST drops any source whose IDST has no type row. The
                    // LEFT JOIN to tblAR keeps sources without a repository, leaving Repository
                    // Name null.
                    cmdSource.CommandText = ("SELECT tblSR.IDSR AS SourceID, tblSR.IDSR AS ExternalID, tblSR.SrcTitle AS [SourceTitle], tblSr.SrcName as [SourceLabel], '' as [URL], tblSR.SrcAuthor AS [SourceAuthor], " +
                        "tblSR.SrcPubl as [SrcPubl], tblSR.SrcNote as [SrcNote], tblSR.SrcCallNum as [SrcCallNum], \"\" as [SrcRollNum], '' as [TemplateCode], \"\" as [SrcMPub], tblSR.FilingRef as [FilingRef], tblSR.IDAR as [IDAR], " +
                        "tblAR.AddrName AS [Repository Name], tblST.SrcType AS [Document Type], '' as [BulkCapture], tblSR.Contents AS Contents, tblSR.UseStandard AS UseStandard FROM (tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST) " +
                        " LEFT JOIN tblAR ON tblSR.IDAR = tblAR.IDAR WHERE [tblSR].[IDSR] > 1");
                }
                else
                {
                    cmdSource.CommandText = ("SELECT tblSR.IDSR AS SourceID, tblSR.IDSR AS ExternalID, tblSR.SrcTitle AS [SourceTitle], tblSr.SrcName as [SourceLabel], '' as [URL], tblSR.SrcAuthor AS [SourceAuthor], " +
                        "tblSR.SrcPubl as [SrcPubl], tblSR.SrcNote as [SrcNote], tblSR.SrcCallNum as [SrcCallNum], '' as [BulkCapture], '' as [TemplateCode], tblSR.SrcRollNum as [SrcRollNum], " +
                        "tblSR.SrcMPub as [SrcMPub], tblSR.FilingRef as [FilingRef], tblSR.IDAR as [IDAR], " +
                        "tblAR.AddrName AS [Repository Name], tblST.SrcType AS [Document Type], '' AS Contents, 1 AS UseStandard FROM (tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST) LEFT JOIN tblAR ON tblSR.IDAR = tblAR.IDAR WHERE [tblSR].[IDSR] > 1");
                }

                OleDbDataAdapter sourceAdapter =
                    new OleDbDataAdapter(cmdSource);

                // Fill the DataSet with values from the Data
                // source using the DataAdapter.
                dsDataSet.Tables.Add(new DataTable());
                _ = sourceAdapter.Fill(dsDataSet.Tables[1]);
                dsDataSet.Tables[1].TableName = "tblSource";

                // Primary Key
                DataColumn[] sourceCols = { dsDataSet.Tables[1].Columns["SourceID"] };
                // SourceID and ExternalID both carry IDSR, and the key is on SourceID, so
                // Rows.Find takes an IDSR value.
                dsDataSet.Tables[1].PrimaryKey = sourceCols;

                // Repository Table
                cmdRepository.CommandText = "SELECT tblAR.IDAR, tblAR.AddrName, tblAR.Address1, tblAR.Address2, tblAR.City, " +
                    "tblAR.State, tblAR.ZipCode, tblAR.Country, tblAR.Email, tblAR.HomePage " +
                    "FROM tblAR WHERE tblAR.Kind = 2;";

                OleDbDataAdapter repositoryAdapter =
                    new OleDbDataAdapter(cmdRepository);

                // Fill the DataSet with values from the Data
                // source using the DataAdapter.
                dsDataSet.Tables.Add(new DataTable());
                _ = repositoryAdapter.Fill(dsDataSet.Tables[2]);
                dsDataSet.Tables[2].TableName = "tblRepos";

                // Primary Key
                DataColumn[] repositoryCols = { dsDataSet.Tables[2].Columns["IDAR"] };
                dsDataSet.Tables[2].PrimaryKey = repositoryCols;

            }
            catch (OleDbException ex)
            {
                // Both catch blocks log the exception, show the same dialog and return false.
                // Callers must check the result because dsDataSet may be only partly filled.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the Legacy file.", "Try running the Legacy Check/Repair tool or contact Fenvalix Support", ex.Message, true);
                return false;  // 2021.3
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the Legacy file.", "Try running the Legacy Check/Repair tool or contact Fenvalix Support", ex.Message, true);
                return false;  // 2021.3
            }
            return true;
        }

        /// <summary>
        /// Walks the export's events in order, and each event's persons, and returns the first
        /// non-empty SourceDetail belonging to personid. If person 12 has an empty detail in the
        /// first event and "p. 4" in the second, the result is "p. 4". No match gives "", and
        /// SyncExport itself is not modified.
        /// </summary>
        private string FindSrcDetail(ref CSyncExport SyncExport, long personid)
        {
            foreach (var evt in SyncExport.Events)
            {
                foreach (EventPersonModel ep in evt.EventPersons)
                {
                    if (ep.FenvalixPersonID == personid)
                    {
                        if (!string.IsNullOrEmpty(ep.SrcDetail.SourceDetail))
                        {
                            return ep.SrcDetail.SourceDetail;
                        }
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Returns the IDNX of the tblNX row for idir whose given name, surname, prefix and title
        /// all equal ePerson's Actual* values. If several rows match, the last row read wins and
        /// supplies idnr. count receives the number of rows with Order above 0 and is reset to 0
        /// first. idnr is written only on a match, so otherwise it keeps the caller's value. The
        /// result is 0 when idir is 0, when nothing matches, or after an exception inside the read
        /// loop.
        /// </summary>
        private long GetAltNameID(long idir, ref EventPersonModel ePerson, ref int count, ref long idnr)
        {
            long lRet;
            long lNameID = 0;
            count = 0;

            if (idir != 0)
            {
                string sSQL = string.Format("SELECT * FROM tblNX WHERE IDIR = {0}", idir);
                OleDbCommand cmdTemp = new OleDbCommand(sSQL, conMain);
                // ExecuteReader runs before the try, so a failing query propagates to the caller
                // rather than showing the dialog.
                OleDbDataReader rdrNames = cmdTemp.ExecuteReader();

                string lNameSurname = "";
                string lNamePrefix = "";
                string lNameTitle = "";

                try
                {
                    while (rdrNames.Read())
                    {
                        if (TextUtils.ObjectToInt(rdrNames["Order"]) > 0)
                        {
                            count++;
                        }

                        // DBNull columns become "", so they match only Actual* values that are
                        // empty strings; a null Actual* value compares as less than "" and never
                        // matches.
                        string lNameGivenName = rdrNames["GivenName"] is DBNull ? "" : TextUtils.ObjectToString(rdrNames["GivenName"]);
                        lNameSurname = rdrNames["Surname"] is DBNull ? "" : TextUtils.ObjectToString(rdrNames["Surname"]);
                        lNamePrefix = rdrNames["Prefix"] is DBNull ? "" : TextUtils.ObjectToString(rdrNames["Prefix"]);
                        lNameTitle = rdrNames["Title"] is DBNull ? "" : TextUtils.ObjectToString(rdrNames["Title"]);

                        // string.Compare with ignoreCase false is case-sensitive and
                        // culture-aware, so "smith" does not match "Smith".
                        if (string.Compare(lNameGivenName, ePerson.ActualGiven, false) == 0
                            && string.Compare(lNameSurname, ePerson.ActualSurname, false) == 0
                            && string.Compare(lNamePrefix, ePerson.ActualPrefix, false) == 0
                            && string.Compare(lNameTitle, ePerson.ActualSuffix, false) == 0
                            )
                        {
                            lNameID = TextUtils.ObjectToLong(rdrNames["IDNX"]);
                            idnr = TextUtils.ObjectToLong(rdrNames["IDNR"]);
                        }
                    }
                    rdrNames.Close();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _dialogService.ShowExceptionMessage("An error occurred while attempting to get the connection status to the Legacy file.", "Contact Fenvalix Support", ex.Message, true);
                    lNameID = 0;
                }
                lRet = lNameID;
            }
            else
            {
                lRet = lNameID;
            }

            return lRet;
        }

        /// <summary>
        /// Returns tblIR.BirthSD for idir as a boxed long, or the fixed value -99999999 when idir
        /// is below 1 and no query runs.
        /// </summary>
        private object GetBirthSD(long idir)
        {
            object lRet = 0;
            OleDbCommand cmd2 = conMain.CreateCommand();

            if (idir >= 1L)
            {
                cmd2.CommandText = "SELECT tblIR.BirthSD FROM tblIR WHERE tblIR.IDIR = " + Convert.ToString(idir);
                long lVal = -99999999L;
                lVal = TextUtils.ObjectToLong(cmd2.ExecuteScalar());
                if (lVal.GetType() == typeof(System.DBNull))
                {
                    lVal = -99999999L;
                }

                lRet = lVal;
            }
            else
            {
                lRet = -99999999;
            }
            return lRet;
        }

        /// <summary>
        /// Counts tblCR rows whose IDMR equals mrin. If the query fails, the dialog is shown and 0
        /// is returned, so callers cannot tell a failure from an empty result.
        /// </summary>
        internal long GetCRCount(long mrin)
        {
            long cnt = 0L;

            OleDbCommand cmd = conMain.CreateCommand();
            try
            {
                cmd.CommandText = string.Format("SELECT COUNT(*) FROM tblCR WHERE IDMR={0}", mrin);
                cnt = TextUtils.ObjectToLong(cmd.ExecuteScalar());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to get the connection status to the Legacy file.", "Contact Fenvalix Support", ex.Message, true);
            }

            return cnt;
        }

        /// <summary>
        /// Reads the Version setting from tblHR and derives the version fields the rest of this
        /// class branches on. A string starting with "1" has a two-digit major, so "10X" gives
        /// major 10 and minor "X"; any other string has a one-digit major, so "8a" gives major 8
        /// and minor "A". If TryParse fails, the major stays 0.
        /// </summary>
        public override string GetDBVersion()
        {
            OleDbCommand comm = Connection.CreateCommand();
            comm.CommandText = "SELECT tblHR.Setting FROM tblHR WHERE tblHR.Item = 'Version'";

            string sLegacyVersion = TextUtils.ObjectToString(comm.ExecuteScalar());
            // The fields are reset first, so an empty or null setting leaves major 0 and minor "
            // ", which gives mDBVersion 32.
            mDBVersion = 0;
            mDBMajorVersion = 0;
            mDBMinorVersion = " ";

            if (!string.IsNullOrEmpty(sLegacyVersion))
            {
                if (sLegacyVersion.StartsWith("1"))
                {
                    int.TryParse(sLegacyVersion.Substring(0, 2), out mDBMajorVersion);
                    mDBMinorVersion = sLegacyVersion.Substring(2, 1).ToUpper();
                }
                else
                {
                    int.TryParse(sLegacyVersion.Substring(0, 1), out mDBMajorVersion);
                    mDBMinorVersion = sLegacyVersion.Substring(1, 1).ToUpper();
                }
            }
            // Adding the char uses its character code: "8A" gives 800 + 65 = 865, and "10X" gives
            // 1000 + 88 = 1088.
            mDBVersion = (mDBMajorVersion * 100) + mDBMinorVersion[0];

            return sLegacyVersion;
        }

        /// <summary>
        /// For major version 8 and up, the result is mMyDocsFolder joined with mLFTFolder, both
        /// passed through EndingBackSlash. Earlier versions get "". The result depends on
        /// GetDBVersion having run.
        /// </summary>
        public override string GetDefaultMediaFolder()
        {
            string fixedFolder;
            if (mDBMajorVersion >= 8)
            {
                string lftFolder = EndingBackSlash(mMyDocsFolder) + mLFTFolder;
                fixedFolder = EndingBackSlash(lftFolder);
            }
            else
            {
                fixedFolder = "";
            }
            return fixedFolder;
        }

        /// <summary>
        /// Counts tblSX rows for one IDIME and Type. There is no try block here, so query errors
        /// reach the caller.
        /// </summary>
        private long GetDetailCount(long idime, byte rtype)
        {
            string sSQL;

            OleDbCommand cmd = conMain.CreateCommand();

            sSQL = string.Format("SELECT COUNT(*) FROM tblSX WHERE IDIME={0} and [Type]={1}", idime.ToString(), rtype.ToString());
            cmd.CommandText = sSQL;

            return TextUtils.ObjectToLong(cmd.ExecuteScalar());
        }

        /// <summary>
        /// Counts a person's event links of one type. Major version 8 and up reads tblEX, and older
        /// versions read tblER. A failure shows the dialog and returns 0.
        /// </summary>
        internal long GetEventCount(long idir, int idtype)
        {
            long cnt = 0L;

            OleDbCommand cmd = conMain.CreateCommand();

            try
            {
                // 2021.3, Optional ER table access if forced by database version code.
                if (mDBMajorVersion >= 8)
                {
                    cmd.CommandText = string.Format("SELECT COUNT(*) FROM tblEX WHERE IDIR={0} AND IDType={1}", idir, idtype);
                }
                else
                {
                    cmd.CommandText = string.Format("SELECT COUNT(*) FROM tblER WHERE IDIR={0} AND IDType={1}", idir, idtype);
                }

                cnt = TextUtils.ObjectToLong(cmd.ExecuteScalar());
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while checking Event Link count in Legacy file.", "Contact Fenvalix Support", ex.Message, true);
            }

            return cnt;
        }

        /// <summary>
        /// Finds the Order slot where a new event with sort date evtSortDate belongs among the
        /// person's existing events of this type, and renumbers the later rows in the database to
        /// open that slot. For rows with Order 0, 1, 2 and EventSD 100, 200, 300, a date of 150
        /// returns 1 and moves the old rows 1 and 2 to 2 and 3. A date of 400 changes nothing and
        /// returns the row count, 3.
        /// </summary>
        private long GetEventOrder(ref DocumentEventModel evt, long iderType, long idir, int evtSortDate)
        {
            long lRet;
            OleDbDataReader rdrEvents = null;

            OleDbCommand cmd = conMain.CreateCommand();
            OleDbCommand cmd2a = conMain.CreateCommand();

            // force burial events to treatment as user-defined event types.
            if (iderType != 20)
            {
                iderType = 0;
            }

            if (mDBMajorVersion >= 8)
            {
                // From major version 8, the order lives on tblEX link rows, which are joined to
                // tblER for EventSD and updated by IDEX. Older versions order and update tblER
                // rows directly by IDER.
                cmd.CommandText = string.Format("SELECT * FROM tblEX INNER JOIN tblER On tblEX.IDER=tblER.IDER WHERE tblEX.IDIR={0} AND tblEX.IDType={1} ORDER BY [tblEX].[Order]", idir, iderType);
            }
            else
            {
                cmd.CommandText = string.Format("SELECT * FROM tblER WHERE IDIR={0} AND IDType={1} ORDER BY [Order]", idir, iderType);
            }

            int lInsertOrder = -1;
            int lCurrNewOrder = 0;
            bool bNewOrderFound = false;
            int orderCount = 0;

            try
            {
                rdrEvents = cmd.ExecuteReader();
                while (rdrEvents.Read())
                {
                    orderCount++;

                    if (mDBMajorVersion >= 8)
                    {
                        // The comparison is strict, so an event with the same sort date as an
                        // existing one is placed after it.
                        if (evtSortDate < TextUtils.ObjectToInt(rdrEvents["EventSD"]) && !bNewOrderFound)
                        {
                            bNewOrderFound = true;
                            lInsertOrder = TextUtils.ObjectToInt(rdrEvents["Order"]);
                            lCurrNewOrder = lInsertOrder + 1;
                        }

                        // Renumber all events afterwards
                        if (bNewOrderFound)
                        {
                            // Renumbering counts upward from the insert slot plus 1, not from each
                            // row's old value, so any gaps in the later orders are closed.
                            lRet = TextUtils.ObjectToLong(rdrEvents["IDEX"]);
                            cmd2a.CommandText = string.Format("UPDATE tblEX SET [Order] = {0} WHERE IDEX = {1}", lCurrNewOrder, lRet);
                            _ = cmd2a.ExecuteNonQuery();
                            lCurrNewOrder++;
                        }
                    }
                    else
                    {
                        if (evtSortDate < TextUtils.ObjectToInt(rdrEvents["EventSD"]) && !bNewOrderFound)
                        {
                            bNewOrderFound = true;
                            lInsertOrder = TextUtils.ObjectToInt(rdrEvents["Order"]);
                            lCurrNewOrder = lInsertOrder + 1;
                        }

                        // Renumber all events afterwards
                        if (bNewOrderFound)
                        {
                            lRet = TextUtils.ObjectToInt(rdrEvents["IDER"]);
                            cmd2a.CommandText = string.Format("UPDATE tblER SET [Order] = {0} WHERE IDER = {1}", lCurrNewOrder, lRet);
                            _ = cmd2a.ExecuteNonQuery();
                            lCurrNewOrder++;
                        }
                    }
                }

                // A value of -1 means no existing event sorts later, so the new event is appended
                // at the row count.
                if (lInsertOrder == -1)
                {
                    lInsertOrder = orderCount;
                }

                rdrEvents.Close();
            }
            catch (Exception ex)
            {
                // The error is logged with the SQL, the reader is closed, and the exception is
                // rethrown. UPDATEs already executed in the loop stay applied.
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = string.Format("Error getting or updating event order, SQL: {0}", cmd.CommandText),
                    TechInfo = "",
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.Export
                });
                if (rdrEvents != null && !rdrEvents.IsClosed)
                {
                    rdrEvents.Close();
                }
                throw ex;
            }
            return lInsertOrder;
        }

        /// <summary>
        /// Resolves the event's type to a tblET IDET. It first tries the event type name, then a
        /// stored ExternalEventTypeLinks entry for this sync file, record type 4 and the event's
        /// type id, and finally asks the user. The result is the IDET, the fixed value
        /// GetEventTypeIndex returns for the names in its list, or -1 when the user skips or
        /// creation fails. It is 0 only if no tblET types exist to offer.
        /// </summary>
        public long GetEventType(DocumentEventModel evt, bool bForceEvent = false)
        {
            long evtTypeID;
            long lRet = 0;
            // A fresh link is built up front so evtLink is never null. It is added to the
            // collection only if the user later ticks UseForAll.
            EXTERNALSYNCVM evtLink = new EXTERNALSYNCVM(_parentService.GetCurrentDataService().NewExternalLink());

            // Do nothing if the event type is used for vital records
            long lEventTypeIndex = GetEventTypeIndex(evt.EventTypeName, bForceEvent);
            if (lEventTypeIndex > 0)
            {
                lRet = lEventTypeIndex;
            }
            else if (lEventTypeIndex == 0)  // no match was found, look for something else
            {
                // 11/12/20 - changed event type to user event type if sync type is user-defined
                evtTypeID = (long)evt.FenvalixEventType;
                // For user-defined events, the link is keyed on UserDefinedEventType instead of
                // the enum value.
                if (evt.FenvalixEventType == EFenvalixEventType.UserDefined)
                {
                    evtTypeID = evt.UserDefinedEventType;
                }
                EXTERNALSYNCVM lERTL = _parentService.GetExternalLinkModelVM().ExternalEventTypeLinks.Where(s => s.SYNCFILEID == SyncFileID
                                                && s.CLOOZRECTYPE == 4
                                                && s.CLOOZID == evtTypeID).FirstOrDefault();
                if (lERTL != null)
                {
                    evtLink = lERTL;
                }
                else
                {
                    evtLink.SYNCFILEID = SyncFileID;
                    evtLink.CLOOZRECTYPE = 4;
                    evtLink.CLOOZID = evtTypeID;
                }

                // If so, use it
                if (evtLink.SYNCID > 0)
                {
                    lEventTypeIndex = GetEventTypeIndex(evtLink.SYNCID1, bForceEvent);
                    if (lEventTypeIndex == 0)
                    {
                        // Remove existing event type link to leverage new event type if needed
                        _parentService.GetExternalLinkModelVM().ExternalEventTypeLinks.Remove(evtLink);

                        // Create new event type link to use new event type.
                        evtLink = new EXTERNALSYNCVM(_parentService.GetCurrentDataService().NewExternalLink())
                        {
                            SYNCFILEID = SyncFileID,
                            CLOOZRECTYPE = 4,
                            CLOOZID = evtTypeID,
                        };
                    }
                }
            }

            lRet = lEventTypeIndex;

            // The picker appears only when tblET has at least one type. With an empty list the
            // result stays 0.
            if (lEventTypeIndex == 0)
            {
                List<IndexedNameListItem> typesList = GetEvtTypeList();
                if (typesList.Count > 0)
                {
                    EventTypeSelectionView choiceBox = new EventTypeSelectionView
                    {
                        Owner = Application.Current.MainWindow
                    };
                    choiceBox.ShowModal("Event", evt.EventTypeName, typesList);
                    // A negative Action is a command rather than an IDET: -1 creates a type named
                    // after the event through AddEventType, -2 means the user skipped it, and any
                    // other negative value is logged as an unknown response. Each failure gives
                    // -1.
                    if (choiceBox.Action < 0)
                    {
                        switch (choiceBox.Action)
                        {
                            case -1:
                                lEventTypeIndex = AddEventType(evt.EventTypeName);
                                if (lEventTypeIndex > 0)
                                {
                                    lRet = lEventTypeIndex;
                                }
                                else
                                {
                                    Messenger.Default.Send(new ImportExportLogMessage
                                    {
                                        Priority = ELogPriority.Error,
                                        Description = "Export of event failed because event type could not be matched to Legacy.",
                                        TechInfo = "",
                                        exception = null,
                                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.Export
                                    });
                                    lRet = -1;
                                }
                                break;
                            case -2:
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                    Priority = ELogPriority.Information,
                                    Description = String.Format("User chose to skip {0} event.", evt.EventTypeName),
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.Export
                                });
                                lRet = -1;
                                break;
                            default:
                                Messenger.Default.Send(new ImportExportLogMessage
                                {
                                    Priority = ELogPriority.Error,
                                    Description = String.Format("Export of {0} event failed.", evt.EventTypeName),
                                    TechInfo = "Event Type picker form gave unknown response.",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.Export
                                });
                                lRet = -1;
                                break;
                        }
                    }
                    else
                    {
                        lEventTypeIndex = choiceBox.Action;
                        // With UseForAll, ExtTypeName (or "") is stored as SYNCID1 on the link.
                        // The next call for the same event type then finds the link and resolves
                        // through GetEventTypeIndex without opening the picker, provided that name
                        // exists in tblET.
                        if (choiceBox.UseForAll)
                        {
                            string extTypeName = choiceBox.ExtTypeName;
                            evtLink.SYNCID1 = string.IsNullOrEmpty(extTypeName) ? "" : extTypeName;
                            // A link is added to the collection only when its SYNCID is negative,
                            // so a stored link that was found is updated in place rather than
                            // added twice.
                            if (evtLink.SYNCID < 0)
                            {
                                _parentService.GetExternalLinkModelVM().ExternalEventTypeLinks.Add(evtLink);
                            }
                        }
                        lRet = lEventTypeIndex;
                    }
                    choiceBox.Owner = null;

                    // 20241011 resolving issue with dialog blank box at top of screen; project moved to app.Run and DI instead of manual instantiation of objects.
                    choiceBox.Close();
                }
            }
            return lRet;
        }

        /// <summary>
        /// Names longer than 100 characters are cut to 100 before any matching. When bForceUser is
        /// set, the "XXX" prefix keeps the switch from matching the fixed names, so a forced
        /// "Birth" is looked up in tblET like any other type.
        /// </summary>
        private int GetEventTypeIndex(string sType, bool bForceUser = false)
        {
            string sSQL;
            int lRet = 0;

            if (sType.Length > 100)
            {
                sType = sType.Substring(0, 100);
            }
            // Use this event type instead of matching to the user types in library
            if (bForceUser)
            {
                sType = "XXX" + sType;
            }

            switch (sType)
            {
                case "Birth":
                case "Death":
                case "Christening":
                case "Baptism":
                case "Burial":
                case "Buried":
                case "Marriage":

                    // The names listed here return 99999 without querying. GetEventType treats
                    // this like any positive index and uses it as the result.
                    return 99999;
                default:
                    break;
            }

            if (bForceUser)
            {
                sType = sType.Replace("XXX", "");
            }
            // OLE DB binds ? parameters by position, so the "@EventType" name is ignored. The
            // trimmed name is passed as a value rather than concatenated into the SQL.
            sSQL = "SELECT tblET.IDET FROM tblET WHERE tblET.EventType = ?";
            OleDbCommand comm = new OleDbCommand(sSQL, conMain);
            comm.CommandText = sSQL;
            _ = comm.Parameters.AddWithValue("@EventType", sType.Trim());
            try
            {
                // GetEventType treats a 0 result as no match and goes on to the stored links or
                // the picker. A query error is logged and rethrown.
                lRet = TextUtils.ObjectToInt(comm.ExecuteScalar());
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = ELogPriority.Error,
                    Description = "Error retrieving event type from Legacy.",
                    TechInfo = string.Format("GetEventTypeIndex, SQL String: {0}", sSQL),
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.Export
                });
                throw ex;
            }

            return lRet;
        }

        /// <summary>
        /// Returns every tblET row as an ID and name pair in the order the provider returns them,
        /// since there is no ORDER BY. GetEventType uses this list as the picker's choices.
        /// </summary>
        private List<IndexedNameListItem> GetEvtTypeList()
        {
            List<IndexedNameListItem> retval = new List<IndexedNameListItem>();
            OleDbCommand comm = conMain.CreateCommand();
            comm.CommandText = "SELECT * FROM tblET";
            OleDbDataReader readItems = comm.ExecuteReader();
            while (readItems.Read())
            {
                long lItemID = TextUtils.ObjectToInt(readItems["IDET"]);
                string lItemName = TextUtils.ObjectToString(readItems["EventType"]);
                retval.Add(new IndexedNameListItem { ID = lItemID, Name = lItemName });
            }
            readItems.Close();
            return retval;
        }

    }
}
