/*
 * Writes person, vital-event, marriage, name-index and source changes into the tblIR, tblMR, tblNR
 * and tblNX tables of the OleDb database on conMain, and reads source links both from the
 * in-memory dsDataSet and from that database. The writers build SQL text with String.Format,
 * splicing in numeric ids and column-name fragments, and bind text values through positional ?
 * parameters, so the order of each AddWithValue call must match the placeholder order. When a
 * write fails, the writer posts an ImportExportLogMessage through Messenger.Default, with a
 * transfer mode chosen from mbDocumentExportInProgress, and then rethrows. UpdatePersonInLegacy
 * runs four stages in a fixed order, and the surname id found or created in its second stage is
 * written into the name rows of its third. The readers at the end return a repository id for a
 * source, the sources under a repository, and the person ids tied to a source.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Text;
using DevExpress.Mvvm;

using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Writes one vital event for the tblIR row whose IDIR is idir: its sort date, stored date
        /// text, location id and a note built from the event and person data. All four columns
        /// share a prefix chosen by iderType, and a death or burial with a date also sets Living.
        /// </summary>
        private void UpdateIndivEvent(DocumentEventModel evt, EventPersonModel eperson, long idir, byte iderType)
        {
            string strSQl;
            string strEventSQL = null;
            long intLocID = 0;
            StringBuilder strEventNote = new StringBuilder();
            int intLiving = 0;
            string strEventNotePrefix = "";

            // Picks the column prefix and the label put before the address in the note. For
            // example, iderType 4 gives "Buried", so the statement targets BuriedSD, BuriedD,
            // IDLRBuried and BuriedNote.
            switch (iderType)
            {
                case 1:      // Birth
                    strEventSQL = "Birth";
                    strEventNotePrefix = "Place of birth: ";
                    break;
                case 2:      // Christening
                    strEventSQL = "Chris";
                    strEventNotePrefix = "Place of event: ";
                    break;
                case 3:      // Death
                    strEventSQL = "Death";
                    strEventNotePrefix = "Place of death: ";
                    break;
                case 4:      // Burial
                    strEventSQL = "Buried";
                    strEventNotePrefix = "Place of burial: ";
                    break;
            }
            // Handle event data: date, place, description
            string dateVal = evt.EventStoredDate;
            int intEventSortDate = evt.EventSortDate;
            // The stored date text goes through LimitStringLength with 100 before it is bound to
            // the {0}D column; EventSortDate is spliced into the SQL unchanged.
            dateVal = LimitStringLength(dateVal, 100);
            string strEventLocation = evt.EventLocation;
            // The location text is turned into a location id by AddLocation, and that id is
            // written to the IDLR{prefix} column.
            intLocID = AddLocation(strEventLocation, 0);
            // Event assembly: location, full event string (title/date/time/descr), event notes
            if (!string.IsNullOrEmpty(evt.EventAddr) || !string.IsNullOrEmpty(evt.EventDesc))
            {
                // Builds the note as prefixed address line, description line, then remarks. For
                // example, a birth with address "12 High St", description "At home" and remarks
                // "n1" gives "Place of birth: 12 High St", newline, "At home", newline, "n1".
                if (!string.IsNullOrEmpty(evt.EventAddr))
                {
                    strEventNote.Append(strEventNotePrefix + evt.EventAddr + Environment.NewLine);
                }
                if (!string.IsNullOrEmpty(evt.EventDesc))
                {
                    strEventNote.Append(evt.EventDesc);
                    strEventNote.Append(Environment.NewLine);
                }
            }
            // Remarks are appended last with no trailing newline. StringBuilder.Append of a null
            // string adds nothing, so null remarks leave the note as built.
            strEventNote.Append(eperson.Remarks);

            // Living is flagged only for death (3) or burial (4) with non-empty date text.
            // Otherwise the second statement is used, and it leaves the Living column as it was.
            if (((iderType == 3) | (iderType == 4)) && (!string.IsNullOrEmpty(dateVal)))
            {
                intLiving = 1;
            }

            if (intLiving == 1)
            {
                // For iderType 3 with a date, this yields "UPDATE tblIR SET DeathSD = <sort>,
                // DeathD = ?, IDLRDeath = <loc>, DeathNote = ?, Living = 1 WHERE IDIR = <idir>".
                strSQl = String.Format("UPDATE tblIR SET {0}SD = {1}, {0}D = ?, IDLR{0} = {2}, {0}Note = ?, Living = {3} WHERE IDIR = {4}",
                                                strEventSQL, intEventSortDate, intLocID, intLiving, idir);
            }
            else
            {
                strSQl = String.Format("UPDATE tblIR SET {0}SD = {1}, {0}D = ?, IDLR{0} = {2}, {0}Note = ? WHERE IDIR = {3}",
                                                strEventSQL, intEventSortDate, intLocID, idir);
            }
            OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);
            // OleDb binds ? placeholders by position and ignores parameter names, so the date must
            // be added before the note to match DeathD-then-Note order in the text. A null date is
            // sent as empty text.
            strCommand.Parameters.AddWithValue("@EventDate", dateVal ?? "");
            strCommand.Parameters.AddWithValue("@EventNote", strEventNote.ToString());
            try
            {
                strCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = String.Format("Updating Indiv Vital event."),
                    TechInfo = String.Format("SQL: {0}", strSQl),
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export

                });
                // After the error is logged, the exception is rethrown so the caller's import or
                // export step sees the failure.
                throw ex;
            }
        }   // private void UpdateIndivEvent()

        /// <summary>
        /// Points the person's IDMRPref at marriage mrin. The current row is read through
        /// getIRdetails, and of its outputs only lmrpref is used here.
        /// </summary>
        private void UpdateIRPrefMR(long mrin, long idir, bool bForce = false)
        {
            string strIInam = null;
            string strIIgiv = null;
            int intDetBirthSort = 0;
            string strIIlm = "";
            long lmrpref = 0;
            long lprpref = 0;
            getIRdetails(idir, ref strIInam, ref strIIgiv, ref intDetBirthSort, ref strIIlm, ref lmrpref, ref lprpref);
            // Writes only when no preference is stored yet (value 0 or below) or bForce is set.
            // For example, a stored 57 with bForce false leaves the row unchanged, while a stored
            // 0 becomes mrin.
            if ((lmrpref <= 0) | bForce)
            {
                string strSQl = String.Format("UPDATE tblIR SET IDMRPref = {0} WHERE IDIR = {1}", mrin.ToString(), idir.ToString());
                OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);
                try
                {
                    strCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = "Updating Indiv MR Preference",
                        TechInfo = String.Format("SQL: {0}", strSQl),
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                    });
                    throw ex;
                }
            }

        }   // private void UpdateIRPrefMR()

        /// <summary>
        /// Same pattern as UpdateIRPrefMR, but for the IDMRParents column. The lprpref value read
        /// through getIRdetails decides whether the write happens.
        /// </summary>
        private void UpdateIRPrefParents(long mrin, long idir, bool bForce = false)
        {
            string strIInam = null;
            string strIIgiv = null;
            int intDetBirthSort = 0;
            string strIIlm = "";
            long lmrpref = 0;
            long lprpref = 0;
            getIRdetails(idir, ref strIInam, ref strIIgiv, ref intDetBirthSort, ref strIIlm, ref lmrpref, ref lprpref);

            // Writes when lprpref is 0 or below, or when bForce is true; otherwise an existing
            // parents link is kept.
            if ((lprpref <= 0) | bForce)
            {
                string strSQl = String.Format("UPDATE tblIR SET IDMRParents = {0} WHERE IDIR = {1}", mrin.ToString(), idir.ToString());
                OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);
                try
                {
                    strCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                    {
                        Priority = ELogPriority.Error,
                        Description = "Updating Indiv Parents Preference.",
                        TechInfo = String.Format("SQL: {0}", strSQl),
                        exception = ex,
                        TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export

                    });
                    throw ex;
                }
            }
        }  // private void UpdateIRPrefParents()

        /// <summary>
        /// Copies one person's id, surname, given name and birth sort date into the spouse columns
        /// of marriage row mrin. The name and sort values come from the tblIR data that
        /// getIRdetails returns for idir, so the marriage row mirrors that person.
        /// </summary>
        private void UpdateMRRec(long mrin, long idir, string ptype)
        {

            string strIInam = null;
            string strIIgiv = null;
            int intDetBirthSort = 0;
            string strIIlm = "";
            long lmrpref = 0;
            long lprpref = 0;
            getIRdetails(idir, ref strIInam, ref strIIgiv, ref intDetBirthSort, ref strIIlm, ref lmrpref, ref lprpref);

            // ptype is spliced into the column names. With ptype "Wife" the statement sets
            // IDIRWife, WifeSurname, WifeGivenName and WifeBirthSD, the same column naming that
            // UpdatePersonInLegacy uses.
            string strSQl = String.Format("UPDATE tblMR SET IDIR{0} = {1}, {0}Surname = ?, {0}GivenName = ?, {0}BirthSD = {2} WHERE IDMR = {3}",
                ptype, idir.ToString(), intDetBirthSort.ToString(), mrin.ToString());
            OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);
            // Surname is bound before given name to match the placeholder order; null names are
            // sent as empty text.
            strCommand.Parameters.AddWithValue("@Surname", strIInam ?? "");
            strCommand.Parameters.AddWithValue("@GivenName", strIIgiv ?? "");
            try
            {
                strCommand.ExecuteNonQuery();
                // A successful update is also logged, at Information priority, with the marriage
                // id, ptype and person id.
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Information,
                    Description = "Marriage record updated for MRIN " + mrin + "  (" + ptype + "/" + idir + ").",
                    TechInfo = "",
                    exception = null,
                    TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                });
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = "Updating Indiv Vital event.",
                    TechInfo = String.Format("SQL: {0}", strSQl),
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export

                });   
                throw ex;
            }
            
        }  // private void UpdateMRRec(long mrin, long idir, string ptype)

        /// <summary>
        /// Pushes a CPerson's name, gender, birth and death data and update stamp into its tblIR
        /// row, then keeps the surname index (tblNR), the person's name rows (tblNX) and the spouse
        /// name copies in tblMR in step. The four stages each run in their own retry loop, in this
        /// order.
        /// </summary>
        public void UpdatePersonInLegacy(CPerson person)
        {

            string strReason = null;
            int numSex = 2;   // default unknown
            // The comparison ignores case, so "m"/"M" map to 0 and "f"/"F" map to 1. Any other
            // value, including null (which compares as less than "m"), stays 2.
            if (string.Compare(person.Sex, "m", true) == 0)
            {
                numSex = 0;       // Male
            }
            else if (string.Compare(person.Sex, "f", true) == 0)
            {
                numSex = 1;     // Female
            }
            else
            {
                numSex = 2;     // unknown
            }
            // These sort values stay at -99999999 when the matching year is empty, because only
            // GetStoredDate fills them through its ref argument.
            int intBirthSort = -99999999;
            int intDeathSort = -99999999;
            string strBirthD = person.BirthYear;
            string strDeathD = person.DeathYear;

            byte numLiving = 1;
            if (!String.IsNullOrEmpty(person.BirthYear))
            {
                // GetStoredDate returns the stored date text and sets the sort integer; strReason
                // is shared by both calls and not read afterwards.
                strBirthD = GetStoredDate(person.BirthYear, ref intBirthSort, ref strReason, 100, true);
            }

            if (!String.IsNullOrEmpty(person.DeathYear))
            {
                strDeathD = GetStoredDate(person.DeathYear, ref intDeathSort, ref strReason, 100, true);
            }
            strBirthD = LimitStringLength(strBirthD, 100);
            strDeathD = LimitStringLength(strDeathD, 100);
            // Tracing the branches: IsLiving true with neither death flag gives 0; IsLiving true
            // with IncDeathYear or IncDeathLoc gives 1; IsLiving false gives 1 in either branch.
            if (((person.IncDeathYear == true) || (person.IncDeathLoc == true)) && (person.IsLiving == true))
            {
                numLiving = 1;
            }
            else
            {
                numLiving = (byte)(person.IsLiving == true ? 0 : 1);
            }

            // Birth and death places are turned into location ids through AddLocation, and those
            // ids fill IDLRBirth and IDLRDeath.
            long numBirthLocID = AddLocation(person.BirthLoc, 0);
            long numDeathLocID =  AddLocation(person.DeathLoc, 0);

            // Update or create record (if person is not linked)
            DateTime myTime = DateTime.Now;
            // Packs today's date as an eight-digit yyyymmdd integer, the form written to the
            // Updated column.
            int datenow = myTime.Year * 10000 + myTime.Month * 100 + myTime.Day;
            // Hours and minutes are zero-padded to two digits, so 9:05 becomes "09:05". The value
            // is quoted inside the SQL text for UpdatedTime.
            string myTimeString = myTime.Hour.ToString("D2") + ":" + myTime.Minute.ToString("D2");

            // The row is matched on the ID column using UniqueID, while the later stages address
            // the person by IDIR through LinkedID.
            string strSQl = String.Format("UPDATE tblIR SET Surname = ?, GivenName = ?, Prefix = ?, Title = ?, Gender = {0}, BirthD = ?, BirthSD = {1}, IDLRBirth = {2}, DeathD = ?, DeathSD = {3}, IDLRDeath = {4}, UserRef = ?, AncestralRef = ?, Living = {5}, Updated = {6}, UpdatedTime = \"{7}\"  WHERE ID = {8}",
                numSex, intBirthSort, numBirthLocID, intDeathSort, numDeathLocID, numLiving, datenow, myTimeString, person.UniqueID);
            OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);
            // The eight values are added in the exact order of the eight ? placeholders. Title is
            // filled from Suffix, and any null is sent as empty text.
            strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
            strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
            strCommand.Parameters.AddWithValue("@Prefix", person.Prefix ?? "");
            strCommand.Parameters.AddWithValue("@Title", person.Suffix ?? "");
            strCommand.Parameters.AddWithValue("@BirthD", strBirthD ?? "");
            strCommand.Parameters.AddWithValue("@DeathD", strDeathD ?? "");
            strCommand.Parameters.AddWithValue("@UserRef", person.RefNo ?? "");
            strCommand.Parameters.AddWithValue("@AncestralRef", person.AFN ?? "");
            bool bDoneBackgroundRetrying = false;
            // Repeats the update until it succeeds. When the error message mentions "locked", the
            // user gets a Yes/No prompt; a true answer leaves the loop running, so the same
            // command runs again.
            while (bDoneBackgroundRetrying == false)
            {
                try
                {
                    strCommand.ExecuteNonQuery();
                    bDoneBackgroundRetrying = true;
                }
                catch (Exception ex)
                {
                    bool bAbort = false;
                    // Lock conflicts are recognised only by the word "locked" in the exception
                    // message; any other failure goes straight to logging and rethrow.
                    if (ex.Message.Contains("locked"))
                    {
                        string strMessage = string.Format("Fenvalix is attempting to update a record Legacy has locked. \r\nTry again after closing Legacy?  " +
                            "\r\n(No will skip this person as an export error.)");
                        bAbort = _dialogService.ShowYesNoMessage(strMessage, "Locked Record Conflict", MessageBoxButtonDefault.No);
                    }
                    // Reached when the error was not a lock or the prompt returned false. The
                    // error is logged and rethrown, which stops all later stages for this person.
                    if (!bAbort)
                    {
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Error,
                            Description = "Updating Legacy Person.",
                            TechInfo = String.Format("SQL String: {0}", strSQl),
                            exception = ex,
                            TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                        });
                        throw ex;
                    }
                }
            };
            ///////////////////////////////////////////////////////////////////////////////////////////

            long newnameid = 0;
            bDoneBackgroundRetrying = false;
            while (bDoneBackgroundRetrying == false)
            {
                try
                {
                    // Looks up the surname in tblNR so the person's name rows can point at its
                    // IDNR. The same command object is reused with new text for each statement
                    // from here on.
                    strSQl = "SELECT * FROM tblNR WHERE tblNR.Surname = ?"; ;
                    strCommand.CommandText = strSQl;
                    // Parameters must be cleared whenever the text changes, because left-over
                    // positional values would otherwise bind to the new placeholders.
                    strCommand.Parameters.Clear();
                    strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                    OleDbDataReader drRes = strCommand.ExecuteReader();
                    newnameid = 0;
                    // When several tblNR rows share the surname, the last row read wins. With no
                    // rows, newnameid stays 0.
                    while (drRes.Read())
                    {
                        newnameid = TextUtils.ObjectToInt(drRes["IDNR"]);
                    }
                    // The reader is closed before the same command executes again, since the
                    // command cannot run while its reader is still open.
                    drRes.Close();
                    // A surname not found is inserted with used and Tag1 set to 0, and newnameid
                    // takes the value LegacyIdentityGet returns after that insert.
                    if (newnameid == 0)
                    {
                        strSQl = "INSERT INTO tblNR(Surname,used,Tag1) VALUES(?,0,0)";
                        strCommand.CommandText = strSQl;
                        strCommand.Parameters.Clear();
                        strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                        strCommand.ExecuteNonQuery();
                        newnameid = LegacyIdentityGet();
                    }
                    bDoneBackgroundRetrying = true;
                }
                catch (Exception ex)
                {
                    bool bAbort = false;
                    if (ex.Message.Contains("locked"))
                    {
                        string strMessage = string.Format("Fenvalix is attempting to update a record Legacy has locked. \r\nTry again after closing Legacy?  " +
                            "\r\n(No will skip this person as an export error.)");
                        bAbort = _dialogService.ShowYesNoMessage(strMessage, "Locked Record Conflict", MessageBoxButtonDefault.No);
                    }
                    if (!bAbort)
                    {
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Error,
                            Description = String.Format("Error updating surname in Legacy.  {0}", person.Surname),
                            TechInfo = String.Format("SQL String: {0}", strSQl),
                            exception = ex,
                            TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                        });
                        throw ex;
                    }
                }
            };

            // if person has a linked record, we must also check tblNX for this record and update as well
            long linkid = TextUtils.ObjectToLong(person.LinkedID);
            {
                // This block runs on every call, using whatever id TextUtils.ObjectToLong makes of
                // LinkedID. It looks for the person's tblNX row with Order 0 and then updates or
                // inserts it.
                bDoneBackgroundRetrying = false;
                while (bDoneBackgroundRetrying == false)
                {
                    try
                    {
                        long linkNXID = 0;
                        // Order is a reserved word in Access SQL; here it is qualified as
                        // tblNX.Order, and in the later statements it is bracketed as [ORDER].
                        strSQl = "SELECT tblNX.IDIR, tblNX.Order, * FROM tblNX WHERE ((tblNX.IDIR) = " + linkid.ToString() + ") AND ((tblNX.Order) = 0)"; ;
                        strCommand.CommandText = strSQl;
                        strCommand.Parameters.Clear();
                        OleDbDataReader drRes = strCommand.ExecuteReader();
                        linkNXID = 0;
                        while (drRes.Read())
                        {

                            linkNXID = TextUtils.ObjectToInt(drRes["IDNX"]);
                        }
                        drRes.Close();

                        // When the Order 0 row exists, it gets the new IDNR and all four name
                        // parts. Rows with Order -1 get the same IDNR, given name, prefix and
                        // title, but keep their own surname.
                        if (linkNXID != 0)
                        {
                            strSQl = String.Format("UPDATE tblNX SET IDNR = {0}, Surname = ?, GivenName = ?, Prefix = ?, Title = ? WHERE (IDIR = {1}) AND ([ORDER] = 0)",
                                newnameid, linkid);
                            strCommand.CommandText = strSQl;
                            strCommand.Parameters.Clear();
                            strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                            strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
                            strCommand.Parameters.AddWithValue("@Prefix", person.Prefix ?? "");
                            strCommand.Parameters.AddWithValue("@Title", person.Suffix ?? "");
                            strCommand.ExecuteNonQuery();

                            strSQl = String.Format("UPDATE tblNX SET IDNR = {0}, GivenName = ?, Prefix = ?, Title = ? WHERE (IDIR = {1}) AND ([ORDER] = -1)",
                                newnameid, linkid);
                            strCommand.CommandText = strSQl;
                            strCommand.Parameters.Clear();
                            strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
                            strCommand.Parameters.AddWithValue("@Prefix", person.Prefix ?? "");
                            strCommand.Parameters.AddWithValue("@Title", person.Suffix ?? "");
                            strCommand.ExecuteNonQuery();
                        }
                        else
                        {
                            // create a new name record
                            strSQl = "INSERT INTO tblNX(IDNR,IDIR,[Order],Prefix,Title,Surname,GivenName,SoundsLike,UserRef,SrchTag) VALUES(" + newnameid.ToString() + "," + linkid.ToString() + ", 0,?,?,?,?, \"\",\"\",0)";
                            // With no Order 0 row, one is created with the new IDNR, empty
                            // SoundsLike and UserRef, and SrchTag 0. The four parameters follow
                            // the Prefix, Title, Surname, GivenName column order of the statement.
                            strCommand.CommandText = strSQl;
                            strCommand.Parameters.Clear();
                            strCommand.Parameters.AddWithValue("@Prefix", person.Prefix ?? "");
                            strCommand.Parameters.AddWithValue("@Title", person.Suffix ?? "");
                            strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                            strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
                            strCommand.ExecuteNonQuery();
                            linkNXID = LegacyIdentityGet();
                        }
                        bDoneBackgroundRetrying = true;
                    }
                    catch (Exception ex)
                    {
                        bool bAbort = false;
                        if (ex.Message.Contains("locked"))
                        {
                            string strMessage = string.Format("Fenvalix is attempting to update a record Legacy has locked. \r\nTry again after closing Legacy?  " +
                                "\r\n(No will skip this person as an export error.)");
                            bAbort = _dialogService.ShowYesNoMessage(strMessage, "Locked Record Conflict", MessageBoxButtonDefault.No);
                        }
                        if (!bAbort)
                        {
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                            {
                                Priority = ELogPriority.Error,
                                Description = "Error updating person's name in Legacy.",
                                TechInfo = String.Format("SQL String: {0}", strSQl),
                                exception = ex,
                                TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                            });
                            throw ex;
                        }
                    }
                };
            }

            // MARRIAGES
            // if person in these fields is linked then we need to update the record.

            bDoneBackgroundRetrying = false;
            // Copies the new surname and given name into every marriage row where the person is
            // husband and every row where the person is wife. Either statement may match no rows,
            // which is not an error, and a retry reruns both with the same values.
            while (bDoneBackgroundRetrying == false)
            {
                try
                {
                    strSQl = String.Format("UPDATE tblMR SET HusbSurname = ?, HusbGivenName = ? WHERE (IDIRHusb = {0})",
                        person.LinkedID);
                    strCommand.CommandText = strSQl;
                    strCommand.Parameters.Clear();
                    strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                    strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
                    strCommand.ExecuteNonQuery();

                    strSQl = String.Format("UPDATE tblMR SET WifeSurname = ?, WifeGivenName = ? WHERE (IDIRWife = {0})",
                        person.LinkedID);
                    strCommand.CommandText = strSQl;
                    strCommand.Parameters.Clear();
                    strCommand.Parameters.AddWithValue("@Surname", person.Surname ?? "");
                    strCommand.Parameters.AddWithValue("@GivenName", person.Given ?? "");
                    strCommand.ExecuteNonQuery();
                    bDoneBackgroundRetrying = true;
                }
                catch (Exception ex)
                {
                    bool bAbort = false;
                    if (ex.Message.Contains("locked"))
                    {
                        string strMessage = string.Format("Fenvalix is attempting to update a record Legacy has locked. \r\nTry again after closing Legacy?  " +
                            "\r\n(No will skip this person as an export error.)");
                        bAbort = _dialogService.ShowYesNoMessage(strMessage, "Locked Record Conflict", MessageBoxButtonDefault.No);
                    }
                    if (!bAbort)
                    {
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Error,
                            Description = "Error updating AKA for person in Legacy",
                            TechInfo = String.Format("SQL String: {0}", strSQl),
                            exception = ex,
                            TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                        });
                        throw ex;
                    }
                }
            };
        }   // public void UpdatePersonInLegacy(CPerson person)

        /// <summary>
        /// Runs the complete SQL statement built by GetLegacySrcSQLString for the source, with true
        /// as its second argument. No parameters are added, so that text must carry every value
        /// itself.
        /// </summary>
        public void UpdateSourceInLegacy(CSource source)
        {
            string strSQl = TextUtils.ObjectToString(GetLegacySrcSQLString(source,true));
            OleDbCommand strCommand = new OleDbCommand(strSQl, conMain);           

            try
            {
                strCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage()
                {
                    Priority = ELogPriority.Error,
                    Description = "Error adding source to Legacy.",
                    TechInfo = String.Format("SQL String: {0}", strSQl),
                    exception = ex,
                    TransferMode = mbDocumentExportInProgress == true ? EDataTransferType.ExportToLiveLegacy : EDataTransferType.Export
                });
                throw ex;
            }
        }   // public void UpdateSourceInLegacy(CSource source)

        /// <summary>
        /// Looks up a source's repository id in the in-memory tblSource table of dsDataSet, without
        /// touching the database. It returns 0 when the dataset is null or has no tables, when no
        /// row matches, or when IDAR is DBNull.
        /// </summary>
        public override long GetResposIDFromSourceID(long sourceID)
        {
            long rid = 0;
            if (dsDataSet != null)
            {
                if (dsDataSet.Tables.Count > 0)
                {
                    DataRow row;
                    DataRow[] foundRows;
                    // Only the first row with the given SourceID is used, even if the filter
                    // returns more than one.
                    foundRows = dsDataSet.Tables["tblSource"].Select("SourceID = " + sourceID.ToString());
                    if (foundRows.Length > 0)
                    {
                        row = foundRows[0];
                        rid = TextUtils.ObjectToInt(Convert.IsDBNull(row["IDAR"]) ? 0 : row["IDAR"]);
                    }
                }
            }
            return rid;
        }   // public override long GetResposIDFromSourceID(long sourceID)

        /// <summary>
        /// Lists the sources in dsDataSet's tblSource whose IDAR equals repositoryID, each with a
        /// display name chosen by sourceTitleMode. It returns an empty list when the dataset is
        /// null, has no tables or holds no match.
        /// </summary>
        public override List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID, ESourceTitlingMode sourceTitleMode)
        {
            List<ExtSourceModel> persList = new List<ExtSourceModel>();
            if (dsDataSet != null)
            {
                if (dsDataSet.Tables.Count > 0)
                {
                    DataRow[] foundRows;
                    string strSourceLabel = "";
                    string strSourceTitle = "";
                    string strSourceName  = "";
                    foundRows = dsDataSet.Tables["tblSource"].Select("IDAR = " + repositoryID.ToString());
                    foreach (DataRow row in foundRows)
                    {
                        strSourceLabel = TextUtils.ObjectToString(Convert.IsDBNull(row["SourceLabel"]) ? "" : row["SourceLabel"]);
                        strSourceTitle = TextUtils.ObjectToString(Convert.IsDBNull(row["SourceTitle"]) ? "" : row["SourceTitle"]);
                        // In SourceTitle mode the title is preferred and the label is the
                        // fallback; in any other mode the order is reversed. For example, in
                        // SourceTitle mode an empty title with label "Parish reg" gives the name
                        // "Parish reg". DBNull fields count as empty text.
                        if (sourceTitleMode == ESourceTitlingMode.SourceTitle)  
                        {
                            strSourceName = strSourceTitle;
                            if (string.IsNullOrEmpty(strSourceName))
                            {
                                strSourceName = strSourceLabel;
                            }
                        }
                        else
                        { 
                            strSourceName = strSourceLabel;
                            if (string.IsNullOrEmpty(strSourceName))
                            {
                                strSourceName = strSourceTitle;
                            }    
                        }
                        // A DBNull SourceID becomes 0, and ReposID is copied from the argument
                        // rather than read from the row.
                        persList.Add(new ExtSourceModel
                        {
                            SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(row["SourceID"]) ? 0 : row["SourceID"]),
                            ReposID = repositoryID,
                            SourceName = strSourceName
                        });
                    }
                }
            }
            return persList;
        }   // public override List<ExtSourceModel> GetListSourcesFromRepositoryID(long repositoryID)

        /// <summary>
        /// Gathers every person id linked to a source through tblSX citation rows. Each query joins
        /// tblSX.IDIME to a different kind of record, and the query results are appended one after
        /// another. Each TLinkModel pairs an IDIR with the citation's SrcDetail, so a person cited
        /// more than once appears more than once.
        /// </summary>
        public override List<TLinkModel> GetListSubjectIDsFromSourceID(long sourceID)
        {
            List<TLinkModel> persList = new List<TLinkModel>();
            // Each query gets its own command, created on conMain.
            OleDbCommand strCmdSQl1 = conMain.CreateCommand();
            OleDbCommand strCmdSQl2 = conMain.CreateCommand();
            OleDbCommand strCmdSQl3 = conMain.CreateCommand();
            OleDbCommand strCmdSQl4 = conMain.CreateCommand();
            OleDbCommand strCmdSQl6 = conMain.CreateCommand();   // Marriages
            OleDbCommand strCmdSQl7 = conMain.CreateCommand();
            OleDbCommand strCmdSQl9 = conMain.CreateCommand();
            OleDbCommand strCmdSQl10 = conMain.CreateCommand();

            // If any query fails, the catches below log the error, show a dialog and return the
            // links gathered so far, so the caller receives a possibly partial list rather than an
            // exception.
            try
            {
                // sources for persons
                strCmdSQl1.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR FROM tblSX INNER JOIN tblIR ON tblSX.IDIME = tblIR.IDIR " +
                                                            "WHERE((tblSX.IDSR = {0}) AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27))); ",
                                                            sourceID.ToString());
                // Person citations: Type below 10 or equal to 15, 16, 26 or 27, with IDIME
                // pointing directly at the tblIR IDIR.
                OleDbDataReader sqlDR = strCmdSQl1.ExecuteReader();
                while (sqlDR.Read())
                {
                    persList.Add(new TLinkModel
                    {
                        LinkID = TextUtils.ObjectToLong(sqlDR["IDIR"]),
                        TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                    });
                }
                sqlDR.Close();

                // sources for names
                strCmdSQl2.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR FROM tblSX INNER JOIN (tblNX INNER JOIN tblIR ON tblNX.IDIR = tblIR.IDIR) ON tblSX.IDIME = tblNX.IDNX "
                                                            + "WHERE((tblSX.IDSR = {0}) AND (tblSX.Type = 10)); ",
                                                            sourceID.ToString());
                // Name citations: Type 10, with IDIME pointing at a tblNX row; the person id comes
                // from that name row's IDIR.
                sqlDR = strCmdSQl2.ExecuteReader();
                while (sqlDR.Read())
                {
                    persList.Add(new TLinkModel
                    {
                        LinkID = TextUtils.ObjectToLong(sqlDR["IDIR"]),
                        TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                    });
                }
                sqlDR.Close();

                // sources for events   
                strCmdSQl3.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR FROM tblSX INNER JOIN (tblIR INNER JOIN tblCR ON tblIR.IDIR = tblCR.IDIR) ON tblSX.IDIME = tblCR.IDCR "
                                                            + "WHERE((tblSX.IDSR = {0}) AND ((tblSX.Type = 11) Or (tblSX.Type = 12) Or (tblSX.Type = 13) Or (tblSX.Type = 17))); ",
                                                            sourceID.ToString());
                // Event citations: Types 11, 12, 13 and 17, with IDIME pointing at a tblCR row
                // whose IDIR gives the person.
                sqlDR = strCmdSQl3.ExecuteReader();
                while (sqlDR.Read())
                {
                    persList.Add(new TLinkModel
                    {
                        LinkID = TextUtils.ObjectToLong(sqlDR["IDIR"]),
                        TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                    });
                }
                sqlDR.Close();

                // sources for Marriages
                strCmdSQl4.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR AS IDIRHusb, tblIR_1.IDIR AS IDIRWife FROM tblSX INNER JOIN ((tblMR INNER JOIN tblIR ON tblMR.IDIRHusb = tblIR.IDIR) INNER JOIN tblIR AS tblIR_1 ON tblMR.IDIRWife = tblIR_1.IDIR) ON tblSX.IDIME = tblMR.IDMR "
                                                             + "WHERE((tblSX.IDSR = {0}) AND ((tblSX.Type > 17) And (tblSX.Type < 24))); ",
                                                             sourceID.ToString());
                // Marriage citations: Types 18 to 23, with IDIME pointing at a tblMR row; both
                // spouses are joined through tblIR under the aliases IDIRHusb and IDIRWife.
                sqlDR = strCmdSQl4.ExecuteReader();
                while (sqlDR.Read())
                {
                    long idhusb = TextUtils.ObjectToInt(sqlDR["IDIRHusb"]);
                    long idwife = TextUtils.ObjectToInt(sqlDR["IDIRWife"]);
                    // A spouse id is added only when it is above 0, so one marriage row adds zero,
                    // one or two links, all carrying the same SrcDetail.
                    if (idhusb > 0)
                    {
                        persList.Add(new TLinkModel
                        {
                            LinkID = idhusb,
                            TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                        });
                    }
                    if (idwife > 0)
                    {
                        persList.Add(new TLinkModel
                        {
                            LinkID = idwife,
                            TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                        });
                    }
                }
                sqlDR.Close();

                // sources for ME Marriages - New June 2022
                if (mDBVersion >= 867)
                {
                    // This and the following three queries run only when mDBVersion is at least
                    // 867. This one takes Type 31 citations on tblER rows with IDType 20, reaching
                    // the marriage through tblER.IDIDOwner = tblMR.ID, and adds both spouses.
                    strCmdSQl6.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR AS IDIRHusb, tblIR.Surname, tblER.IDType, tblIR_1.IDIR AS IDIRWife FROM (tblSX INNER JOIN tblER ON tblSX.IDIME = tblER.IDER) INNER JOIN ((tblMR INNER JOIN tblIR ON tblMR.IDIRHusb = tblIR.IDIR) INNER JOIN tblIR AS tblIR_1 ON tblMR.IDIRWife = tblIR_1.IDIR) ON tblER.IDIDOwner = tblMR.ID "
                        + "WHERE ((tblSX.IDSR = {0}) AND ((tblSX.Type = 31) AND (tblER.IDType = 20))); ",
                                                                sourceID.ToString());
                    sqlDR = strCmdSQl6.ExecuteReader();
                    while (sqlDR.Read())
                    {
                        long idhusb = TextUtils.ObjectToInt(sqlDR["IDIRHusb"]);
                        long idwife = TextUtils.ObjectToInt(sqlDR["IDIRWife"]);
                        if (idhusb > 0)
                        {
                            persList.Add(new TLinkModel
                            {
                                LinkID = idhusb,
                                TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                            });
                        }
                        if (idwife > 0)
                        {
                            persList.Add(new TLinkModel
                            {
                                LinkID = idwife,
                                TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                            });
                        }
                    }
                    sqlDR.Close();
                }

                if (mDBVersion >= 867)
                {
                    strCmdSQl7.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblIR.IDIR, tblEX.IDType, tblEX.IDERType, tblEX.IDER, tblIR_1.IDIR AS WitnessIDIR FROM (tblEX INNER JOIN tblIR AS tblIR_1 ON tblEX.IDIR = tblIR_1.IDIR) INNER JOIN (tblSX INNER JOIN tblIR ON tblSX.IDIME = tblIR.IDIR) ON tblEX.IDER = tblIR.ID "
                        + "WHERE (((tblSX.IDSR = {0}) AND (tblSX.Type = 2) AND (tblEX.IDType = 0) AND (tblEX.IDERType = 1) AND (tblIR_1.IDIR > 0)) OR ((tblSX.IDSR = {0}) AND (tblSX.Type = 3) AND (tblEX.IDERType = 2) AND (tblIR_1.IDIR > 0)) OR ((tblSX.IDSR = {0}) AND (tblSX.Type = 4) AND (tblEX.IDERType = 3) AND (tblIR_1.IDIR > 0)) OR ((tblSX.IDSR = {0}) AND (tblSX.Type = 5) AND (tblEX.IDERType = 4) AND (tblIR_1.IDIR > 0))); ",
                                                                sourceID.ToString());
                    // Adds the cited person (IDIR) and the tblEX-linked person (WitnessIDIR) for
                    // Types 2 to 5, each paired with one IDERType value. As with marriages, only
                    // ids above 0 are added.
                    sqlDR = strCmdSQl7.ExecuteReader();
                    while (sqlDR.Read())
                    {
                        long idhusb = TextUtils.ObjectToInt(sqlDR["IDIR"]);
                        long idwife = TextUtils.ObjectToInt(sqlDR["WitnessIDIR"]);
                        if (idhusb > 0)
                        {
                            persList.Add(new TLinkModel
                            {
                                LinkID = idhusb,
                                TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                            });
                        }
                        if (idwife > 0)
                        {
                            persList.Add(new TLinkModel
                            {
                                LinkID = idwife,
                                TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                            });
                        }
                    }
                    sqlDR.Close();
                }

                if (mDBVersion >= 867)
                {
                    strCmdSQl9.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblEX.IDType, tblEX.IDERType, tblEX.IDER, tblIR_1.IDIR AS WitnessIDIR FROM (tblMR INNER JOIN (tblEX INNER JOIN tblIR AS tblIR_1 ON tblEX.IDIR = tblIR_1.IDIR) ON tblMR.ID = tblEX.IDER) INNER JOIN tblSX ON tblMR.IDMR = tblSX.IDIME "
                        + "WHERE (((tblSX.IDSR) = {0}) AND (tblSX.Type = 20) AND (tblEX.IDType = 0) AND (tblEX.IDERType = 21) AND (tblIR_1.IDIR > 0)); ",

                                                                sourceID.ToString());
                    // Type 20 citations on marriages: only the tblEX-linked persons with IDERType
                    // 21 are added, not the spouses.
                    sqlDR = strCmdSQl9.ExecuteReader();
                    while (sqlDR.Read())
                    {
                        persList.Add(new TLinkModel
                        {
                            LinkID = TextUtils.ObjectToLong(sqlDR["WitnessIDIR"]),
                            TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                        });
                    }
                    sqlDR.Close();
                }

                if (mDBVersion >= 867)
                {
                    strCmdSQl10.CommandText = String.Format("SELECT tblSX.IDSR, tblSX.Type, tblSX.SrcDetail, tblER.IDType, tblEX.IDType, tblEX.IDERType, tblER.IDIDOwner, tblEX.IDER, tblIR.IDIR FROM (tblEX INNER JOIN tblIR ON tblEX.IDIR = tblIR.IDIR) INNER JOIN (tblSX INNER JOIN tblER ON tblSX.IDIME = tblER.IDER) ON tblEX.IDER = tblER.IDER "
                        + "WHERE ((tblSX.IDSR = {0}) AND (tblSX.Type = 30) AND (tblER.IDType = 0) AND (tblEX.IDType = 0) AND (tblEX.IDERType = 0) AND (tblIR.IDIR > 0)) OR "
                        + "((tblSX.IDSR = {0}) AND (tblSX.Type = 31) AND (tblEX.IDType = 0) AND (tblEX.IDERType = 20) AND (tblIR.IDIR > 0));",

                                                                sourceID.ToString());
                    // Type 30 and Type 31 citations on tblER rows: the tblEX-linked persons whose
                    // IDER matches the cited tblER row are added, filtered by the IDType and
                    // IDERType values in the WHERE clause.
                    sqlDR = strCmdSQl10.ExecuteReader();
                    while (sqlDR.Read())
                    {
                        persList.Add(new TLinkModel
                        {
                            LinkID = TextUtils.ObjectToLong(sqlDR["IDIR"]),
                            TargetDetail = TextUtils.ObjectToString(sqlDR["SrcDetail"])    // ver 754
                        });
                    }
                    sqlDR.Close();
                }
            }
            catch (OleDbException ex)
            {
                // Both catch blocks do the same work, logging the exception and showing its
                // message; the method then falls through to return the partial list.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the Legacy file.", "Contact Fenvalix Support",
                    ex.Message);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while attempting to read in data from the Legacy file.", "Contact Fenvalix Support",
                    ex.Message);
            }

            // The list may be empty or hold repeated ids; no de-duplication is done.
            return persList;
        }   // public override List<TLinkModel> GetListSubjectIDsFromSourceID

    }   // public class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
}
