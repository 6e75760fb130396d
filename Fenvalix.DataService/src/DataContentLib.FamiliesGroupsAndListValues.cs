/*
 * Keeps lookup and link records in the database up to date through the data access layer. It
 * rewrites person surname lookups to upper or title case and sends progress messages while doing
 * so. It saves and deletes external sync files and sync links, finds, inserts and updates list
 * values, and fills families, groups and media links on document and subject models. The save
 * methods pick insert or update from the view model's id sign and its IsChanged flag, then copy
 * the assigned id and audit dates back onto the view model. Failures are logged and shown in a
 * dialog; the external link methods also clear SaveFenvalixDBTransaction, but the list value
 * methods do not.
 */
using Fenvalix.AccessSupport;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Common;
using System.Collections.Generic;
using Fenvalix.Models;
using System.Windows;
using DevExpress.Mvvm;
using System;
using System.Linq;
using System.Globalization;
using REPOSITORY = Fenvalix.Models.REPOSITORY;
using SOURCE = Fenvalix.Models.SOURCE;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Upper or Title - Caps cases for surname lookup.
        /// </summary>
        public void ReformatSurnameCaps(bool useCaps, IConfigService configSvc, IFenvalixDialogService dialogSvc)
        {
            // Loads every surname lookup row of every subject type; only person rows are changed
            // below, but all rows are counted for progress.
            IEnumerable<Fenvalix.DataAccess.NAME1LOOKUP> n1s = GetDataAccess().GetAllRecords<Fenvalix.DataAccess.NAME1LOOKUP>();

            // When no collection comes back, nothing is sent or changed, and no refresh message
            // goes out.
            if (n1s != null)
            {
                // The opening progress message starts at 0 and uses the row count as Maximum.
                // Every message this method sends carries CheckboxSeq 4, so listeners can tell
                // this step's progress apart from other messages.
                Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 4, Active = true, Value = 0, Maximum = n1s.Count() });

                // Counts every row processed, person or not, so the running Value can reach
                // Maximum.
                long i = 0;
                 
                // The culture is fixed to en-US with user overrides turned off (false), so the
                // case mapping does not change with the machine's regional settings.
                TextInfo ci = new CultureInfo("en-US", false).TextInfo;

                foreach (Fenvalix.DataAccess.NAME1LOOKUP n1 in n1s)
                {
                    bool changed = false;

                    // Rows of any other subject type are left unchanged and are not written back.
                    if (n1.SUBJECTTYPE == (long)ESubjectType.Person)
                    {
                        if (useCaps)
                        {
                            n1.NAMETEXT = ci.ToUpper(n1.NAMETEXT);
                        } else
                        {
                            // ToTitleCase leaves words that are already all capitals as they are,
                            // so the text is lowercased first: "MACDONALD" becomes "macdonald" and
                            // then "Macdonald".
                            n1.NAMETEXT = ci.ToTitleCase(n1.NAMETEXT.ToLower());
                        }

                        changed = true;
                    }

                    // Every person row is marked changed, even when its text was already in the
                    // target case, so each person row is written back.
                    if (changed) GetDataAccess().UpdateRecord<Fenvalix.DataAccess.NAME1LOOKUP>(n1);

                    i++;
                    // Progress is sent once every 10 rows, when rem is 0. With 25 rows, messages
                    // go out at i = 10 and i = 20, and the final message below covers the rest.
                    Math.DivRem(i, 10, out long rem);
                    if (rem == 0)
                    {
                        Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 4, Active = true, Value = i, Maximum = n1s.Count() });
                    }
                }
                // The closing message sets Value to Maximum, so progress shows complete even when
                // the row count is not a multiple of 10. It is also sent for an empty table, as 0
                // of 0.
                Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 4, Active = true, Maximum = n1s.Count(), Value = n1s.Count() });

                // Sent as a plain string message, so listeners subscribed to strings can reload
                // the subject list with the new casing.
                Messenger.Default.Send<string>("REFRESH THE SUBJECTS LIST");
            }
            
        }

        /// <summary>
        /// Document events are saved through the same SaveAssertions path that is used for families
        /// and groups further down.
        /// </summary>
        private void SaveDocEvents(DocumentDataModelVM docModelVM)
        {
            SaveAssertions(docModelVM.Events);
        }

        /// <summary>
        /// Subject events go through SaveAssertions in the same way as document events.
        /// </summary>
        private void SaveSubjectEvents(SubjectDataModelVM subjModelVM)
        {
            SaveAssertions(subjModelVM.Events);
        }
        /// <summary>
        /// Deletes every sync row for this id and sync type, with one DeleteRecord call per row. If
        /// a delete fails, the loop stops, rows deleted before it stay deleted, and the error is
        /// reported.
        /// </summary>
        private void ClearSyncLinks(long fenvalixID, ESyncType syncType)
        {
            try
            {
                var syncs = this.DataSvc.GetDataAccess().GetSyncsByFenvalixID(syncType, fenvalixID);
                // The rows come back as model objects, but each delete goes to the data access
                // table by SYNCID alone.
                foreach (Fenvalix.Models.EXTERNALSYNC sync in syncs)
                {
                    this.DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.EXTERNALSYNC>(sync.SYNCID);
                }
            }
            catch (Exception ex)
            {
                // The error is logged before the flag is cleared and the dialog is shown, so it is
                // recorded even if the dialog is dismissed.
                LogUtil.LogException(ex);
                // Clearing SaveFenvalixDBTransaction lets the surrounding save see that this step
                // failed. Every catch block that touches external links does the same.
                this.SaveFenvalixDBTransaction = false;

                this.DataSvc.DialogService().ShowExceptionMessage("Database error while clearing external file links.", "Contact Fenvalix support.", ex.Message);
            }
        }
        /// <summary>
        /// Returns true when at least one sync row exists for the id and type. On a database error
        /// it reports the error and returns false, so a caller can only tell an error from "no
        /// link" through SaveFenvalixDBTransaction.
        /// </summary>
        private bool HasExternalLink(long fenvalixID, ESyncType syncType)
        {
            Fenvalix.Models.EXTERNALSYNC model;

            try
            {
                // FirstOrDefault returns null on an empty list, which falls through to return
                // false.
                model = this.DataSvc.GetDataAccess().GetSyncsByFenvalixID(syncType, fenvalixID).FirstOrDefault();
                if (model != null) return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                this.SaveFenvalixDBTransaction = false;

                this.DataSvc.DialogService().ShowExceptionMessage("Database error while checking possible external file links.", "Contact Fenvalix support.", ex.Message);
            }

            return false;
        }
        /// <summary>
        /// Works like HasExternalLink, but narrowed to links that point at the one sync file
        /// extSyncFile. It returns false both when no such link exists and after a reported error.
        /// </summary>
        private bool RecordSyncWithFile(long fenvalixID, ESyncType syncType, long extSyncFile)
        {
            try
            {
                var model = this.DataSvc.GetDataAccess().GetSyncsByIDandFile(syncType, fenvalixID, extSyncFile);
                if (model != null) return true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                this.SaveFenvalixDBTransaction = false;

                this.DataSvc.DialogService().ShowExceptionMessage("Database error while checking possible external file links.", "Contact Fenvalix support.", ex.Message);
            }
            return false;
        }
        /// <summary>
        /// Unlike the methods around it, this has no try/catch, so database errors reach the caller
        /// directly.
        /// </summary>
        private List<Fenvalix.Models.EXTERNALSYNC> GetSubjectLinks(long subjectID)
        {
            return this.DataSvc.GetDataAccess().GetSyncsByFenvalixID(ESyncType.SyncSubject, subjectID);
        }

        /// <summary>
        /// Ids of zero or below are ignored without any call. SaveExternalFile treats a negative
        /// SYNCFILEID as a file not yet inserted, so such a file has no row to delete.
        /// </summary>
        public void DeleteExternalFile(long extFileId)
        {
            try
            {
                if (extFileId > 0)
                {
                    this.DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.EXTERNALSYNCFILE>(extFileId);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                this.SaveFenvalixDBTransaction = false;

                this.DataSvc.DialogService().ShowExceptionMessage("The external file link is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        public void SaveExternalFile(EXTERNALSYNCFILEVM extFileVM)
        {
            Fenvalix.DataAccess.EXTERNALSYNCFILE syncFile;

            // Takes the insert path when SYNCFILEID is negative or V3FileID is positive. For
            // example, SYNCFILEID -1 with V3FileID 0 inserts with a null key. SYNCFILEID 5 with
            // V3FileID 12 also inserts, passing 12 as the key.
            if ((extFileVM.SYNCFILEID < 0) || (extFileVM.V3FileID > 0))
            {
                try
                {
                    // Audit fields already on the view model are kept; missing ones are filled
                    // with the current researcher and the current UTC time.
                    syncFile = new Fenvalix.DataAccess.EXTERNALSYNCFILE
                    {
                        SYNCFILEID = extFileVM.V3FileID <= 0 ? null : extFileVM.V3FileID,
                        SYNCFILEPATH = extFileVM.SYNCFILEPATH ?? string.Empty,
                        SYNCFILETYPE = extFileVM.SYNCFILETYPE,
                        CREATEDBYID = extFileVM.CREATEDBYID ?? this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = extFileVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = extFileVM.UPDATEDBYID ?? this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = extFileVM.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()
                    };
                    // The id returned by the insert is written back, so a later save of the same
                    // view model takes the update path. The dates are copied back so the view
                    // model shows the values that were stored.
                    extFileVM.SYNCFILEID = this.DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.EXTERNALSYNCFILE>(syncFile);
                    extFileVM.CREATEDDATE = syncFile.CREATEDDATE;
                    extFileVM.UPDATEDDATE = syncFile.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.SaveFenvalixDBTransaction = false;

                    this.DataSvc.DialogService().ShowExceptionMessage("The new external file link could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
            else if (extFileVM.IsChanged)
            {
                // An existing file whose IsChanged flag is false causes no database call at all.
                try
                {
                    // The creation fields are passed through as they stand. The update fields are
                    // always stamped with the current researcher and the current UTC time.
                    syncFile = new Fenvalix.DataAccess.EXTERNALSYNCFILE
                    {
                        SYNCFILEID = extFileVM.SYNCFILEID,
                        SYNCFILEPATH = extFileVM.SYNCFILEPATH ?? string.Empty,
                        SYNCFILETYPE = extFileVM.SYNCFILETYPE,
                        CREATEDBYID = extFileVM.CREATEDBYID,
                        CREATEDDATE = extFileVM.CREATEDDATE,
                        UPDATEDBYID = this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    this.DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.EXTERNALSYNCFILE>(syncFile);
                    extFileVM.UPDATEDDATE = syncFile.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.SaveFenvalixDBTransaction = false;

                    this.DataSvc.DialogService().ShowExceptionMessage("The modified external file link is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }


        /// <summary>
        /// Builds the link in memory only; nothing is written to the database. SYNCID -1 marks it
        /// as new, so SaveSyncLink will insert it. Its string fields start empty rather than null,
        /// and the default syncFileID of -1 ties it to no stored file.
        /// </summary>
        public Fenvalix.Models.EXTERNALSYNC NewExternalLink(long syncFileID = -1)
        {
            Fenvalix.Models.EXTERNALSYNC sync = new Fenvalix.Models.EXTERNALSYNC
            {
                SYNCID = -1,
                SYNCFILEID = syncFileID,
                SYNCUNIQUEID = "",
                SYNCID1 = "",
                SYNCID2 = "",
                SYNCID3 = "",
                SYNCID4 = "",
                UIDLIST = "",
                CLOOZID = 0,
                CLOOZRECTYPE = 0,
                ExternalFileType = "",
                CREATEDBYID = this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };

            return sync;
        }

        /// <summary>
        /// Deletes by id without checking the value. A failure is logged, clears
        /// SaveFenvalixDBTransaction and shows a dialog.
        /// </summary>
        public void DeleteExternalLink(long synclinkId)
        {
            try
            {
                this.DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.EXTERNALSYNC>(synclinkId);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                this.SaveFenvalixDBTransaction = false;

                this.DataSvc.DialogService().ShowExceptionMessage("The external link being deleted is missing from the database.", "Contact Fenvalix support.", ex.Message);
            }
        }

        public void SaveSyncLink(EXTERNALSYNCVM syncLinkVM)
        {
            Fenvalix.DataAccess.EXTERNALSYNC model;

            // Only a negative SYNCID counts as new, as with the -1 from NewExternalLink. A SYNCID
            // of 0 with IsChanged set takes the update path.
            if (syncLinkVM.SYNCID < 0)
            {
                try
                {
                    // Null id strings and a null UIDLIST are stored as empty strings, the same as
                    // the defaults NewExternalLink sets.
                    model = new Fenvalix.DataAccess.EXTERNALSYNC
                    {
                        SYNCFILEID = syncLinkVM.SYNCFILEID,
                        SYNCUNIQUEID = syncLinkVM.SYNCUNIQUEID,
                        SYNCID1 = syncLinkVM.SYNCID1 ?? "",
                        SYNCID2 = syncLinkVM.SYNCID2 ?? "",
                        SYNCID3 = syncLinkVM.SYNCID3 ?? "",
                        SYNCID4 = syncLinkVM.SYNCID4 ?? "",
                        UIDLIST = syncLinkVM.UIDLIST ?? "",
                        CLOOZID = syncLinkVM.CLOOZID,
                        CLOOZRECTYPE = syncLinkVM.CLOOZRECTYPE,
                        CREATEDBYID = syncLinkVM.CREATEDBYID ?? this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = syncLinkVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = syncLinkVM.UPDATEDBYID ?? this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = syncLinkVM.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()
                    };
                    // The insert returns the new key, which is written back so the next save of
                    // this view model updates the row instead of adding a second one.
                    syncLinkVM.SYNCID = this.DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.EXTERNALSYNC>(model);
                    syncLinkVM.CREATEDDATE = model.CREATEDDATE;
                    syncLinkVM.UPDATEDDATE = model.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.SaveFenvalixDBTransaction = false;

                    this.DataSvc.DialogService().ShowExceptionMessage("The new external link could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
            else if (syncLinkVM.IsChanged)
            {
                try
                {
                    // Unlike the file update above, missing creation fields are filled with the
                    // current researcher and time. The update fields are always restamped.
                    model = new Fenvalix.DataAccess.EXTERNALSYNC
                    {
                        SYNCID = syncLinkVM.SYNCID,
                        SYNCFILEID = syncLinkVM.SYNCFILEID,
                        SYNCUNIQUEID = syncLinkVM.SYNCUNIQUEID,
                        SYNCID1 = syncLinkVM.SYNCID1 ?? "",
                        SYNCID2 = syncLinkVM.SYNCID2 ?? "",
                        SYNCID3 = syncLinkVM.SYNCID3 ?? "",
                        SYNCID4 = syncLinkVM.SYNCID4 ?? "",
                        UIDLIST = syncLinkVM.UIDLIST ?? "",
                        CLOOZID = syncLinkVM.CLOOZID,
                        CLOOZRECTYPE = syncLinkVM.CLOOZRECTYPE,
                        CREATEDBYID = syncLinkVM.CREATEDBYID ?? this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        CREATEDDATE = syncLinkVM.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
                        UPDATEDBYID = this.DataSvc.GetCurrentResearcher().RESEARCHERID,
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    this.DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.EXTERNALSYNC>(model);
                    syncLinkVM.UPDATEDDATE = model.UPDATEDDATE ?? DateTime.Now.ToUniversalTime();

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.SaveFenvalixDBTransaction = false;

                    this.DataSvc.DialogService().ShowExceptionMessage("The modified external link is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        private void FillDocFamilies(DocumentDataModel docModel)
        {
            FillAssertionTarget(EAssertionSubjType.Family, docModel);
        }

        /// <summary>
        /// FillAssertionTarget loads the family assertions, passing bConclusionsOnly through. Each
        /// family then gets its source document's media links, the names of the researchers who
        /// created and updated it, and the document's date and type.
        /// </summary>
        private void FillSubjectFamilies(SubjectDataModel subModel, bool bConclusionsOnly)
        {
            FillAssertionTarget(EAssertionSubjType.Family, subModel, bConclusionsOnly);

            if (subModel != null)
            {
                foreach (AssertedTargetModel atModel in subModel.Families)
                {                    
                    // A null DOCUMENTID is looked up as document 0.
                    atModel.MediaLinks = GetMediaLinks(atModel.DOCUMENTID ?? 0, EMediaOwnerType.DOCUMENT);
                    atModel.CreatedBy = this.GetResearcher(atModel.CREATEDBYID).NAME;
                    atModel.UpdatedBy = this.GetResearcher(atModel.UPDATEDBYID).NAME;

                    // A family whose document is not among this subject's documents is marked
                    // obsolete and gets no date or type.
                    SubjectDocDataModel sdm = FindSubjectDoc(subModel, atModel.DOCUMENTID ?? 0);
                    if (sdm != null)
                    {
                        // The short YEAR value is preferred, and the full DocumentDate is used
                        // only when YEAR is null or empty.
                        atModel.DocumentDate = sdm.YEAR;
                        if (string.IsNullOrEmpty(atModel.DocumentDate)) atModel.DocumentDate = sdm.DocumentDate;
                        atModel.DocumentType = sdm.TEMPLATETITLE;
                    }
                    else
                    {
                        atModel.IsObsolete = true;
                    }
                }
            }
        }

        private void SaveDocFamilies(DocumentDataModelVM docModelVM)
        {
            SaveAssertions(docModelVM.Families);
        }

        private void SaveSubjectFamilies(SubjectDataModelVM subjModelVM)
        {
            SaveAssertions(subjModelVM.Families);
        }

        /// <summary>
        /// Only ItemID is reset to -1; every other field of the family is left as it is.
        /// </summary>
        private void ScrubFamilies(AssertedTargetModel atm)
        {
            atm.ItemID = -1;
        }

        private void FillDocGroups(DocumentDataModel docModel)
        {
            FillAssertionTarget(EAssertionSubjType.Group, docModel);
        }
        /// <summary>
        /// Groups get only the researcher names; they get no media links and no document details,
        /// unlike families.
        /// </summary>
        private void FillSubjectGroups(SubjectDataModel subModel, bool bConclusionsOnly)
        {
            FillAssertionTarget(EAssertionSubjType.Group, subModel, bConclusionsOnly);

            if (subModel != null)
            {
                foreach (AssertedTargetModel atModel in subModel.Groups)
                {
                    atModel.CreatedBy = this.GetResearcher(atModel.CREATEDBYID).NAME;
                    atModel.UpdatedBy = this.GetResearcher(atModel.UPDATEDBYID).NAME;
                }
            }
        }
        private void SaveDocGroups(DocumentDataModelVM docModelVM)
        {
            SaveAssertions(docModelVM.Groups);
        }

        private void SaveSubjectGroups(SubjectDataModelVM subjModelVM)
        {
            SaveAssertions(subjModelVM.Groups);
        }

        /// <summary>
        /// Always returns an object and never null. A LISTVALUEID of 0 means no valid id, no row
        /// found, or a reported error. For example, GetListValue(0) returns id 0, an empty VALUE
        /// and INFOTYPECODE 0 without any database call.
        /// </summary>
        public Fenvalix.Models.LISTVALUELOOKUP GetListValue(long listValueID)
        {
            Fenvalix.Models.LISTVALUELOOKUP lvl = new Fenvalix.Models.LISTVALUELOOKUP
            {
                LISTVALUEID = 0,
                VALUE = "",
                INFOTYPECODE = 0 // default is 0 for describer.  Access default for new.
            };

            if (listValueID > 0)  // if there is a valid listvalue.
            {
                try
                {
                    Fenvalix.DataAccess.LISTVALUELOOKUP record = DataSvc.GetDataAccess().GetRecord<Fenvalix.DataAccess.LISTVALUELOOKUP>(listValueID);
                    // When no row is found, the defaults are returned unchanged.
                    if (record != null)
                    { 
                        lvl.LISTVALUEID = record.LISTVALUEID ?? 0;
                        lvl.VALUE = record.VALUE;
                        lvl.INFOTYPECODE = record.INFOTYPECODE;
                    }
                } 
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected list value is missing from the database", "Contact Fenvalix support.", ex.Message);
                    // After an error the id is forced back to 0, so callers see the same result as
                    // for a row that was not found.
                    lvl.LISTVALUEID = 0;
                }
            }

            return lvl;
        }

        /// <summary>
        /// An id of 0 means a new value, which goes to InsertListValue on the underlying Model so
        /// the new id lands there. Any other id, negative ones included, is updated only when
        /// IsChanged is set.
        /// </summary>
        public void SaveListValueModel(LISTVALUELOOKUPVM model)
        {
            if (model.LISTVALUEID == 0) // new list value
            {
                InsertListValue(model.Model);
            }
            else  if (model.IsChanged)
            {
                try
                {
                    Fenvalix.DataAccess.LISTVALUELOOKUP lvl = new Fenvalix.DataAccess.LISTVALUELOOKUP
                    {
                        LISTVALUEID = model.LISTVALUEID,
                        VALUE = model.VALUE,
                        INFOTYPECODE = model.INFOTYPECODE,
                    };

                    DataSvc.GetDataAccess().UpdateRecord(lvl);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.DataSvc.DialogService().ShowExceptionMessage("The modified listvalue is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Deletes by id without checking the value. A failure is logged and shown, but
        /// SaveFenvalixDBTransaction is left unchanged.
        /// </summary>
        public void DeleteListValue(long listvalueID)
        {
            { 
                try 
                { 
                    DataSvc.GetDataAccess().DeleteRecord<Fenvalix.DataAccess.LISTVALUELOOKUP>(listvalueID);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The listvalue is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }

        /// <summary>
        /// Always inserts and never looks for an existing equal value, unlike SaveListValue and
        /// UpdateListValue. It returns the new id, which is also written onto the model. On failure
        /// it returns null and leaves the model's id unchanged.
        /// </summary>
        public long? InsertListValue(Fenvalix.Models.LISTVALUELOOKUP model)
        {
            try 
            {
                Fenvalix.DataAccess.LISTVALUELOOKUP lvl = new Fenvalix.DataAccess.LISTVALUELOOKUP
                {
                    VALUE = model.VALUE,
                    INFOTYPECODE = model.INFOTYPECODE,  // Default in model is 0, Describer, not -1 (not selected)
                };

                model.LISTVALUEID = DataSvc.GetDataAccess().InsertRecord(lvl);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                this.DataSvc.DialogService().ShowExceptionMessage("The new list value could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                return null;
            }

            return model.LISTVALUEID;
        }

        /// <summary>
        /// Finds or inserts a value by its exact text and info type code. For example, "Smith" with
        /// code 3 that is already stored as id 42 returns 42. If it is not stored, it is inserted
        /// and the new id is returned. A null or empty string returns null without any database
        /// call.
        /// </summary>
        public long? SaveListValue(string listvalue, long infotypecode)
        {
            Fenvalix.DataAccess.LISTVALUELOOKUP record;
            long? result;

            try
            {
                if (string.IsNullOrEmpty(listvalue)) return null;

                record = DataSvc.GetDataAccess().GetListValueByValueandTypeCode(listvalue, infotypecode);

                result = null;

                if ( (record == null) && (!string.IsNullOrEmpty(listvalue)) ) // exactly (case sensitive) equal is not found, so insert as a new list value.
                {
                    Fenvalix.Models.LISTVALUELOOKUP lvl = new Fenvalix.Models.LISTVALUELOOKUP
                    {
                        VALUE = listvalue,
                        INFOTYPECODE = infotypecode
                    };
                    // InsertListValue reports its own errors and returns null, so a failed insert
                    // gives null here without a second dialog.
                    result = InsertListValue(lvl);
                }
                else
                {
                    result = record.LISTVALUEID;
                }

            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("A List Value could not be added to the database", "Contact Fenvalix support.", ex.Message);
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Has the same find-or-insert rule as SaveListValue, but it writes the result onto the
        /// model instead of returning it. When the database is not ready, it only logs an
        /// information entry and changes nothing.
        /// </summary>
        public void UpdateListValue(Fenvalix.Models.LISTVALUELOOKUP model)
        {
            if (!DataSvc.FenvalixDBReady())
            {
                LogUtil.Log("DataService.ListValuesData.UpdateListValue: Database context not setup.  Data not updated.", ELogPriority.Information);
                return;
            }

            // A null INFOTYPECODE is looked up as 0. On a match the model takes the stored id and
            // the stored type code, so no duplicate row is added.
            if (model.LISTVALUEID == 0) // new list values models will have this empty
            {
                try
                {
                    Fenvalix.DataAccess.LISTVALUELOOKUP record = DataSvc.GetDataAccess().GetListValueByValueandTypeCode(model.VALUE, model.INFOTYPECODE ?? 0);
                    if (record != null) // exactly (case sensitive) equal
                    {
                        model.LISTVALUEID = record.LISTVALUEID ?? 0;
                        model.INFOTYPECODE = record.INFOTYPECODE;
                    }
                    else 
                    {
                        Fenvalix.DataAccess.LISTVALUELOOKUP lvl = new Fenvalix.DataAccess.LISTVALUELOOKUP
                        {
                            VALUE = model.VALUE,
                            INFOTYPECODE = model.INFOTYPECODE,  // Default in model is 0, Describer, not -1 (not selected)
                        };
                        
                        model.LISTVALUEID = DataSvc.GetDataAccess().InsertRecord(lvl);
                    } 
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.DataSvc.DialogService().ShowExceptionMessage("The new listvalue could not be added to the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
            else
            {
                // Any nonzero id is written back unconditionally; this method does not check an
                // IsChanged flag.
                try
                {
                    Fenvalix.DataAccess.LISTVALUELOOKUP lvl = new Fenvalix.DataAccess.LISTVALUELOOKUP
                    {
                        LISTVALUEID = model.LISTVALUEID,
                        VALUE = model.VALUE,
                        INFOTYPECODE = model.INFOTYPECODE,
                    };

                    DataSvc.GetDataAccess().UpdateRecord(lvl);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    this.DataSvc.DialogService().ShowExceptionMessage("The modified listvalue is missing from the database.", "Contact Fenvalix support.", ex.Message);
                }
            }
        }


        /// <summary>
        /// Each overload stores the links of one owner kind on its matching property, keyed by that
        /// owner's id.
        /// </summary>
        private void FillMediaLinks(DocumentDataModel docModel)
        {
            docModel.MediaLinks = GetMediaLinks(docModel.DocumentID, EMediaOwnerType.DOCUMENT);
        }
        private void FillMediaLinks(SOURCE srcModel)
        {
            srcModel.SourceMediaLinks = GetMediaLinks(srcModel.SOURCEID, EMediaOwnerType.SOURCE);
        }
        private void FillMediaLinks(REPOSITORY reposModel)
        {
            reposModel.ReposMediaLinks = GetMediaLinks(reposModel.REPOSITORYID, EMediaOwnerType.REPOSITORY);
        }

        /// <summary>
        /// SEQUENCENO is renumbered from 0 in the order the links are returned, replacing whatever
        /// numbers were stored. For example, three links get 0, 1 and 2.
        /// </summary>
        private List<MediaLinkModel> GetMediaLinks(long attachID, EMediaOwnerType attachType)
        {
            var results =  DataSvc.GetDataAccess().GetMediaLinks(attachID, attachType);

            long count = 0; 
            // set SEQUENCENO - to fill in the model for DocSubject, since any inserting only works in one table
            foreach (MediaLinkModel m in results)
            {
                m.MediaLink.SEQUENCENO = count;
                count += 1;
            }

            return results;
        }
    }
}
