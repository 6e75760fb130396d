/*
 * Forwards surname, family-name and date-format maintenance to DataContentLib, computes a
 * subject's age at an event from two date strings, applies single-field bulk edits to document,
 * subject and source records, and drives database upgrades. Age text comes from parsing both
 * strings into DateField objects, splitting each into year, month and day with GetDatePieces, and
 * subtracting. Each bulk edit reads one record through GetDataAccess, changes one column and
 * writes the record back. Upgrade steps report progress by sending UpgradeStatusMessage objects on
 * Messenger.Default, and the legacy upgrade methods share the _V3Service field: UpgradeDatabaseTo3
 * keeps it on success, UpgradeDatabase3To4 reuses it, and CancelDBUpgrade sets its cancel flag.
 * DbVersionCheck compares the stored version with MASTER_CLOOZDBVERSION and, with the user's
 * consent, backs up, upgrades inside a transaction and restores the backup on failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Text;

using System.IO;
using System.Windows.Input;
using System.Windows.Media.Effects;
//FENVALIX 3 ACCESS 
using Fenvalix.AccessSupport;
//FENVALIX 4
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataAccess;

using Fenvalix.DataService.Wrappers;


using Microsoft.Win32;
using System.Windows.Input;
using DevExpress.Mvvm;
using System.Threading;
using DOCUMENT = Fenvalix.Models.DOCUMENT;
using SOURCE = Fenvalix.Models.SOURCE;
using SUBJECT = Fenvalix.Models.SUBJECT;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService: IDataService
    {
        #region Migrated From DataAccess

        /// <summary>
        /// Forwards to DataContentLib unchanged; calling with no subjID passes null, and
        /// DataContentLib decides what that case covers.
        /// </summary>
        public void UpdateOtherSurnames(long? subjID = null)
        {
            DataContentLib.UpdateOtherSurnames(subjID);
        }

        public void UpdateFamilyNames()
        {
            DataContentLib.UpdateFamilyNames();
        }


        public void UpdateOtherSurnames(SUBJECTVM subj, SUBJECTDOCUMENTLINKVM subjDocLink=null)
        {
            DataContentLib.UpdateOtherSurnames(subj, subjDocLink);
        }

        public void ReformatEventDates(bool subjectVitals, IConfigService configSvc, IFenvalixDialogService dialogSvc)
        {
            DataContentLib.ReformatEventDates(subjectVitals, configSvc, dialogSvc);
        }

        public void ReformatSurnameCaps(bool useCaps, IConfigService configSvc, IFenvalixDialogService dialogSvc)
        {
            DataContentLib.ReformatSurnameCaps(useCaps, configSvc, dialogSvc);
        }
        /// <summary>
        /// Builds a throwaway SubjectDataModel that carries only the subject ID, has DataContentLib
        /// fill its assertion targets using the Cemetery subject type, and returns only the
        /// Families list it collected.
        /// </summary>
        public List<AssertedTargetModel> GetSubjectFamilies(long subjID)
        {
            SubjectDataModel retVal = new SubjectDataModel();
            retVal.SUBJECT = new SUBJECT { SUBJECTID = subjID };

            DataContentLib.FillAssertionTarget(EAssertionSubjType.Cemetery, retVal, false);
            return retVal.Families;
        }
        /// <summary>
        /// Returns null rather than an empty model when the database is not ready, so callers must
        /// check for null.
        /// </summary>
        public SubjectDataModelVM GetSubjectModel(long? subjectId, int SubjectType)
        {
            if (FenvalixDBReady())
            {
                return DataContentLib.GetSubjectModel(subjectId, SubjectType);
            }
            return null;
        }

        #endregion


        /// <summary>
        /// Converts the numeric month to text and defers to the string overload. Example: ("1900",
        /// 3, "15", birth) becomes the text "15 3 1900".
        /// </summary>
        public string CalcAge(String evtYear, int evtMn, String evtDay, String birthDate)
        {
            return CalcAge(evtYear, evtMn.ToString(), evtDay, birthDate);
        }

        /// <summary>
        /// Splits a parsed DateField into numeric parts. A zero in any output means that part is
        /// unknown, and CalcAge relies on those zeros to skip month and day arithmetic.
        /// </summary>
        public void GetDatePieces(DateField datefield, out int year, out int month, out int day)
        {
            year = 0;
            month = 0;
            day = 0;
            // A literal date with at least one entry gives its first date's parts directly.
            if (datefield.DateType == EDateType.Literal && datefield.Dates.Count > 0)
            {
                year = datefield.Dates[0].Year;
                month = datefield.Dates[0].Month;
                day = datefield.Dates[0].Day;
                return;
            }
            // For a range, the year is the midpoint of both ends, but only when both years lie
            // between 1 and 9998. Example: 1850 and 1860 give 1855. The day is left at 0.
            if (datefield.DateType == EDateType.dtRange || datefield.DateType == EDateType.BetweenInclusive)
            {
                if (datefield.Dates[0].Year > 0 && datefield.Dates[0].Year < 9999 && datefield.Dates[1].Year > 0 && datefield.Dates[1].Year < 9999)
                {
                    year = (datefield.Dates[0].Year + datefield.Dates[1].Year) / 2;
                }
                int y1;
                int y0;
                y1 = datefield.Dates[1].Month;
                y0 = datefield.Dates[0].Month;
                // Months are averaged only when both are 1 to 12. When the end month is smaller it
                // is treated as falling in the following year. Example: months 10 and 2 become 10
                // and 14, which average to 12.
                if (y0 > 0 && y0 < 13 && y1 > 0 && y1 < 13)
                {
                    if (y1 < y0)
                    {
                        y1 += 12;
                    }
                    month = (y0 + y1) / 2;
                    // Returning here keeps day at 0. With an invalid month the code falls through
                    // with month 0 and only the year set.
                    return;
                }
            }
            else
            {
                // Any other date type is read from SortDate as fixed-position digits, yyyymmdd.
                // Example: "18500300" gives year 1850, month 3 and day 0. Out-of-bound values are
                // reset to 0, and non-digit text makes int.Parse throw, which CalcAge catches.
                year = int.Parse(datefield.SortDate.Substring(0, 4));
                if (year > 2500)
                {
                    year = 0;
                }
                month = int.Parse(datefield.SortDate.Substring(4, 2));
                if (month > 12)
                {
                    month = 0;
                }
                day = int.Parse(datefield.SortDate.Substring(6, 2));
                if (day > 31)
                {
                    day = 0;
                }
            }
        }

        /// <summary>
        /// Joins the pieces as "day month year" so that DateField.ParseDate can read them as one
        /// date string.
        /// </summary>
        public String CalcAge(String evtYear, String evtMn, String evtDay, String birthDate)
        {
            string evtDate = evtDay + " " + evtMn + " " + evtYear;
            return CalcAge(evtDate, birthDate);
        }

        /// <summary>
        /// Returns text such as "calc. 49" or "est. 5 mo", or an empty string whenever an age
        /// cannot be determined.
        /// </summary>
        public String CalcAge(String evtDate, String birthDate)
        {
            try
            {
                bool modifier = false;
                // This method takes two strings, the event date and the birthdate and if they both
                // resolve to valid dates, they are used to calculate the age of a subject at the time of event.

                DateField parseEventDate = new DateField("", _configService, _dialogService, false);
                String eventDateFieldParsed = parseEventDate.ParseDate(evtDate);

                DateField parseBirthDate = new DateField("", _configService, _dialogService, false);
                String birthDateFieldParsed = parseBirthDate.ParseDate(birthDate);

                int yr1 = 0;
                int mn1 = 0;
                int day1 = 0;
                int yr2 = 0;
                int mn2 = 0;
                int day2 = 0;
                // A modifier or qualifier on either date marks the whole result as an estimate.
                modifier = (parseEventDate.Modifier != EDateModifier.dmNone || parseBirthDate.Modifier != EDateModifier.dmNone || parseEventDate.Qualifier != EDateModifier.dmNone || parseBirthDate.Qualifier != EDateModifier.dmNone);
                // An empty parse result on either side means the date was not understood, so no
                // age is given.
                if ((!string.IsNullOrEmpty(eventDateFieldParsed)) && (!string.IsNullOrEmpty(birthDateFieldParsed)))
                {
                    GetDatePieces(parseEventDate, out yr1, out mn1, out day1);
                    GetDatePieces(parseBirthDate, out yr2, out mn2, out day2);

                    // validity checks - the birthdate must be earlier than the event date
                    // both dates must have a non-zero year, and the birthdate must have a
                    // non-zero month to perform age calculation
                    if ((yr1 < yr2) || (yr2 == 0) || (yr1 == 0))
                    {
                        return string.Empty;
                    }

                    int outYrs = yr1 - yr2;
                    int outMns = 0;
                    int outDays = 0;

                    // Months count only when both are known. Example: event 15 Mar 1900 and birth
                    // 20 Jun 1850 give 50 years and -3 months, which becomes 49 years and 9
                    // months.
                    if ((mn2 > 0) && (mn1 > 0))
                    {
                        outMns = mn1 - mn2;
                        if (outYrs > 0 && outMns < 0)
                        {
                            outMns += 12;
                            outYrs--;
                        }
                        else if (outMns < 0)
                        {
                            // Reached only when the years are equal and the event month is earlier
                            // than the birth month, meaning the event comes before the birth.
                            return string.Empty;
                        }
                        // Days are used only to reject an event in the same month before the
                        // birthday, or to borrow a month when the months match. They never appear
                        // in the output.
                        if ((day2 > 0) && (day1 > 0))
                        {

                            outDays = day1 - day2;
                            // Same year and same month, but the event day is earlier than the
                            // birth day, so the event precedes the birth.
                            if (outYrs == 0 && outMns == 0 && outDays < 0)
                            {
                                return string.Empty;
                            }
                            // if same month, but day of event is smaller than day of birth, subtract a month
                            // and add the month's days to the outDays number.
                            if (outYrs > 0 && outMns == 0 && outDays < 0)
                            {
                                // Example: event 10 Jun 1900 and birth 20 Jun 1850 give 50 years,
                                // 0 months and -10 days. Borrowing gives -1 month, which wraps to
                                // 11 months and 49 years.
                                outMns--;
                                if (outMns < 0)
                                {
                                    outMns += 12;
                                    outYrs--;
                                }
                            }
                        }
                    }


                    // June 2017, redefinition of age of subject at event

                    StringBuilder retVal = new StringBuilder();
                    // "est. " is written when any modifier or qualifier was found, otherwise
                    // "calc. ".
                    if (modifier)
                    {
                        retVal.Append("est. ");
                    }
                    else
                    {
                        retVal.Append("calc. ");
                    }
                    // Whole years take precedence and are written without a unit. Months appear
                    // only when the age is under a year, and an age under one month yields an
                    // empty string.
                    if (outYrs > 0)
                    {
                        retVal.Append(outYrs.ToString());
                    }
                    else if (outMns > 0)
                    {

                        retVal.Append(outMns.ToString());
                        retVal.Append(" mo");
                    }
                    else
                    {
                        return string.Empty;
                    }
                    return retVal.ToString();
                }
                else
                {
                    return string.Empty;
                }
            }
            catch (Exception)
            {
                // Any failure, including a parse exception from GetDatePieces, is reported as an
                // empty string rather than thrown.
                return string.Empty;
            }
        }

        /// <summary>
        /// Sets one of three user text fields on a document, chosen by idType: 0 selects
        /// USERFILEID, 1 selects USERFIELD1 and 2 selects USERFIELD2. A null or empty altID stores
        /// an empty string.
        /// </summary>
        public void UpdateDocumentBulkEditUserID(long documentID, String altID, int idType = 0)
        {
            DOCUMENT docRec = GetDataAccess().GetRecord<DOCUMENT>(documentID);

            // Any other idType leaves the record unchanged, but it is still written back below.
            switch (idType)
            {
                case 0:
                    if (altID != null)
                    { docRec.USERFILEID = altID != "" ? altID : string.Empty; }
                    else
                    { docRec.USERFILEID = string.Empty; }
                    break;
                case 1:
                    if (altID != null)
                    { docRec.USERFIELD1 = altID != "" ? altID : string.Empty; }
                    else
                    { docRec.USERFIELD1 = string.Empty; }
                    break;
                case 2:
                    if (altID != null)
                    { docRec.USERFIELD2 = altID != "" ? altID : string.Empty; }
                    else
                    { docRec.USERFIELD2 = string.Empty; }
                    break;
            }

            GetDataAccess().UpdateRecord(docRec);
        }

        /// <summary>
        /// Only a positive source ID is linked. A null, zero or negative value clears the
        /// document's SOURCEID to null.
        /// </summary>
        public void UpdateDocumentBulkEditSrc(long documentID, long? sourceID)
        {
            DOCUMENT docRec = GetDataAccess().GetRecord<DOCUMENT>(documentID);

            if ((sourceID != null) && (sourceID > 0))
            { docRec.SOURCEID = sourceID; }
            else
            { docRec.SOURCEID = null; }
            GetDataAccess().UpdateRecord(docRec);

        }
        /// <summary>
        /// Stores altID in the field chosen by recordType, turning null into an empty string. Enum
        /// values not listed leave the record unchanged, but it is still saved.
        /// </summary>
        public void UpdateSubjectAltID(long subjectID, String altID, EBulkRecordType recordType)
        {
            SUBJECT subjRec = GetDataAccess().GetRecord<SUBJECT>(subjectID);

            switch (recordType)
            {
                case EBulkRecordType.Default:
                    subjRec.ALTERNATEID = altID ?? string.Empty;
                    break;
                case EBulkRecordType.UserField1:
                    subjRec.ALTFIELD1 = altID ?? string.Empty;
                    break;
                case EBulkRecordType.UserField2:
                    subjRec.ALTFIELD2 = altID ?? string.Empty;
                    break;
            }
            GetDataAccess().UpdateRecord(subjRec);
        }
        /// <summary>
        /// Assigns the repository without checking it. The source record is read, changed and saved
        /// in a single step.
        /// </summary>
        public void UpdateSourceReposID(long sourceID, long repositoryID)
        {
            SOURCE sourceRec = GetDataAccess().GetRecord<SOURCE>(sourceID);

            sourceRec.REPOSITORYID = repositoryID;
            GetDataAccess().UpdateRecord(sourceRec);
        }

        /// <summary>
        /// The conversion methods below each build one UpgradeStatusMessage, set its Action and the
        /// fields that action uses, and broadcast it on Messenger.Default to any registered
        /// recipient. Begin opens a conversion run and End closes it.
        /// </summary>
        public void BeginConversionMessage(String message)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.Begin;
            msg.Message = message;

            Messenger.Default.Send(msg);
        }

        public void EndConversionMessage()
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.End;

            Messenger.Default.Send(msg);
        }
        /// <summary>
        /// Display is passed through so recipients can choose whether to show the log line to the
        /// user as well as record it.
        /// </summary>
        public void ConversionLogMessage(String message, ELogPriority TypeMessage, Boolean Display = false)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.LogMessage;
            msg.Message = message;
            msg.TypeMessage = TypeMessage;
            msg.Display = Display;

            Messenger.Default.Send(msg);
        }

        /// <summary>
        /// Brackets the conversion of one source table into one target table. Rows carries the row
        /// count, which recipients can use for progress.
        /// </summary>
        public void BeginTableConversion(String TableNameConvertionFrom, String TableNameConvertionTo, int Rows)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.BeginTable;
            msg.TableNameConversionFrom = TableNameConvertionFrom;
            msg.TableNameConversionTo = TableNameConvertionTo;
            msg.Rows = Rows;

            Messenger.Default.Send(msg);
        }

        public void EndTableConversion(String TableNameConvertionFrom, String TableNameConvertionTo, int Rows)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.EndTable;
            msg.TableNameConversionFrom = TableNameConvertionFrom;
            msg.TableNameConversionTo = TableNameConvertionTo;
            msg.Rows = Rows;
            Messenger.Default.Send(msg);
        }

        /// <summary>
        /// Reports a running total. cntType tells recipients which counter the value belongs to.
        /// </summary>
        public void ConversionCountUpdate(long count, EConvCountType cntType)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.UpdateCountMessage;
            msg.CountType = cntType;
            msg.Count = count;
            Messenger.Default.Send(msg);
        }

        /// <summary>
        /// Reuses the BeginTable action for a task that has no table names. Message carries the
        /// caption and Rows carries maxValue as the progress limit.
        /// </summary>
        public void BeginConversionTask(String message, int maxValue)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.BeginTable;
            msg.Message = message;
            msg.Rows = maxValue;
            Messenger.Default.Send(msg);
        }

        public void EndConversionTask()
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.EndTable;
            Messenger.Default.Send(msg);
        }

        /// <summary>
        /// Row messages carry only the index, so they must be sent within a table or task opened by
        /// BeginTable.
        /// </summary>
        public void BeginRowConversion(int rowIndex)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.BeginRow;
            msg.RowIndex = rowIndex;

            Messenger.Default.Send(msg);
        }

        public void EndRowConversion(int rowIndex)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.EndRow;
            msg.RowIndex = rowIndex;

            Messenger.Default.Send(msg);
        }

        #region Strings

        /// <summary>
        /// Begin, Incr and End messages track progress through a long document, identified by
        /// rowIndex.
        /// </summary>
        public void BeginLongDocConversion(int rowIndex)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.LongDocBegin;
            msg.RowIndex = rowIndex;

            Messenger.Default.Send(msg);
        }

        public void EndLongDocConversion()
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.LongDocEnd;

            Messenger.Default.Send(msg);
        }

        public void UpdateLongDocConversion(int rowIndex)
        {
            UpgradeStatusMessage msg = new UpgradeStatusMessage();
            msg.Action = EConvMsgType.LongDocIncr;
            msg.RowIndex = rowIndex;

            Messenger.Default.Send(msg);
        }

        /// <summary>
        /// true sends StartSweep and false sends StopSweep, so calls are expected to be paired to
        /// switch the sweep indicator on and off.
        /// </summary>
        public void SetMemClean(bool vis)
        {
            if(vis)
            {
                UpgradeStatusMessage msg = new UpgradeStatusMessage();
                msg.Action = EConvMsgType.StartSweep;

                Messenger.Default.Send(msg);
            }
            else
            {
                UpgradeStatusMessage msg = new UpgradeStatusMessage();
                msg.Action = EConvMsgType.StopSweep;

                Messenger.Default.Send(msg);
            }
        }
        #endregion

        /// <summary>
        /// Converts a .cdb or .cdbt file into the newer format. The AccessService is created only
        /// if an earlier UpgradeDatabaseTo3 did not leave one behind.
        /// </summary>
        public bool UpgradeDatabase3To4(ref string dbPath)
        {
            if (_V3Service == null)
            {
                _V3Service = new AccessService(ref _dialogService);
            }
            LogUtil.Log("In UPgradeDatabase3To4", ELogPriority.Information);

            bool success;
            // The extension is compared in lower case, so ".CDB" is accepted as well.
            string fileExt = Path.GetExtension(dbPath).ToLower();
            string newDbPath = "";

            // Rejection sends an error message and returns early, skipping the close and reset of
            // _V3Service at the end.
            if (fileExt != ".cdb" && fileExt != ".cdbt")
            {
                UpgradeStatusMessage msg = new UpgradeStatusMessage();
                msg.Action = EConvMsgType.cvError;
                msg.Message = "The database upgrade could not be completed.";
                msg.ExceptionMsg = "File to upgrade was not .cdb (Fenvalix 3) type.";

                Messenger.Default.Send(msg);
                return false;
            }

            BeginConversionMessage("3");
            // MigrateV3to4 reports the path of the new database through newDbPath, and that path
            // is kept in Vers4DbPath only on success. The dbPath argument itself is not changed
            // here.
            success = MigrateV3to4(_V3Service, dbPath, ref newDbPath);
            if (success)
            {
                Vers4DbPath = newDbPath;
                ConversionLogMessage(String.Format("************** Conversion Complete: {0} ***************", DateTime.Now.ToString()), ELogPriority.Information, true);
                ConversionLogMessage("Your version 5 Fenvalix database has been successfully prepared.", ELogPriority.Information, true);
            }
            else if (_V3Service.CancelDBUpgrade)
            {
                // Cancellation is told apart from failure by the flag that CancelDBUpgrade sets on
                // the service.
                ConversionLogMessage("Database upgrade was cancelled by the user.", ELogPriority.Information, true);
            }
            else
            {
                ConversionLogMessage("Database upgrade failed.   Contact support@helpdesk.example for guidance.", ELogPriority.Information, true);
            }

            // After a completed attempt, success or not, the service is closed and dropped so that
            // the next upgrade starts with a fresh one.
            _V3Service.CloseV3File();
            _V3Service = null;
            return success;
        }

        /// <summary>
        /// Always starts with a new AccessService and a cleared cancel flag, then dispatches on the
        /// file extension, compared in lower case.
        /// </summary>
        public bool UpgradeDatabaseTo3(ref string dbPath)
        {
            _V3Service = new AccessService(ref _dialogService);
            _V3Service.CancelDBUpgrade = false;

            bool success = false;
            string convertedPath = "";
            string fileExt = Path.GetExtension(dbPath);

            LogUtil.Log(String.Format("Upgrading {0}  [UpgradeDatabaseTo3]", dbPath), ELogPriority.Information);
            switch (fileExt.ToLower())
            {
                case ".cdb":
                    // For a .cdb file, UpgradeToV3 may change dbPath through ref.
                    success = _V3Service.UpgradeToV3(ref dbPath);
                    break;
                case ".mdb":
                    // For an .mdb file, the converted copy's path replaces dbPath only when the
                    // conversion succeeds.
                    success = _V3Service.ConvertFenvalixVer1DB(dbPath, ref convertedPath);
                    if (success)
                    {
                        dbPath = convertedPath;
                    }
                    break;
                // A file that already has the newest extension needs no work here, and success
                // stays false.
                case FENVALIX5DBEXT:
                    break;
                default:
                    UpgradeStatusMessage msg = new UpgradeStatusMessage();
                    msg.Action = EConvMsgType.cvError;
                    msg.Message = "The database upgrade could not be completed.";
                    msg.ExceptionMsg = "File to upgrade was not a Fenvalix type.";

                    Messenger.Default.Send(msg);
                    success = false;
                    break;
            }

            // The file is closed in every case, but the service object is kept after a success, so
            // a following UpgradeDatabase3To4 reuses it and CancelDBUpgrade can still reach it.
            _V3Service.CloseV3File();
            if (!success)
            {
                _V3Service = null;
            }
            return success;
        }

        /// <summary>
        /// Has no effect when no upgrade service exists. Otherwise the running conversion reads the
        /// flag.
        /// </summary>
        public void CancelDBUpgrade(bool CancelUpgd)
        {
            if (_V3Service != null)
            {
                _V3Service.CancelDBUpgrade = CancelUpgd;
            }
        }

        #region D/B  Hdr + Backup
        /// <summary>
        /// Returns true only when the open database ends at MASTER_CLOOZDBVERSION, upgrading it
        /// first if the user agrees. Any refusal, failure or newer version returns false.
        /// </summary>
        protected bool DbVersionCheck()
        {
            LogUtil.Log("Performing d/b version check.", ELogPriority.Information);

            //ensure any cached values are fresh
            _SQLiteDataAccess.GetDBDate();

            bool versionCheckSuccess = true;
            bool EnableRecover = false;

            // currentDbVersion is kept in a field, so the version read before any upgrade stays
            // available to the rest of the service.
            currentDbVersion = _SQLiteDataAccess.GetDBVersion(false);
            int newDbVersion = MASTER_CLOOZDBVERSION;
            int updatedDBVersion = 0;

            updateReports = false;

            if (!FenvalixDBReady())
            { return false; }

            // Template work with DocTemplates will need a separate upgrade system
            if (_DbPath.Contains("DocTemplatesDX.clz"))
            {
                // A template database is only checked for being older. One that is equal or newer
                // returns true, with no upgrade and no backup.
                if (currentDbVersion < SQLiteDataService.MASTER_CLOOZDBVERSION)
                {
                    _dialogService.ShowAlertMessage("DocTemplatesDX appears to have earlier version.  Update it first!","Template Editing Issue");
                    return false;
                }
                return true;
            }

            // Closes the splash screen, pauses briefly, pumps pending UI work and clears the wait
            // cursor so that the confirmation prompt is visible and clickable.
            if (currentDbVersion < MASTER_CLOOZDBVERSION)
            {
                Messenger.Default.Send<string >("KILL SPLASH SCREEN");
                System.Threading.Thread.Sleep(300); // Allow 3/10 s to show
                DBUtils.DoEvents();
                Mouse.OverrideCursor = null;
                if (_dialogService.ShowYesNoMessage(String.Format("This Fenvalix database needs to be updated to revision {0}." + Environment.NewLine +
                    "Proceed with the update?", MASTER_CLOOZDBVERSION.ToString()), "Database Update Required"))
                {
                    Mouse.OverrideCursor = Cursors.Wait;
                    try
                    {
                        // No schema change starts unless a backup was made first, because recovery
                        // below depends on Current_BackupFilePath.
                        if (CreateDBBackup())
                        {
                            Messenger.Default.Send<string>("DB Upgrade has started");
                            // Both update steps run inside a single transaction, so a failure can
                            // be rolled back before the backup is restored.
                            _SQLiteDataAccess.BeginTransaction();
                            // Applies structural changes and returns the version reached, or a
                            // negative value on failure. A result different from the starting
                            // version means something changed and recovery may be needed.
                            newDbVersion = UpdateDatabaseVersion(currentDbVersion);
                            if (newDbVersion < 0)
                            {
                                versionCheckSuccess = false;
                                EnableRecover = true;
                            }
                            else
                                EnableRecover = (newDbVersion != currentDbVersion);

                            if (versionCheckSuccess)
                            {
                                // Applies data changes on top of the starting version, with the
                                // same negative-on-failure rule. Any change from either step sets
                                // EnableRecover.
                                updatedDBVersion = UpdateDatabaseContent(currentDbVersion);
                                if (updatedDBVersion < 0)
                                {
                                    versionCheckSuccess = false;
                                    EnableRecover = true;
                                }
                                else
                                    EnableRecover |= (updatedDBVersion != currentDbVersion);
                            }

                            if (versionCheckSuccess & EnableRecover)
                            {
                                // The higher of the two step results is recorded. Example:
                                // starting at 30 with master 32, structure returning 32 and
                                // content returning 31 stores 32.
                                newDbVersion = Math.Max(newDbVersion, updatedDBVersion);
                                LogUtil.Log("Updating database system info.", ELogPriority.Information);
                                _SQLiteDataAccess.SetSystemValue("DB_VERSION", newDbVersion.ToString());
                                _SQLiteDataAccess.SetDBDate(DateTime.Now);
                                LogUtil.Log("Database version number updated to: ", newDbVersion.ToString(), ELogPriority.Information);
                                _SQLiteDataAccess.CloseTransaction(true);
                                LogUtil.Log("Update completed and transaction closed.", ELogPriority.Information);
                                // Triggers are added only after the commit, outside the update
                                // transaction.
                                AddTriggers();

                                // The backup deletion is queued on the UI dispatcher at background
                                // priority rather than run inline.
                                Application.Current.Dispatcher.InvokeAsync(() =>
                                {
                                    DeleteDbBackup();
                                }, System.Windows.Threading.DispatcherPriority.Background);
                                LogUtil.Log("Backup database copy deleted.", ELogPriority.Information);
                            }
                            
                            Messenger.Default.Send<string>("DB Upgrade has completed");
                        }
                        else
                        {
                            Mouse.OverrideCursor = null;
                            _dialogService.ShowErrorMessage("Update aborted.  Backup file could not be setup.", "Database Update Failed");
                            LogUtil.Log(String.Format("Attempted update of DB rejected.  DB Version {0}", currentDbVersion), ELogPriority.Information); 
                            return false;
                        }
                    }

                    catch (Exception e)
                    {
                        // Any exception counts as failure and forces the restore path below, even
                        // if neither step had reported a change.
                        Messenger.Default.Send<string>("DB Upgrade has completed");
                        LogUtil.LogException(e);
                        _dialogService.ShowExceptionMessage("The Fenvalix database could not be updated.", "Database Update Failure", e);
                        EnableRecover = true;
                        versionCheckSuccess = false;
                    }

                    // Recovery runs only when an update failed, a backup path exists and something
                    // may have changed. The transaction is rolled back first, then the file copy
                    // is restored, and the backup path is cleared afterwards.
                    if (!versionCheckSuccess && !string.IsNullOrEmpty(Current_BackupFilePath) && EnableRecover)
                    {
                        Mouse.OverrideCursor = null;
                        Messenger.Default.Send<string>("DB Upgrade has completed");
                        _SQLiteDataAccess.CloseTransaction(false);
                        if (RestoreDBBackup())
                            _dialogService.ShowInfoMessage("The original copy of your database was restored.", "Backup Recovery");
                        else
                            _dialogService.ShowInfoMessage("The original copy of your database could not be restored.", "Backup Recovery Failed");

                            Current_BackupFilePath = "";
                        return false;
                    }

                    Mouse.OverrideCursor = null;
                }
                else
                {
                    // Declining the update leaves the database untouched and reports failure.
                    return false;
                }
            }
            else if (currentDbVersion > MASTER_CLOOZDBVERSION)
            {
                // A database written by a newer release is refused outright, with no backup or
                // change.
                Messenger.Default.Send<string>("KILL SPLASH SCREEN");
                System.Threading.Thread.Sleep(300); // Allow 3/10 s to show
                DBUtils.DoEvents();
                _dialogService.ShowErrorMessage("Database has been used with a later version of Fenvalix.  Update your Fenvalix software.", "Incompatible Database Version");
                return false;
            }
            LogUtil.Log(String.Format("Current database version: {0}", newDbVersion.ToString()), ELogPriority.Information);
            // An up-to-date database skips every branch and keeps its initial newDbVersion of
            // MASTER_CLOOZDBVERSION, so it returns true. After an upgrade, newDbVersion holds the
            // highest version reached; if both steps returned the starting version, for example 30
            // when the master is 32, it still holds that value and the result is false.
            return (newDbVersion == MASTER_CLOOZDBVERSION);
        }
        #endregion
    }
}
