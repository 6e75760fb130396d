/*
 * Moves report definitions between report view models and the REPORT table through an
 * IDataService, and builds the report lists shown in grids. The loading methods start from a
 * default ReportModel and overwrite it with a stored row when one is found. Saving maps the model
 * back to a REPORT row: it inserts when ID is not positive and updates otherwise. SaveReportModel
 * wraps SaveReportRecord in a database transaction and uses the nullable SaveReportTransaction
 * flag as shared state, which a shutdown message can clear by rolling back through
 * CancelReportSave.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO.Packaging;
using System.Linq;

namespace Fenvalix.DataService
{
    public class ReportLib
    {
        /// <summary>
        /// Supplies the data access object, dialogs, database readiness check and current
        /// researcher; it is set once in the constructor.
        /// </summary>
        private IDataService DataSvc { get; set; }

        /// <summary>
        /// Cache filled by RefreshReportsList and returned unchanged by GetReportGridList. It is
        /// null before the first refresh, after a failed query, or when the database was not ready.
        /// </summary>
        public ObservableCollection<ReportsListItemModel> ReportGridListItems;

        #region transaction management
        /// <summary>
        /// Three-state save flag. Null means idle or cancelled, true means the open transaction
        /// should be committed, and false means a write failed and it must be rolled back.
        /// SaveReportRecord only ever lowers it to false.
        /// </summary>
        protected bool? SaveReportTransaction { get; set; }
        #endregion

        #region instantiation

        // ReportLib constructor
        public ReportLib(IDataService dataSvc)
        {
            // The shutdown handler registered below calls into DataSvc, so the service is stored
            // first.
            DataSvc = dataSvc;

            // Listen for shutdown confirmation
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
        }

        /// <summary>
        /// Answers a shutdown confirmation by running CancelReportSave first, so an open report
        /// transaction is closed before the callback is invoked. The callback receives the value
        /// CancelReportSave returns, which is false.
        /// </summary>
        void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (CancelReportSave())
                nMsg(true);
            else
                nMsg(false);
        }

        private SQLiteDataAccess GetDataAccess()
        {
            return DataSvc.GetDataAccess();
        }
        #endregion
        #region instance introspection
        /// <summary>
        /// Rolls back only when a save is marked in progress (the flag is not null), the database
        /// is ready and the data layer still reports an open transaction. It then clears the flag
        /// so SaveReportModel takes its "not saved" branch. If no transaction is open, the flag is
        /// left as it was.
        /// </summary>
        public bool CancelReportSave()
        {
            if (SaveReportTransaction != null && DataSvc.FenvalixDBReady())
            {
                if (DataSvc.GetDataAccess().HasTransaction())
                {
                    // Going by SaveReportModel's use, passing false closes without committing,
                    // which discards the writes made so far.
                    DataSvc.GetDataAccess().CloseTransaction(false);
                    SaveReportTransaction = null;
                }
            }

            return false;
        }
        #endregion
        #region instance methods

        /// <summary>
        /// Writes one report view model to the REPORT table. An ID of zero or less means the row is
        /// new, so it is inserted; otherwise it is updated, but only when the view model reports
        /// changes. Null text fields are stored as empty strings and bool flags as short 1 or 0. A
        /// database error is logged and shown, and the flag is set to false so an enclosing
        /// SaveReportModel rolls back. Changes are accepted afterwards in either case.
        /// </summary>
        public void SaveReportRecord(ReportModelVM report)
        {
            ReportModel rptRec = report.Model;
            if (rptRec.ID <= 0)
            {
                try
                {
                    // Both timestamps are the current UTC time. A standard report keeps the
                    // model's UPDATEDBYID, while any other report is stamped with the current
                    // researcher.
                    REPORT dbRec = new REPORT()
                    {
                        REPORTCODE = rptRec.REPORTCODE,
                        REPORTID = rptRec.REPORTID,
                        TEMPLATEGROUPCODE = rptRec.TEMPLATEGROUPCODE,
                        REPORTNAME = ((rptRec.REPORTNAME == null) ? string.Empty : rptRec.REPORTNAME),
                        SHOW = (short)(rptRec.SHOW ? 1 : 0),
                        SORTORDER = rptRec.SORTORDER,
                        NAVIGATIONCLASS = rptRec.NAVIGATIONCLASS,
                        LANDSCAPE = (short)(rptRec.LANDSCAPE ? 1 : 0),
                        PAPERKIND = rptRec.PAPERKIND,
                        USECACHE = (short)(rptRec.USECACHE ? 1 : 0),
                        STANDARD = (short)(rptRec.STANDARD ? 1 : 0),
                        DEFAULT = (short)(rptRec.DEFAULT ? 1 : 0),
                        DESCRIPTION = ((rptRec.DESCRIPTION == null) ? string.Empty : rptRec.DESCRIPTION),
                        REPORTTYPE = rptRec.REPORTTYPE,
                        REPX = ((rptRec.REPX == null) ? string.Empty : rptRec.REPX),
                        CREATEDBYID = rptRec.CREATEDBYID,
                        CREATEDDATE = DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = (rptRec.STANDARD) ? rptRec.UPDATEDBYID : DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                    // The returned ID is stored on the model, so a later save of the same model
                    // takes the update branch instead of inserting a second row.
                    rptRec.ID = DataSvc.GetDataAccess().InsertRecord(dbRec);
                    // If the row's date is null, the current UTC time is used, so the model ends
                    // up with a value either way.
                    rptRec.CREATEDDATE = (dbRec.CREATEDDATE) ?? DateTime.Now.ToUniversalTime();
                    rptRec.UPDATEDDATE = (dbRec.UPDATEDDATE) ?? DateTime.Now.ToUniversalTime();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    // Setting the flag to false makes SaveReportModel close the transaction with
                    // false instead of committing.
                    SaveReportTransaction = false;
                    DataSvc.DialogService().ShowExceptionMessage("The new Report could not be added to the database.",
                       "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
                }
            }
            else
            {
                // rec exists, just change it if the report is changed
                if (report.IsChanged)
                {
                    try
                    {
                        // The update row keeps ID, CREATEDBYID and CREATEDDATE from the model so
                        // the existing row is targeted and its creation stamp is preserved.
                        // UPDATEDBYID is the current researcher here, even for standard reports.
                        REPORT dbRec = new REPORT()
                        {
                            ID = rptRec.ID,
                            REPORTCODE = rptRec.REPORTCODE,
                            REPORTID = rptRec.REPORTID,
                            TEMPLATEGROUPCODE = rptRec.TEMPLATEGROUPCODE,
                            REPORTNAME = ((rptRec.REPORTNAME == null) ? string.Empty : rptRec.REPORTNAME),
                            SHOW = (short)(rptRec.SHOW ? 1 : 0),
                            SORTORDER = rptRec.SORTORDER,
                            NAVIGATIONCLASS = rptRec.NAVIGATIONCLASS,
                            LANDSCAPE = (short)(rptRec.LANDSCAPE ? 1 : 0),
                            PAPERKIND = rptRec.PAPERKIND,
                            USECACHE = (short)(rptRec.USECACHE ? 1 : 0),
                            STANDARD = (short)(rptRec.STANDARD ? 1 : 0),
                            DEFAULT = (short)(rptRec.DEFAULT ? 1 : 0),
                            DESCRIPTION = ((rptRec.DESCRIPTION == null) ? string.Empty : rptRec.DESCRIPTION),
                            REPORTTYPE = rptRec.REPORTTYPE,
                            REPX = ((rptRec.REPX == null) ? string.Empty : rptRec.REPX),
                            CREATEDBYID = rptRec.CREATEDBYID,
                            CREATEDDATE = rptRec.CREATEDDATE,
                            UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime()
                        };

                        DataSvc.GetDataAccess().UpdateRecord(dbRec);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        SaveReportTransaction = false;
                        DataSvc.DialogService().ShowExceptionMessage("The modified Report is missing from the database.",
                           "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
                    }
                }
            }

            // accept the changes made to the report
            report.AcceptChanges();
        }

        /// <summary>
        /// Saves a report inside its own transaction; a null report or a database that is not ready
        /// does nothing. The flag is set and the transaction begun before SaveReportRecord runs, so
        /// its writes can be undone. Afterwards the flag decides the outcome: true commits, false
        /// rolls back with a notice, and null shows a "not saved" message. An unchanged report
        /// opens and commits an empty transaction.
        /// </summary>
        public void SaveReportModel(ReportModelVM report)
        {
            if (report == null)
                return;

            if (DataSvc.FenvalixDBReady())
            {
                SaveReportTransaction = true;
                DataSvc.GetDataAccess().BeginTransaction();

                // save report rec and layout
                if (report.IsChanged)
                {
                    // Only a changed report is written, and its UPDATEDDATE is stamped with the
                    // current UTC time first.
                    report.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    if ((bool)SaveReportTransaction)
                        SaveReportRecord(report);
                }

                #region complete save/cancel and transaction
                // Null here means CancelReportSave cleared the flag after closing the transaction
                // itself, so there is nothing left to commit or roll back.
                if (SaveReportTransaction == null)
                {
                    DataSvc.DialogService().ShowInfoMessage("The report was not saved.",
                            "Report Save Failure", null);
                    LogUtil.Log("DataService: Report Save apparently aborted.");

                }
                else if ((bool)SaveReportTransaction)
                {
                    DataSvc.GetDataAccess().CloseTransaction(true);
                    LogUtil.Log("DataService: Report Save Committed");

                }
                else // if the modified report form template fails to save for some reason, restore original
                {
                    // False means SaveReportRecord hit a database error, so closing with false
                    // discards its partial changes.
                    DataSvc.GetDataAccess().CloseTransaction(false);
                    DataSvc.DialogService().ShowInfoMessage("The report layout was not saved, and any items changed in the database were restored.",
                                "Template Save Failure", null);
                    LogUtil.Log("DataService: Report Save Rolled back.");
                }
                #endregion

                // The reset lets CancelReportSave treat this instance as idle, so a later shutdown
                // does not try to close a finished transaction.
                SaveReportTransaction = null;
            }
        }

        /// <summary>
        /// Deletes the REPORT row with the given ID and opens no transaction of its own. Errors are
        /// logged and shown rather than thrown, so the void return does not tell the caller whether
        /// the row went away.
        /// </summary>
        public void DeleteReport(long rID)
        {
            try
            {
                DataSvc.GetDataAccess().DeleteRecord<REPORT>(rID);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("There was a problem when deleting the report from the database.",
                   "Contact Fenvalix support. ", ex.Message, true, null);
            }
        }

        /// <summary>
        /// Loads a report by REPORTCODE. A code of zero or less returns a new unsaved model with ID
        /// 0, a freshly generated REPORTCODE, the given template group, SORTORDER -1, SHOW true,
        /// LANDSCAPE false, PAPERKIND 1 and the current researcher as creator. A positive code
        /// overwrites these defaults with the stored row. On failure, REPORTCODE is set to 0 as the
        /// signal to the caller.
        /// </summary>
        public ReportModel GetReportByCode(long reportCode, long templateGroupCode)
        {
            ReportModel report = new ReportModel()
            {
                ID = 0,
                REPORTCODE = UniqueID.NewID(),
                REPORTID = string.Empty,
                TEMPLATEGROUPCODE = templateGroupCode,
                REPORTNAME = string.Empty,
                DESCRIPTION = string.Empty,
                REPORTTYPE = 0,
                NAVIGATIONCLASS = 0,
                SORTORDER = -1,
                STANDARD = false,
                DEFAULT = false,
                SHOW = true,
                LANDSCAPE = false,
                PAPERKIND = 1,
                USECACHE = false,
                REPX = string.Empty,
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            if (reportCode > 0)
            {
                try
                {
                    // The lookup is keyed on the report code, not the row ID. templateGroupCode
                    // only seeds the default and is replaced by the stored group.
                    REPORT dbRec = DataSvc.GetDataAccess().GetReportByCode(reportCode);

                    report.ID = dbRec.ID;
                    report.REPORTID = dbRec.REPORTID;
                    report.REPORTCODE = dbRec.REPORTCODE;
                    report.TEMPLATEGROUPCODE = dbRec.TEMPLATEGROUPCODE;

                    report.REPORTNAME = dbRec.REPORTNAME;

                    report.SORTORDER = dbRec.SORTORDER;

                    report.DESCRIPTION = dbRec.DESCRIPTION;
                    report.REPORTTYPE = dbRec.REPORTTYPE;

                    // Flags are stored as shorts, and only 1 maps to true; 0 or any other number
                    // reads as false.
                    report.STANDARD = dbRec.STANDARD == 1;
                    report.DEFAULT = dbRec.DEFAULT == 1;
                    report.SHOW = dbRec.SHOW == 1;
                    report.NAVIGATIONCLASS = dbRec.NAVIGATIONCLASS;
                    report.LANDSCAPE = dbRec.LANDSCAPE == 1;
                    report.PAPERKIND = dbRec.PAPERKIND;
                    report.USECACHE = dbRec.USECACHE == 1;
                    report.REPX = dbRec.REPX;

                    report.CREATEDBYID = dbRec.CREATEDBYID;
                    report.CREATEDDATE = dbRec.CREATEDDATE;

                    // Unlike GetReport(long, long), this overload also resets UPDATEDDATE to now
                    // instead of keeping the stored time.
                    report.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                    report.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected role is missing from the database",
                       "The role field will be cleared.", ex.Message, true, null);
                    report.REPORTCODE = 0;
                }
            }

            return report;
        }

        /// <summary>
        /// Same as GetReportByCode, but the row is found by its primary key ID. The stored
        /// UPDATEDDATE is kept, while UPDATEDBYID becomes the current researcher.
        /// </summary>
        public ReportModel GetReport(long reportID, long templateGroupCode)
        {
            ReportModel report = new ReportModel()
            {
                ID = 0,
                REPORTCODE = UniqueID.NewID(),
                REPORTID = string.Empty,
                TEMPLATEGROUPCODE = templateGroupCode,
                REPORTNAME = string.Empty,
                DESCRIPTION = string.Empty,
                REPORTTYPE = 0,
                NAVIGATIONCLASS = 0,
                SORTORDER = -1,
                STANDARD = false,
                DEFAULT = false,
                SHOW = true,
                LANDSCAPE = false,
                PAPERKIND = 1,
                USECACHE = false,
                REPX = string.Empty,
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            // A non-positive ID skips the database and returns the defaults. Because ID stays 0,
            // SaveReportRecord would later insert them as a new row.
            if (reportID > 0)
            {
                try
                {
                    REPORT dbRec = DataSvc.GetDataAccess().GetRecord<REPORT>(reportID);

                    report.ID = dbRec.ID;
                    report.REPORTCODE = dbRec.REPORTCODE;
                    report.REPORTID = dbRec.REPORTID;
                    report.TEMPLATEGROUPCODE = dbRec.TEMPLATEGROUPCODE;

                    report.REPORTNAME = dbRec.REPORTNAME;

                    report.SORTORDER = dbRec.SORTORDER;

                    report.DESCRIPTION = dbRec.DESCRIPTION;
                    report.REPORTTYPE = dbRec.REPORTTYPE;

                    report.STANDARD = dbRec.STANDARD == 1;
                    report.DEFAULT = dbRec.DEFAULT == 1;
                    report.SHOW = dbRec.SHOW == 1;
                    report.NAVIGATIONCLASS = dbRec.NAVIGATIONCLASS;
                    report.LANDSCAPE = dbRec.LANDSCAPE == 1;
                    report.PAPERKIND = dbRec.PAPERKIND;
                    report.USECACHE = dbRec.USECACHE == 1;
                    report.REPX = dbRec.REPX;

                    report.CREATEDBYID = dbRec.CREATEDBYID;
                    report.CREATEDDATE = dbRec.CREATEDDATE;

                    report.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                    report.UPDATEDDATE = dbRec.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected role is missing from the database",
                       "The role field will be cleared.", ex.Message, true, null);
                    report.REPORTCODE = 0;
                }
            }

            return report;
        }

        /// <summary>
        /// Builds the model for a report named by a string REPORTID. The text before the first
        /// hyphen picks the category, and "List" anywhere in the identifier picks a list layout
        /// over a record layout; together these set the template group, sort order and name. The
        /// identifier must be non-null and contain a hyphen, because Substring with IndexOf's -1
        /// throws.
        /// </summary>
        public ReportModel GetReport(string reportIdentifier)
        {
            long nReportTemplateCode = 0L;
            long nReportNaviationClass = 0L;
            // For example, "SP-PeopleList" gives category "SP". Because it contains "List", this
            // yields type dashboardList, SUBJECT_LIST_REPORTS_GROUP, sort order 215 and the name
            // "Subject List Report - People".
            string nReportCategory = reportIdentifier.Substring(0, reportIdentifier.IndexOf("-"));
            // Contains is case-sensitive, so an identifier with only "list" in lower case gets the
            // record layout.
            bool isWindowsListDataLayout = reportIdentifier.Contains("List");
            long nReportType = isWindowsListDataLayout ? (long)EReportTypes.dashboardList : (long)EReportTypes.detailrec;
            // When the category matches no case, the model keeps sort order -1, template group 0
            // and an empty name.
            long nReportSortOrder = -1;
            string nReportName = string.Empty;
            // The whole prefix is matched exactly and case-sensitively: "RP" never falls into "R",
            // and "SRC" does not match "Src".
            switch (nReportCategory)
            {
                #region Repository Reports ///////////////////////////////////////////////////
                case "R":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.REPOS_LIST_REPORTS_GROUP : Constants.REPOS_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 410L : 401L;
                    nReportName = isWindowsListDataLayout ? "Repository List Report" : "Repository Record Report";
                    break;
                #endregion
                #region Project Reports //////////////////////////////////////////////////////
                case "RP":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.PROJECT_LIST_REPORTS_GROUP : Constants.PROJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 510L : 301L;
                    nReportName = isWindowsListDataLayout ? "Project List Report" : "Project Record Report";
                    break;
                #endregion
                #region Research Objective Reports ///////////////////////////////////////////
                case "RO":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.OBJECTIVE_LIST_REPORTS_GROUP : Constants.OBJECTIVE_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 610L : 601L;
                    nReportName = isWindowsListDataLayout ? "Research Objective List Report" : "Research Objective Record Report";
                    break;
                #endregion
                #region Research Task Report /////////////////////////////////////////////////
                case "RT":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.TASK_LIST_REPORTS_GROUP : Constants.TASK_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 710L : 701L;
                    nReportName = isWindowsListDataLayout ? "Research Task List Report" : "Research Task Record Report";
                    break;
                #endregion
                #region Info Rec Reports /////////////////////////////////////////////////////
                case "IR":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.INFOREC_LIST_REPORTS_GROUP : Constants.INFOREC_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 120L : 105L;
                    nReportName = isWindowsListDataLayout ? "Information Record List" : "Information Record Report";
                    break;
                #endregion

                #region Subject Reports ///////////////////////////////////////////////////
                case "S":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 205L : 201L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report" : "Subject Record Report";
                    break;
                case "SP":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 215L : 202L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report - People" : "Subject Record Report - People";
                    break;
                case "SB":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 225L : 203L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report - Businesses" : "Subject Record Report - Businesses";
                    break;
                case "SR":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 235L : 204L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report - Real Estate/Buildings" : "Subject Record Report - Real Estate/Buildings";
                    break;
                case "SA":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 255L : 206L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report - Artifacts" : "Subject Record Report - Artifacts";
                    break;
                case "SS":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SUBJECT_LIST_REPORTS_GROUP : Constants.SUBJECT_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 245L : 205L;
                    nReportName = isWindowsListDataLayout ? "Subject List Report - Ships" : "Subject Record Report - Ships";
                    break;
                #endregion

                #region Source Reports ///////////////////////////////////////////////////////
                case "Src":
                    nReportTemplateCode = isWindowsListDataLayout ? Constants.SOURCE_LIST_REPORTS_GROUP : Constants.SOURCE_REC_REPORTS_GROUP;
                    nReportSortOrder = isWindowsListDataLayout ? 310L : 301L;
                    nReportName = isWindowsListDataLayout ? "Source List Report" : "Source Record Report";
                    break;
                #endregion
            }

            // Unlike the numeric lookups, reports defaulted here are landscape.
            ReportModel report = new ReportModel()
            {
                ID = 0,
                REPORTCODE = UniqueID.NewID(),
                REPORTID = reportIdentifier,
                TEMPLATEGROUPCODE = nReportTemplateCode,
                REPORTNAME = nReportName,
                DESCRIPTION = string.Empty,
                REPORTTYPE = nReportType,
                NAVIGATIONCLASS = nReportNaviationClass,
                SORTORDER = nReportSortOrder,
                STANDARD = false,
                DEFAULT = false,
                SHOW = true,
                LANDSCAPE = true,
                PAPERKIND = 1,
                USECACHE = false,
                REPX = string.Empty,
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            #region Update Report from database
            if (!string.IsNullOrEmpty(reportIdentifier))
            {
                try
                {
                    IEnumerable<REPORT> dbRecs = DataSvc.GetDataAccess().GetFilteredRecords<REPORT>(reportIdentifier, "REPORTID");
                    if (dbRecs != null && dbRecs.Count() > 0)
                    {
                        // If several rows share the REPORTID, the first one returned is used. If
                        // there are none, the built defaults, including the new REPORTCODE, are
                        // returned unsaved.
                        REPORT dbRec = dbRecs.ToList()[0];

                        report.ID = dbRec.ID;
                        report.REPORTCODE = dbRec.REPORTCODE;
                        report.REPORTID = dbRec.REPORTID;
                        report.TEMPLATEGROUPCODE = dbRec.TEMPLATEGROUPCODE;

                        report.REPORTNAME = dbRec.REPORTNAME;

                        report.SORTORDER = dbRec.SORTORDER;

                        report.DESCRIPTION = dbRec.DESCRIPTION;
                        report.REPORTTYPE = dbRec.REPORTTYPE;

                        report.STANDARD = dbRec.STANDARD == 1;
                        report.DEFAULT = dbRec.DEFAULT == 1;
                        report.SHOW = dbRec.SHOW == 1;
                        report.NAVIGATIONCLASS = dbRec.NAVIGATIONCLASS;
                        report.LANDSCAPE = dbRec.LANDSCAPE == 1;
                        report.PAPERKIND = dbRec.PAPERKIND;
                        report.USECACHE = dbRec.USECACHE == 1;
                        report.REPX = dbRec.REPX;

                        report.CREATEDBYID = dbRec.CREATEDBYID;
                        report.CREATEDDATE = dbRec.CREATEDDATE;

                        report.UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID;
                        // The stored update time is kept, and only the updater becomes the current
                        // researcher.
                        report.UPDATEDDATE = dbRec.UPDATEDDATE;
                    }
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("An error occurred while retrieving report records.",
                       "Contact Fenvalix support.", ex.Message, true, null);
                    // A REPORTCODE of 0 signals a failed lookup, as in the numeric overloads.
                    report.REPORTCODE = 0;
                }
            }
            #endregion

            return report;
        }

        /// <summary>
        /// Returns the cache from the last RefreshReportsList call without querying, so the result
        /// may be null.
        /// </summary>
        public ObservableCollection<ReportsListItemModel> GetReportGridList()
        {
            return ReportGridListItems;
        }

        /// <summary>
        /// Replaces ReportGridListItems with the reports of one template group, querying with
        /// report type 0. A null group reaches the data layer as 0 through GetValueOrDefault.
        /// </summary>
        public void RefreshReportsList(long? rptTemplateGroupCode)
        {
            ObservableCollection<ReportsListItemModel> reportCollection = null;
            if (DataSvc.FenvalixDBReady())
            {
                try
                {
                    if ((rptTemplateGroupCode != null) && (rptTemplateGroupCode != Constants.ALL_REPORTS_GROUP))
                        reportCollection = new ObservableCollection<ReportsListItemModel>(DataSvc.GetDataAccess().GetReportListModels(0, rptTemplateGroupCode.GetValueOrDefault()).ToList<ReportsListItemModel>());
                    else
                        reportCollection = new ObservableCollection<ReportsListItemModel>(DataSvc.GetDataAccess().GetReportListModels(0, rptTemplateGroupCode.GetValueOrDefault()).ToList<ReportsListItemModel>());
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected Report Type is missing from the database",
                       "Contact Fenvalix support.  Database may be corrupt.", ex.Message, true, null);
                    // Clearing the cache on error means GetReportGridList returns null rather than
                    // a stale list.
                    ReportGridListItems = null;
                    return;
                }
            }
            ReportGridListItems = reportCollection;
        }

        /// <summary>
        /// Lists reports of one type and template group, optionally narrowed by a special template
        /// group. Reports whose SpecialTemplateGroup is 0 or less always stay, while others stay
        /// only on a match. For example, with specialTemplateGroup 5 and items tagged 0, 5 and 7,
        /// the items tagged 0 and 5 remain. A filter value of 0 or less keeps everything.
        /// </summary>
        public ObservableCollection<ReportsListItemModel> ListAllReports(EReportTypes reportType, long specialTemplateGroup, long templateGroup = Constants.ALL_REPORTS_GROUP)
        {
            List<ReportsListItemModel> reportCollection = DataSvc.GetDataAccess().GetReportListModels((long)reportType, templateGroup).ToList();
            if (specialTemplateGroup > 0)
            {
                // Walking backward means RemoveAt only shifts items already visited, so no element
                // is skipped.
                for (int i = reportCollection.Count - 1; i >= 0; i--)
                {
                    if ((reportCollection[i].SpecialTemplateGroup > 0) && (reportCollection[i].SpecialTemplateGroup != specialTemplateGroup))
                    {
                        reportCollection.RemoveAt(i);
                    }
                }
            }
            // Each call returns a new collection and leaves ReportGridListItems untouched.
            return new ObservableCollection<ReportsListItemModel>(reportCollection);
        }

        #endregion
    }
}
