/*
 * Manages the Jet OLE DB connection to a Legacy database file, kept in conMain, and runs a few
 * maintenance queries against it. ConnectionString turns a file path into a connection string, and
 * ConnectionOpen uses it to open conMain. ConnectionOpen then hands the same connection to
 * mDALegacy, so later SQLExecute calls run against that file. The deletion-list cleanup methods
 * report failures through an ImportExportLogMessage and then rethrow. ConnectionClose closes and
 * disposes conMain, and Close wraps it.
 */
using System;
using System.Data.OleDb;

using Fenvalix.Common;
using Fenvalix.AccessSupport;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using DevExpress.XtraReports.UI;
using DevExpress.Xpf.Core;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Deletes the tblXI rows whose DeletedID equals idir. The log entry is tagged as a
        /// documents export when mbDocumentExportInProgress is set, and as a people export
        /// otherwise.
        /// </summary>
        private void ClearIDirDeleteList(long idir)
        {
            string SQLString = string.Format("Delete * FROM tblXI WHERE DeletedID = {0}", idir.ToString());

            try
            {
                this.mDALegacy.SQLExecute(SQLString);
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = Common.ELogPriority.Error,
                    Description = string.Format("Error cleaning up deletion list in Legacy. "),
                    TechInfo = string.Format("SQL String: {0}", SQLString),
                    exception = ex,
                    TransferMode = this.mbDocumentExportInProgress ? Common.EDataTransferType.DocumentsExport : Common.EDataTransferType.PeopleExport
                });
                // Rethrows after logging so the caller's export step stops as well.
                throw ex;
            }
        }

        /// <summary>
        /// Deletes the tblXM rows whose DeletedID equals mdir, using the same log-and-rethrow
        /// pattern as ClearIDirDeleteList.
        /// </summary>
        private void ClearMDirDeleteList(long mdir)
        {
            string SQLString = string.Format("Delete * FROM tblXM WHERE DeletedID = {0}", mdir.ToString());

            try
            {
                this.mDALegacy.SQLExecute(SQLString);
            }
            catch (Exception ex)
            {
                Messenger.Default.Send(new ImportExportLogMessage
                {
                    Priority = Common.ELogPriority.Error,
                    Description = string.Format("Error cleaning up XM list in Legacy. "),
                    TechInfo = string.Format("SQL String: {0}", SQLString),
                    exception = ex,
                    TransferMode = this.mbDocumentExportInProgress ? Common.EDataTransferType.DocumentsExport : Common.EDataTransferType.PeopleExport
                });
                throw ex;
            }
        }
        /// <summary>
        /// Returns true in every case, because ConnectionClose reports its own errors instead of
        /// passing them back.
        /// </summary>
        public override bool Close()
        {
            ConnectionClose();
            return true;
        }

        public override void ConnectionClose()
        {
            try
            {
                // Close is skipped when the connection is already closed, but Dispose runs in both
                // cases.
                if (this.conMain.State != System.Data.ConnectionState.Closed)
                {
                    this.conMain.Close();
                }
                this.conMain.Dispose();
            }
            catch (Exception ex)
            {
                // Errors are logged and shown to the user but not thrown, so callers carry on.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to close the Legacy file.", "Contact Fenvalix Support", ex.Message, true);
            }
        }

        /// <summary>
        /// Resets PeopleExportedCount on every call. An empty string returns false without touching
        /// the connection. A closed connection is opened and the call returns true, or false if
        /// opening fails. A connection that is not closed gives true only when its state is Open.
        /// </summary>
        private bool ConnectionOpen(string Connectionstring)
        {
            PeopleExportedCount = 0;

            bool bResult;
            if (Connectionstring.Length > 0)
            {
                this.mbDocumentExportInProgress = false;
                if (this.conMain.State == System.Data.ConnectionState.Closed)
                {
                    conMain.ConnectionString = Connectionstring;
                    try
                    {
                        LogUtil.Log("LegacyDataAccess: Opening Connection");
                        this.conMain.Open();
                        // Sharing conMain with mDALegacy is what lets the SQLExecute-based methods
                        // work, so this must follow a successful Open.
                        this.mDALegacy.Connection = conMain;
                    }

                    catch (Exception excp)
                    {
                        LogUtil.LogException(excp);
                        _dialogService.ShowExceptionMessage("An error occurred while attempting to open a connection to the Legacy file.", "Contact Fenvalix Support", excp.Message, true);
                        return false;
                    }

                    bResult = true;
                }
                else
                    bResult = this.conMain.State == System.Data.ConnectionState.Open;
                LogUtil.Log(string.Format("LegacyDataAccess: Database opened!   {0}", bResult.ToString()));
            }
            else
            {
                bResult = false;
                LogUtil.Log("LegacyDataAccess: Database opening failed.");
            }

            return bResult;
        }

        /// <summary>
        /// Gets the connection status for the currently loaded Legacy database.
        /// </summary>
        public ConnectionState ConnectionStateGet()
        {
            // Broken is the fallback value returned when reading State throws.
            ConnectionState retVal = ConnectionState.Broken;
            try
            {
                retVal = this.conMain.State;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to get the connection status to the Legacy file.", "Contact Fenvalix Support", ex.Message, true);
            }
            return retVal;
        }

        /// <summary>
        /// Normalizes the path with FilePathFormatter first, so a path p becomes
        /// "Provider=Microsoft.Jet.OLEDB.4.0;Data Source = " followed by the formatted p.
        /// </summary>
        private string ConnectionString(string iFileDataBaseName)
        {
            iFileDataBaseName = TextUtils.FilePathFormatter(iFileDataBaseName);
            return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source = " + iFileDataBaseName;
        }

        /// <summary>
        /// Looks up the tblCR row for the idir/mrin pair and requires conMain to be open. If
        /// several rows match, IDCR ends up holding the last one read. If none match, IDCR stays
        /// unchanged and the method returns false. Query errors are not caught here.
        /// </summary>
        private bool CR_Exists(long idir, long mrin, ref long IDCR)
        {
            bool bResult = false;
            OleDbCommand conCommand = this.conMain.CreateCommand();
            conCommand.CommandText = string.Format("SELECT IDCR, IDIR, IDMR FROM tblCR WHERE (IDIR={0} AND IDMR={1})", idir, mrin);

            OleDbDataReader conMainReader;
            conMainReader = conCommand.ExecuteReader();
            while ((conMainReader.Read()))
            {
                IDCR = TextUtils.ObjectToLong(conMainReader["IDCR"]);
                bResult = true;
            }
            conMainReader.Close();
            return bResult;
        }
    }
}
