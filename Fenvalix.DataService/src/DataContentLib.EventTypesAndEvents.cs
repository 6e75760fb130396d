/*
 * Moves captured source content from one source view model to another, and reads, writes and
 * enriches event type and subject event data. TransferSourceContent copies the header fields and
 * passes the first content record of each source to TransferSourceContentData. That method pushes
 * each non-reference field value into the new source's content through AddValueToSourceContentData
 * and collects any value it could not place as text, which ends up ahead of the old bulk capture.
 * The event type methods map between DataAccess EVENTTYPELOOKUP rows, whose flags are stored as
 * 0/1 numbers, and Models EVENTTYPELOOKUP objects, whose bool flags and ID of 0 mark a record not
 * yet saved. SaveEventTypes replays a change-tracked collection as deletes, then inserts, then
 * updates, and FillSubjectEvents adds media, researcher and document details to a subject's
 * events. ReformatEventDates rewrites stored date strings through DateField and reports its
 * progress with Messenger messages.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {


        //---------------------------------------------------------
        // Get the source content text values for a portion of the source content fields

        private string TransferSourceContentData(dynamic prevData, List<SOURCEFIELDCONTENTVM> prevContentRecs, dynamic newData, ChangeTrackingCollection<SOURCEFIELDCONTENTVM> newContentRecs)
        {

            // Gathers one line for each field value that could not be added to the new content; an
            // empty result means every value was placed or skipped.
            string transferNotes = "";
            // Read from the first record of newContentRecs, not prevContentRecs. It stays -1 only
            // when the new source has no content records; a record with a null SOURCEID gives 0
            // instead.
            long prevSourceID = -1;
            if (newContentRecs.Count > 0)
            {
                prevSourceID = newContentRecs[0].SOURCEID.GetValueOrDefault();
            }

            // INPUT FIELDS
            foreach (SOURCEFIELDCONTENTVM rec in prevContentRecs)
            {
                // IF the rec is not a reference AND there is a FIELFIELDDESCRIPTOR
                // THEN try adding to the source content records

                if (rec.INFOTYPECODE != Constants.SOURCE_ID_INFOTYPECODE
                    && rec.FIELDDESCCODE != null)
                {

                    // Use the code to get the field value in the current instance of the prevData
                    long infoTypeCode = rec.INFOTYPECODE;
                    // Never null here, because the filter above only lets records with a
                    // FIELDDESCCODE through.
                    long? fieldDescCode = rec.FIELDDESCCODE;
                    // prevData is indexed by the descriptor code as a string and resolved at
                    // runtime; for example code 42 reads prevData["42"].
                    object inValue = prevData[fieldDescCode.ToString()];

                    // Stays empty for a null value, so null fields are skipped without a note.
                    string strInValue = "";
                    if (inValue != null)
                    {
                        // Convert to text if necessary
                        strInValue = ObjectToText(inValue, rec.VALUETYPE);
                        // A value that converts to empty text is also skipped.
                        if (!string.IsNullOrEmpty(strInValue))
                        {
                            // Save the infotype as the field desc code because that is what we use in source window to match source content fields
                            long newFieldID = rec.FIELDID;
                            // When the new source has no content records, -1 is passed in place of
                            // the previous record's FIELDID.
                            if (prevSourceID == -1)     // Previous source was a new source
                            {
                                newFieldID = -1;
                            }
                            // A false return means the value could not be placed, so it is kept as
                            // a note in the bulk capture text instead of being lost.
                            if (!AddValueToSourceContentData(newFieldID, strInValue, infoTypeCode, newContentRecs, newData))
                            {
                                // The newline goes only between entries, so the notes have no
                                // leading or trailing line break.
                                if (!string.IsNullOrEmpty(transferNotes))
                                {
                                    transferNotes += Environment.NewLine;
                                }
                                // The descriptor is read only to get its label for the note; if
                                // none is found the label stays empty and the note reads "Previous
                                // :   value".
                                Fenvalix.DataAccess.SOURCEFIELDDESCRIPTOR desc = DataSvc.GetDataAccess().GetSrcFieldDescriptorByCode((long)fieldDescCode);
                                string fieldDesc = "";
                                {
                                    if (desc != null)
                                        fieldDesc = desc.EDITFORMLABEL;
                                }
                                // For example, label "Title" and value "Smith" give "Previous
                                // Title:   Smith".
                                transferNotes += string.Format("Previous {0}:   {1}", fieldDesc, strInValue);
                            }
                        }
                    }
                }
            }

            return transferNotes;
        }

        //---------------------------------------------------------
        // Transfer the source content of one source to the source content of another source

        internal void TransferSourceContent(SOURCEVM prevSource, SOURCEVM newSource)
        {
            try
            {
                // Transfer bulk capture text to the new source content
                dynamic prev = prevSource.SourceContent.Records[0];
                // Only the first content record of each source takes part. Both are dynamic so the
                // lookup by code string is resolved at runtime.
                dynamic newSrc = newSource.SourceContent.Records[0];

                // The previous records are copied to a List, while the new source's own collection
                // is passed so that added values land directly in it.
                string transferNotes = TransferSourceContentData(prev, prevSource.SourceContentRecs.ToList(), newSrc, newSource.SourceContentRecs);

                //transfer the notes
                if (!string.IsNullOrEmpty(transferNotes))
                {
                    // Separates the transfer notes from the previous bulk capture text that
                    // follows.
                    transferNotes += Environment.NewLine;
                }

                if (!string.IsNullOrEmpty(prevSource.BULKCAPTURE))
                {
                    transferNotes += prevSource.BULKCAPTURE;
                }

                // Overwrites the new source's bulk capture rather than appending to it. Notes
                // "Previous Title:   Smith" and old capture "abc" give the notes, a newline, then
                // "abc"; when both are empty the result is empty.
                newSource.BULKCAPTURE = transferNotes;

                // Transfer the rest of the fields

                newSource.DETAILOVERRIDE = prevSource.DETAILOVERRIDE;

                // These assignments copy the previous values as they are, replacing whatever the
                // new source held, including with empty or null values.
                newSource.URL = prevSource.URL;
                newSource.QUICKURL = prevSource.QUICKURL;

                newSource.REMARKS = prevSource.REMARKS;
                newSource.SOURCELABEL = prevSource.SOURCELABEL;

                newSource.ALTERNATEID = prevSource.ALTERNATEID;
                newSource.SOURCETITLE = prevSource.SOURCETITLE;
                newSource.SOURCEAUTHORID = prevSource.SOURCEAUTHORID;

                newSource.PUBLISHERID = prevSource.PUBLISHERID;
                newSource.WEBSITEOWNERID = prevSource.WEBSITEOWNERID;
                newSource.ARTICLETITLE = prevSource.ARTICLETITLE;

                newSource.COLLECTIONNAME = prevSource.COLLECTIONNAME;
                newSource.SOURCELOCATION = prevSource.SOURCELOCATION;
                newSource.MEDIATYPEID = prevSource.MEDIATYPEID;
            }
            catch (Exception ex)
            {
                // A failure is logged and shown but not rethrown; fields already assigned before
                // it stay changed on newSource.
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Unable transfer the source content to the new source.", "Contact Fenvalix support.", ex.Message, true, null);
            }
        }

        //
        //**************************** Event Types

        public Fenvalix.Models.EVENTTYPELOOKUP GetEventType(long eventTypeCode)
        {
            // Default for a new event type: a fresh code from UniqueID, ID 0 to mark it unsaved,
            // and NUMPRINCIPALS 99.
            Fenvalix.Models.EVENTTYPELOOKUP model = new Fenvalix.Models.EVENTTYPELOOKUP()
            {
                ID = 0,
                EVENTTYPECODE = UniqueID.NewID(),
                EVENTTYPENAME = "",
                NUMPRINCIPALS = 99,
                HIDDEN = false,
                USERDEFINED = false
            };
            DateTime updatedDate = DateTime.Now;
            // The timestamp is kept in UTC, matching the other writes in this file.
            model.UPDATEDDATE = updatedDate.ToUniversalTime();

            // Codes of 0 or less return the fresh default model without touching the database.
            if (eventTypeCode > 0)
            {
                try
                {
                    Fenvalix.DataAccess.EVENTTYPELOOKUP et = DataSvc.GetDataAccess().GetEventTypeByCode(eventTypeCode);
                    if (et == null)
                    {
                        // A positive code with no matching row returns null, unlike the default
                        // model returned for codes of 0 or less.
                        return null;
                    }

                    model.ID = et.ID.GetValueOrDefault();
                    model.EVENTTYPECODE = et.EVENTTYPECODE;
                    model.EVENTTYPENAME = et.EVENTTYPENAME;
                    model.NUMPRINCIPALS = et.NUMPRINCIPALS;
                    // The database keeps flags as numbers; only 1 maps to true, so any other value
                    // reads as false.
                    model.HIDDEN = (et.HIDDEN == 1);
                    model.USERDEFINED = (et.USERDEFINED == 1);
                    model.UPDATEDDATE = et.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("Selected event type is missing from the database", "Contact Fenvalix support.", ex.Message, true, null);
                    // On an exception the partly filled model is still returned, with
                    // EVENTTYPECODE set to 0 so the failure shows in the code.
                    model.EVENTTYPECODE = 0;
                }
            }
            return model;
        }

        //---------------------------------------------------------
        // Save an Event Type given just the EVENT TYPE NAME
        // returns the saved Event Type code

        internal long? SaveEventTypeByName(string eventTypeName)
        {
            // Returns the code of an existing type with this name, or inserts a new user-defined
            // type and returns its new code. Returns null when the name is empty and unmatched, or
            // when the insert or lookup fails.
            try
            {
                Fenvalix.DataAccess.EVENTTYPELOOKUP et = DataSvc.GetDataAccess().GetEventTypeByName(eventTypeName);
                long? retCode = null;
                // The lookup runs even for an empty name; only a non-empty name with no match
                // leads to an insert.
                if (et == null && !string.IsNullOrEmpty(eventTypeName))
                {
                    try
                    {
                        Fenvalix.DataAccess.EVENTTYPELOOKUP newEventType = new Fenvalix.DataAccess.EVENTTYPELOOKUP()
                        {
                            EVENTTYPECODE = UniqueID.NewID(),
                            EVENTTYPENAME = eventTypeName,
                            NUMPRINCIPALS = 99,
                            HIDDEN = 0,
                            USERDEFINED = 1,
                            UPDATEDDATE = DateTime.Now.ToUniversalTime()
                        };

                        DataSvc.GetDataAccess().InsertRecord(newEventType);
                        // The returned code is the one generated above, not the value InsertRecord
                        // returns.
                        retCode = newEventType.EVENTTYPECODE;
                    }
                    catch (Exception ex)
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage("The new event type could not be added to the database.", "Contact Fenvalix support.", ex.Message, true, null);
                    }
                }
                else if (et != null)
                {
                    retCode = et.EVENTTYPECODE;
                }
                return retCode;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("Event type name could not be added to the database", "Contact Fenvalix support.", ex.Message, true, null);
                // This outer catch covers a failing name lookup; inner insert failures are handled
                // separately and also yield null.
                return null;
            }
        }

        public void SaveEventType(Fenvalix.Models.EVENTTYPELOOKUP model)
        {
            // An unsaved model is first matched by name, so saving a new type whose name already
            // exists becomes an update of that row, using its ID and code, instead of a second
            // insert.
            if (model.ID == 0)
            {
                Fenvalix.DataAccess.EVENTTYPELOOKUP et = DataSvc.GetDataAccess().GetEventTypeByName(model.EVENTTYPENAME);
                if (et != null)
                {
                    model.ID = et.ID.GetValueOrDefault();
                    model.EVENTTYPECODE = et.EVENTTYPECODE;
                }
            }

            // Still 0 only when no row with this name was found.
            if (model.ID == 0)
            {
                try
                {
                    Fenvalix.DataAccess.EVENTTYPELOOKUP newEventType = new Fenvalix.DataAccess.EVENTTYPELOOKUP()
                    {
                        EVENTTYPECODE = model.EVENTTYPECODE,
                        EVENTTYPENAME = model.EVENTTYPENAME,
                        NUMPRINCIPALS = model.NUMPRINCIPALS,
                        HIDDEN = (short)(model.HIDDEN ? 1 : 0),
                        USERDEFINED = (short)(model.USERDEFINED ? 1 : 0),
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                    // The value InsertRecord returns is stored as the model's ID, so a later save
                    // of the same model takes the update path.
                    model.ID = DataSvc.GetDataAccess().InsertRecord(newEventType);
                    LogUtil.Log(string.Format("Saving New Event Type: {0}  {1}", model.EVENTTYPECODE.ToString(), model.EVENTTYPENAME));
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The new event type could not be added to the database.", "Contact Fenvalix support.", ex.Message, true, null);
                }
            }
            else
            {
                try
                {
                    // The update writes the model's own UPDATEDDATE rather than a new time;
                    // SaveEventTypes sets that date before calling here.
                    Fenvalix.DataAccess.EVENTTYPELOOKUP et = new Fenvalix.DataAccess.EVENTTYPELOOKUP()
                    {
                        ID = model.ID,
                        EVENTTYPECODE = model.EVENTTYPECODE,
                        EVENTTYPENAME = model.EVENTTYPENAME,
                        NUMPRINCIPALS = model.NUMPRINCIPALS,
                        HIDDEN = (short)(model.HIDDEN ? 1 : 0),
                        USERDEFINED = (short)(model.USERDEFINED ? 1 : 0),
                        UPDATEDDATE = model.UPDATEDDATE
                    };

                    DataSvc.GetDataAccess().UpdateRecord(et);

                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage("The modified event type is missing from the database.", "Contact Fenvalix support.", ex.Message, true, null);
                }
            }
        }

        /// <summary>
        /// Codes of 0 or less are ignored, so an unsaved default model is never sent for deletion.
        /// </summary>
        public void DeleteEventType(long eventTypeCode)
        {
            try
            {
                if (eventTypeCode > 0)
                {
                    DataSvc.GetDataAccess().DeleteEventTypeByCode(eventTypeCode);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage("The Event Type is missing from the database.", "Contact Fenvalix support.", ex.Message, true, null);
            }
        }
        public EventTypesModelVM GetEventTypes()
        {
            List<Fenvalix.Models.EVENTTYPELOOKUP> eventTypes = new List<Fenvalix.Models.EVENTTYPELOOKUP>();

            // Rows are sorted by EVENTTYPENAME before mapping, so the list arrives in alphabetical
            // order.
            var dbEventTypes = DataSvc.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.EVENTTYPELOOKUP>().OrderBy(t => t.EVENTTYPENAME);
            if (dbEventTypes != null)
            {
                foreach (Fenvalix.DataAccess.EVENTTYPELOOKUP et in dbEventTypes)
                {
                    Fenvalix.Models.EVENTTYPELOOKUP model = new Fenvalix.Models.EVENTTYPELOOKUP()
                    {
                        ID = et.ID.GetValueOrDefault(),
                        EVENTTYPECODE = et.EVENTTYPECODE,
                        EVENTTYPENAME = et.EVENTTYPENAME,
                        NUMPRINCIPALS = et.NUMPRINCIPALS,
                        USERDEFINED = (et.USERDEFINED == 1),
                        HIDDEN = (et.HIDDEN == 1),
                        UPDATEDDATE = et.UPDATEDDATE
                    };
                    eventTypes.Add(model);
                }
            }
            // The plain list is wrapped in a model and then in its view model for the caller.
            return new EventTypesModelVM(new EventTypesModel() { EventTypes = eventTypes });
        }

        public void SaveEventTypes(EventTypesModelVM EventTypesModel)
        {
            // Nothing is written unless the collection reports changes.
            if (EventTypesModel.EventTypes.IsChanged)
            {
                // Remove all the changed ones
                foreach (EVENTTYPELOOKUPVM et in EventTypesModel.EventTypes.RemovedItems)
                {
                    // Removals run first, then additions, then modifications, each through
                    // DeleteEventType or SaveEventType.
                    DeleteEventType(et.Model.EVENTTYPECODE);
                }
                // Save all the added ones
                foreach (EVENTTYPELOOKUPVM et in EventTypesModel.EventTypes.AddedItems)
                {
                    // Set on the view model before saving. The insert path in SaveEventType stamps
                    // its own time, while the update path writes this value.
                    et.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    SaveEventType(et.Model);
                }
                // Update the  modified ones
                foreach (EVENTTYPELOOKUPVM et in EventTypesModel.EventTypes.ModifiedItems)
                {
                    et.UPDATEDDATE = DateTime.Now.ToUniversalTime();
                    SaveEventType(et.Model);
                }
            }
            // Runs whether or not IsChanged was true, and only after all three passes.
            EventTypesModel.AcceptChanges();
        }

        private void FillDocEvents(DocumentDataModel docModel)
        {
            // The document variant only fills the SUBJECT assertion targets and adds no further
            // details.
            FillAssertionTarget(EAssertionSubjType.SUBJECT, docModel);
        }

        /// <summary>
        /// Searches the subject's document lists in a fixed order and returns the first match by
        /// DOCUMENTID, so an ID found in several lists resolves to the earliest list.
        /// </summary>
        private SubjectDocDataModel FindSubjectDoc(SubjectDataModel subModel, long docID)
        {
            if (subModel != null)
            {
                foreach (var dm in subModel.CensusDocuments)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.Directories)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.CivilRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.GenericRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.CommunicationRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.ReligiousRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.LandRecords)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.NewsRecords)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.BusinessRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.HistoricalRecs)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.OtherRecords)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
                foreach (var dm in subModel.ImageDocuments)
                {
                    if (dm.DOCUMENTID == docID)
                    {
                        return dm;
                    }
                }
            }
            // Also reached when subModel is null.
            return null;
        }

        private void FillSubjectEvents(SubjectDataModel subModel, bool bConclusionsOnly)
        {
            // Get all the Assertions where the Subject Type is Subject and fill in the event fields
            FillAssertionTarget(EAssertionSubjType.SUBJECT, subModel, bConclusionsOnly);

            // A null subModel is still passed to FillAssertionTarget above; only the enrichment
            // here is skipped.
            if (subModel != null)
            {
                foreach (AssertedTargetModel aam in subModel.Events)
                {
                    // A null DOCUMENTID becomes 0 here and in the lookup below.
                    aam.MediaLinks = GetMediaLinks(aam.DOCUMENTID.GetValueOrDefault(), EMediaOwnerType.DOCUMENT);
                    // The researcher's NAME is read directly from the result of GetResearcher.
                    aam.CreatedBy = GetResearcher(aam.CREATEDBYID).NAME;
                    aam.UpdatedBy = GetResearcher(aam.UPDATEDBYID).NAME;
                    SubjectDocDataModel subDoc = FindSubjectDoc(subModel, aam.DOCUMENTID.GetValueOrDefault());
                    if (subDoc != null)
                    {
                        // YEAR is preferred, and DocumentDate is used when YEAR is empty.
                        aam.DocumentDate = subDoc.YEAR;
                        if (string.IsNullOrEmpty(aam.DocumentDate))
                        {
                            aam.DocumentDate = subDoc.DocumentDate;
                        }
                        // The document type shown for the event is the template title of its
                        // document.
                        aam.DocumentType = subDoc.TEMPLATETITLE;
                    }
                    else
                    {
                        // An event whose document is in none of the subject's lists is marked
                        // obsolete, and its date and type stay unset.
                        aam.IsObsolete = true;
                    }
                }
            }
        }

        /// <summary>
        /// subjectVitals chooses one table per call: true rewrites SUBJECT EVENT1DATE to EVENT3DATE
        /// with progress on CheckboxSeq 1; false rewrites EVENT.DATE with progress on CheckboxSeq
        /// 2.
        /// </summary>
        public void ReformatEventDates(bool subjectVitals, IConfigService configSvc, IFenvalixDialogService dialogSvc)
        {
            // We need to reformat all the event dates in the freeform fields of the Subject and Event tables

            if (subjectVitals)
            {
                IEnumerable<Fenvalix.DataAccess.SUBJECT> subjs = GetDataAccess().GetAllRecords<Fenvalix.DataAccess.SUBJECT>();
                if (subjs != null)
                {
                    // The first progress message starts at 0 with the record count as its maximum.
                    Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 1, Active = true, Value = 0, Maximum = subjs.Count() });
                    long s = 0;
                    foreach (Fenvalix.DataAccess.SUBJECT subj in subjs)
                    {
                        bool dirty = false;
                        // Each date is parsed by DateField, and its StoredFormat replaces the text
                        // only when it is non-empty and differs in a case-sensitive comparison; an
                        // empty result leaves the original text.
                        if (!(string.IsNullOrEmpty(subj.EVENT1DATE)))
                        {
                            string userDate = subj.EVENT1DATE;
                            string formattedDate = new DateField(userDate, configSvc, dialogSvc, false).StoredFormat;
                            if (!(string.IsNullOrEmpty(formattedDate)) && String.Compare(userDate, formattedDate, false) != 0)
                            {
                                subj.EVENT1DATE = formattedDate;
                                dirty = true;
                            }
                        }
                        if (!(string.IsNullOrEmpty(subj.EVENT2DATE)))
                        {
                            string userDate = subj.EVENT2DATE;
                            string formattedDate = new DateField(userDate, configSvc, dialogSvc, false).StoredFormat;
                            if (!(string.IsNullOrEmpty(formattedDate)) && String.Compare(userDate, formattedDate, false) != 0)
                            {
                                subj.EVENT2DATE = formattedDate;
                                dirty = true;
                            }
                        }
                        if (!(string.IsNullOrEmpty(subj.EVENT3DATE)))
                        {
                            string userDate = subj.EVENT3DATE;
                            string formattedDate = new DateField(userDate, configSvc, dialogSvc, false).StoredFormat;
                            if (!(string.IsNullOrEmpty(formattedDate)) && String.Compare(userDate, formattedDate, false) != 0)
                            {
                                subj.EVENT3DATE = formattedDate;
                                dirty = true;
                            }
                        }
                        // A subject is written at most once, even when several of its dates
                        // changed.
                        if (dirty)
                        {
                            GetDataAccess().UpdateRecord(subj);
                        }
                        s++;
                        long b;
                        // b is the remainder of s divided by 10, so progress is sent every tenth
                        // record, at s = 10, 20, 30 and so on.
                        Math.DivRem(s, 10, out b);
                        if (b == 0)
                        {
                            Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 1, Active = true, Value = s, Maximum = subjs.Count() });
                        }
                    }

                    // The final message reports the full count, so progress ends at complete even
                    // when the count is not a multiple of 10, for example 25 records.
                    Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 1, Active = true, Maximum = subjs.Count(), Value = subjs.Count() });
                }

            }
            else
            {
                IEnumerable<Fenvalix.DataAccess.EVENT> events = GetDataAccess().GetAllRecords<Fenvalix.DataAccess.EVENT>();
                if (events != null)
                {
                    Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 2, Active = true, Value = 0, Maximum = events.Count() });
                    long s = 0;
                    foreach (Fenvalix.DataAccess.EVENT ev in events)
                    {
                        // Empty dates are skipped but still counted toward progress.
                        if (!(string.IsNullOrEmpty(ev.DATE)))
                        {
                            string userDate = ev.DATE;
                            string formattedDate = new DateField(userDate, configSvc, dialogSvc, false).StoredFormat;
                            if (!(string.IsNullOrEmpty(formattedDate)) && String.Compare(userDate, formattedDate, false) != 0)
                            {
                                ev.DATE = formattedDate;
                                // With a single date field, each changed event is written at once.
                                GetDataAccess().UpdateRecord(ev);
                            }
                        }
                        s++;
                        long b;
                        Math.DivRem(s, 10, out b);
                        if (b == 0)
                        {
                            Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 2, Active = true, Value = s, Maximum = events.Count() });
                        }
                    }
                    // As with subjects, the closing message sets Value to the full count so
                    // progress ends at complete.
                    Messenger.Default.Send(new DataCleanupStatusMessage() { CheckboxSeq = 2, Active = true, Maximum = events.Count(), Value = events.Count() });
                }

            }
        }

    }
}
