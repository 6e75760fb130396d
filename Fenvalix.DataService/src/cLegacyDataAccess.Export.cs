/*
 * Writes people, events, marriages, repositories and sources into a Legacy database during an
 * export, reporting each outcome as an ImportExportLogMessage broadcast through the DevExpress
 * Messenger. ExportEvent walks the persons attached to one event and routes each included person
 * by the event's IDER type: vital events update the individual record, marriage-type events go
 * through ExportMarriage once per event, and other events create event records plus link records.
 * These methods share two translation maps from Fenvalix person IDs to Legacy IDs
 * (mtransPersIDtoIDIR and mtransPersIDtoID), so people must already have been exported before
 * their events. mDBMajorVersion selects between the older (below 8) and newer (8 and up) ways of
 * storing shared events.
 */
namespace Fenvalix.DataService
{
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;
    using DevExpress.Mvvm;
    using System;
    using System.Data.Common;
    using System.Linq;

    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Exports the event at eIndex for every included person on it. IDET is the Legacy
        /// event-type ID, iderType selects the branch, and idsr is the source ID used for source
        /// details. Failures inside are caught and logged, so one bad event does not stop the
        /// caller's loop over events.
        /// </summary>
        private void ExportEvent(CSyncExport SyncExport, int eIndex, long IDET, byte iderType, Int64 idsr)
        {
            // Holds the replacement event-type name when a vital event has to be stored as an
            // ordinary individual event instead.
            string sEvtType;
            // evt refers to the same object as SyncExport.Events[eIndex], so changes made through
            // either name, such as EventTypeName below, are seen by both.
            DocumentEventModel evt = SyncExport.Events[eIndex];
            // Events not marked Include are skipped entirely and produce no log message.
            if (SyncExport.Events[eIndex].Include)
            {
                try
                {
                    // GetStoredDate takes the sort and formatted dates by ref and may change them.
                    // The changed values are written back onto the event so that later steps and
                    // record writers see the same stored, sort and formatted dates.
                    int sortDate = SyncExport.Events[eIndex].EventSortDate;
                    string formattedDate = SyncExport.Events[eIndex].EventFormatedDate;
                    string storedDate = SyncExport.Events[eIndex].EventDate;
                    SyncExport.Events[eIndex].EventStoredDate = GetStoredDate(storedDate, ref sortDate, ref formattedDate);
                    SyncExport.Events[eIndex].EventSortDate = sortDate;
                    SyncExport.Events[eIndex].EventFormatedDate = formattedDate;

                    // Guards the marriage branch so that ExportMarriage, which handles every
                    // person on the event itself, runs only once even though this loop visits each
                    // person.
                    bool marriageExported = false;
                    // for each person (primary and witnesses) fixup and save each record
                    foreach (EventPersonModel oPerson in SyncExport.Events[eIndex].EventPersons)
                    {
                        //if person exists, create new record in EventLink, use person.remarks an shared remarks
                        if (oPerson.Include)
                        {
                            // Becomes the Legacy individual ID (RIN) of this person, taken from
                            // mtransPersIDtoIDIR.
                            long linkID = 0; //'set to matched person                        
                            // A person with no entry in the map was not exported earlier in this
                            // run. Such a person is logged and skipped, while the rest of the
                            // event's persons are still processed.
                            if (!mtransPersIDtoIDIR.ContainsKey(oPerson.FenvalixPersonID))
                            {
                                Messenger.Default.Send(new ImportExportLogMessage()
                                {
                                    Priority = ELogPriority.Information,
                                    Description = $"Individual event not added: {evt.EventTypeName}" + "(Person was not selected for exporting.)",
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                }
                                );
                                // Moves on to the next person. The AKA note and alternate-name
                                // steps at the end of the loop body are also skipped for this
                                // person.
                                continue;
                            }
                            else linkID = mtransPersIDtoIDIR[oPerson.FenvalixPersonID];
                            long linkEvtID = 0;
                            // Marriage-type events (iderType 20) pass 20 as the role type to
                            // AddEventLinkRecord, and every other type passes 0. The value is
                            // fixed here from iderType before iderType can be changed below.
                            int roleType = (iderType == 20 ? 20 : 0);
                            // When remarks are not included they are blanked on the model itself,
                            // so the person-level remark text never reaches any record written
                            // below.
                            if (!oPerson.IncRemarks) oPerson.Remarks = "";
                            // The cause of the event is added only to the primary person's
                            // remarks, and only when IncCause is set and a cause exists.
                            if (oPerson.Primary && evt.IncCause)
                            {
                                string strRemarks = "";
                                if (!string.IsNullOrEmpty(evt.EventCause))
                                {
                                    strRemarks = evt.EventCause;
                                    // The cause is appended after a blank line-break only when
                                    // remarks are kept and non-empty. For example, remarks "Born
                                    // at home" and cause "Fever" become "Born at home\r\nFever".
                                    // Otherwise the remarks become just "Fever".
                                    if (oPerson.IncRemarks && !string.IsNullOrEmpty(oPerson.Remarks))
                                        oPerson.Remarks += "\r\n" + strRemarks;
                                    else
                                        oPerson.Remarks = strRemarks;
                                }
                            }
                            // handle vital event types---Rule 4
                            if (iderType < 10 && oPerson.Primary) // check if primary person already has this type of event
                            {
                                // When the primary person already has this vital event type set on
                                // their individual record, the event is stored as an individual
                                // event instead, so the existing value is kept.
                                if (IndivEventSet(linkID, iderType))
                                {
                                    // iderType is a parameter, so this reassignment lasts for the
                                    // rest of the call. Later persons in the same loop also take
                                    // the individual-events path.
                                    iderType = IDERTYPE_INDIV_EVENTS; // change to event in Individ table
                                    // Event types above UserDefined use the name from
                                    // GetAltLegacyEventName, and user-defined or lower types keep
                                    // their own name. An empty result means no alternate form
                                    // exists.
                                    sEvtType = (evt.FenvalixEventType > EFenvalixEventType.UserDefined ? GetAltLegacyEventName(evt.FenvalixEventType) : evt.EventTypeName);
                                    if (string.IsNullOrEmpty(sEvtType))
                                    {
                                        Messenger.Default.Send(new ImportExportLogMessage()
                                        {
                                            Priority = ELogPriority.Error,
                                            Description = $"Individual vital event not added: { evt.EventTypeName }" + "  (No alternate form available.)",
                                            TechInfo = "",
                                            exception = null,
                                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                        }
                                        );
                                        // Returns from the whole method, so any persons after this
                                        // one on the event are not exported.
                                        return;
                                    }
                                    evt.EventTypeName = sEvtType;
                                    // The event type is looked up again under the new name,
                                    // replacing IDET for the records created below. A result of
                                    // zero or less stops the export of this event.
                                    IDET = GetEventType(evt, true);
                                    if (IDET <= 0) return;
                                }
                            }
                            // check for vital events                        
                            if (iderType < 10 && (oPerson.Primary || !evt.Shareable))
                            {
                                //update indivevent record

                                UpdateIndivEvent(evt, oPerson, linkID, iderType);

                                // Event media is linked to the individual, with the event ID still
                                // 0 on this path.
                                if (evt.IncMedia)
                                    SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);
                                //add associated media
                                if (oPerson.SrcDetail.IncSrcDetail)
                                    AddSourceDetail(idsr, linkID, (byte)(iderType + 1), oPerson);
                                Messenger.Default.Send(new ImportExportLogMessage()
                                {
                                    Priority = ELogPriority.Information,
                                    Description = $"Updated vital event: IDType: { iderType}, {evt.EventTypeName}, RIN: {linkID}",
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                }
                                );
                                // In databases whose major version is 8 or later, the other
                                // included persons on a vital event are also linked to it.
                                if (mDBMajorVersion > 7)
                                {
                                    //Export additional persons who share this event
                                    //for each person check whether link can be created/established
                                    foreach (EventPersonModel oPerson2 in SyncExport.Events[eIndex].EventPersons)
                                    {
                                        // Only non-primary persons are linked here. The primary
                                        // person's data went into the individual record through
                                        // UpdateIndivEvent.
                                        if (oPerson2.Include && !oPerson2.Primary)
                                        {
                                            //get the Individ id for this person 
                                            long individ = GetIndivID(linkID);
                                            // A person who was never exported has no entry in
                                            // the map and is skipped.
                                            if (individ > 0 && mtransPersIDtoIDIR.ContainsKey(oPerson2.FenvalixPersonID) && mtransPersIDtoIDIR[oPerson2.FenvalixPersonID] != 0)
                                            {
                                                //get the Individ id
                                                long linkID2 = mtransPersIDtoIDIR[oPerson2.FenvalixPersonID];
                                                // The ID returned by GetIndivID for the primary
                                                // person is passed in the event-ID position, so each
                                                // linked person points at the primary's individual
                                                // record.
                                                AddEventLinkRecord(evt, iderType, oPerson2, individ, linkID2, (byte)roleType);
                                            }
                                            Messenger.Default.Send(new ImportExportLogMessage()
                                            {
                                                Priority = ELogPriority.Information,
                                                Description = $"Added shared event: IDER: { linkEvtID}, IDType: { iderType}, { evt.EventTypeName}",
                                                TechInfo = "",
                                                exception = null,
                                                TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                            }
                                            );


                                        }
                                    }
                                }
                            }
                            // marriages, religious conversion and others
                            else if (iderType == 20)
                            {
                                // Called only for the first included person on a marriage-type
                                // event, since the marriage export covers every person.
                                if (!marriageExported)
                                {
                                    // ExportMarriage receives the whole event and loops over its
                                    // persons itself. Media, however, is still linked once for
                                    // each included person by the lines that follow.
                                    ExportMarriage(SyncExport, evt, IDET, iderType, idsr);
                                    marriageExported = true;
                                }

                                if (evt.IncMedia)
                                    SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);

                            }
                            else if (iderType == IDERTYPE_MARR_WITNESS)
                            {
                                // A dialog is shown for each included person who reaches this
                                // branch, and no record is written for them apart from media
                                // links.
                                _parentService.GetDialogService().ShowInfoMessage("Support for exporting this type of marriage witness has not been implemented.", "Feature Not Implemented");
                                if (evt.IncMedia)
                                    SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);

                            }
                            else if (iderType == IDERTYPE_INDIV_EVENTS)
                            {
                                // add address to remarks
                                if (!string.IsNullOrEmpty(evt.EventAddr))
                                {
                                    // The event address goes on its own line after any remarks.
                                    // For example, empty remarks and address "Main St" give "Main
                                    // St", while remarks "Note" give "Note" + NewLine + "Main St".
                                    if (string.IsNullOrEmpty(oPerson.Remarks))
                                        oPerson.Remarks = string.Empty;
                                    else
                                        oPerson.Remarks += Environment.NewLine;
                                    oPerson.Remarks += evt.EventAddr;
                                }

                                // A non-shareable event gets its own event record and link for
                                // each included person.
                                if (!SyncExport.Events[eIndex].Shareable)
                                {
                                    // Below version 8 the event record is keyed by the person's ID
                                    // from mtransPersIDtoIDIR. From version 8 it is keyed by the
                                    // ID from mtransPersIDtoID, so that map must also hold the
                                    // person.
                                    if (mDBMajorVersion < 8)
                                        linkEvtID = AddEventRecord(evt, iderType, oPerson.Remarks, IDET, mtransPersIDtoIDIR[oPerson.FenvalixPersonID]);
                                    else
                                        linkEvtID = AddEventRecord(evt, iderType, oPerson.Remarks, IDET, mtransPersIDtoID[oPerson.FenvalixPersonID]);

                                    // The link record ties the new event record (linkEvtID) to
                                    // this person's individual ID with the role type chosen above.
                                    AddEventLinkRecord(evt, iderType, oPerson, linkEvtID, linkID, (byte)roleType);
                                    //add associated media  type 30 Individ
                                    if (oPerson.SrcDetail.IncSrcDetail)
                                        AddSourceDetail(idsr, linkEvtID, iderType, oPerson);
                                    if (evt.IncMedia)
                                        SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);
                                    Messenger.Default.Send(new ImportExportLogMessage()
                                    {
                                        Priority = ELogPriority.Information,
                                        Description = $"Added event: IDER: { linkEvtID}, IDType: { iderType}, { evt.EventTypeName}, RIN: { linkID}",
                                        TechInfo = "",
                                        exception = null,
                                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                    }
                                    );
                                }
                                else if (mDBMajorVersion >= 8) //Export all persons who share this event
                                                               //for each person check whether link can be created/established
                                {
                                    // In version 8 and later a shared event is created once, when
                                    // the loop reaches the primary person. Non-primary persons
                                    // reaching this branch write nothing themselves and are linked
                                    // by the inner loop below.
                                    if (oPerson.Primary)
                                    {
                                        // The event record is keyed by the mtransPersIDtoID entry.
                                        // Indexing the dictionary directly throws
                                        // KeyNotFoundException when the entry is absent, and the
                                        // catch at the end of the method logs the whole event as
                                        // failed.
                                        linkEvtID = AddEventRecord(evt, iderType, oPerson.Remarks, IDET, mtransPersIDtoID[oPerson.FenvalixPersonID]);
                                        AddEventLinkRecord(evt, iderType, oPerson, linkEvtID, linkID, (byte)roleType);
                                        //add associated media  type 30 Individ
                                        if (oPerson.SrcDetail.IncSrcDetail) AddSourceDetail(idsr, linkEvtID, iderType, oPerson);
                                        if (evt.IncMedia)
                                            SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);
                                        Messenger.Default.Send(new ImportExportLogMessage()
                                        {
                                            Priority = ELogPriority.Information,
                                            Description = $"Added event: IDER: { linkEvtID}, IDType: { iderType}, { evt.EventTypeName}, RIN: { linkID}",
                                            TechInfo = "",
                                            exception = null,
                                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                        }
                                        );

                                        // A non-primary person missing from the map is skipped,
                                        // as the outer person is.
                                        foreach (EventPersonModel oPerson2 in SyncExport.Events[eIndex].EventPersons)
                                        {
                                            //add a link
                                            if (oPerson2.Include && !oPerson2.Primary && mtransPersIDtoIDIR.ContainsKey(oPerson2.FenvalixPersonID) && mtransPersIDtoIDIR[oPerson2.FenvalixPersonID] != 0)
                                            {
                                                //get the Individ id
                                                long linkID2 = mtransPersIDtoIDIR[oPerson2.FenvalixPersonID];
                                                // Each other included person is linked to the single
                                                // event record created for the primary, so they all
                                                // share one record.
                                                AddEventLinkRecord(evt, iderType, oPerson2, linkEvtID, linkID2, (byte)roleType);
                                                Messenger.Default.Send(new ImportExportLogMessage()
                                                {
                                                    Priority = ELogPriority.Information,
                                                    Description = $"Added shared event: IDER: { linkEvtID}, IDType: { iderType}, { evt.EventTypeName}",
                                                    TechInfo = "",
                                                    exception = null,
                                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                                }
                                                );
                                            }

                                        }

                                    }
                                }
                                else if (oPerson.Primary && mtransPersIDtoIDIR[oPerson.FenvalixPersonID] != 0) // shared events in MS Legacy 6-7.5 only one primary
                                {
                                    //get the Individ id
                                    long linkID2 = mtransPersIDtoIDIR[oPerson.FenvalixPersonID];
                                    // In versions before 8 only the primary person gets an event
                                    // record, and no link records are written for the other
                                    // persons on the event.
                                    linkEvtID = AddEventRecord(evt, iderType, oPerson.Remarks, IDET, linkID2);
                                    if (oPerson.SrcDetail.IncSrcDetail)
                                        AddSourceDetail(idsr, linkEvtID, iderType, oPerson);
                                    //add associated media  type 30 Individ
                                    if (evt.IncMedia)
                                        SaveMediaLinks(evt.Media, iderType, linkEvtID, linkID);
                                    Messenger.Default.Send(new ImportExportLogMessage()
                                    {
                                        Priority = ELogPriority.Information,
                                        Description = $"Added event: IDER: { linkEvtID}, IDType: { iderType}, { evt.EventTypeName}, RIN: { linkID}",
                                        TechInfo = "",
                                        exception = null,
                                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                    }
                                    );
                                }
                            }

                            // When the AKA note is not included it is cleared on the model before
                            // AddAltName can use it.
                            if (!oPerson.IncAKANote) oPerson.AKANote = "";
                            //if selected export alternate name including AKA note, Linked ID and event role
                            if (oPerson.IncAltName)
                            {
                                long altNameID = 0;
                                // Adds the alternate name against the person's individual record,
                                // with an empty string and 0 as the last two arguments.
                                // ExportMarriage passes the marriage ID in that last position
                                // instead.
                                altNameID = AddAltName(oPerson, linkID, "", 0); //person table, no event ID
                                //export source for alternate name
                                if (altNameID > 0 && oPerson.SrcDetail.IncSrcDetail)
                                {
                                    // The source detail is attached to the new alternate-name row,
                                    // using the type value 10 the file uses for names.
                                    AddSourceDetail(idsr, altNameID, 10, oPerson);      //10 Name
                                }
                            }
                        }
                    }
                }
                catch (Exception ex) { Messenger.Default.Send(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = $"Export of {evt.EventTypeName} event failed.", TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General }); }
            }
        }

        /// <summary>
        /// Writes one marriage record through AddMarriageEvent, then adds an alternate name, tied
        /// to that marriage, for each included person who asked for one. Errors are caught and
        /// logged so that ExportEvent's person loop can continue.
        /// </summary>
        private void ExportMarriage(CSyncExport SyncExport, DocumentEventModel MarrEvent, long IDET, byte iderType, Int64 idsr)
        {
            // Holds the ID of the most recent alternate name added, used to attach its source
            // detail.
            long altNameID = 0;
            // The ID returned by AddMarriageEvent, passed to AddAltName so that each alternate
            // name is tied to this marriage.
            long indivMarrID = 0; //'id in Individ table of 1st marriage

            // A marriage event that is not included writes nothing and logs nothing.
            if (!MarrEvent.Include) return;
            try
            {
                int sortDate = MarrEvent.EventSortDate;
                string formattedDate = MarrEvent.EventFormatedDate;
                string storedDate = MarrEvent.EventDate;
                // The stored date is computed before AddMarriageEvent so the marriage record is
                // written with it.
                MarrEvent.EventStoredDate = GetStoredDate(storedDate, ref sortDate, ref formattedDate);
                // AddMarriageEvent receives both the export and the event by ref, so it may
                // replace either reference held by this method.
                indivMarrID = AddMarriageEvent(ref SyncExport, ref MarrEvent, idsr);
                // witnesses or multiparents selected?
                foreach (EventPersonModel evtPerson in MarrEvent.EventPersons)
                {
                    if (evtPerson.Include)
                    {
                        long vLinkID = 0;
                        if (evtPerson.Include && evtPerson.IncAltName)
                        {
                            // Persons absent from the translation map are logged and skipped.
                            // Because of the surrounding condition, only persons with IncAltName
                            // set are checked this way.
                            if (mtransPersIDtoIDIR.ContainsKey(evtPerson.FenvalixPersonID))
                                vLinkID = mtransPersIDtoIDIR[evtPerson.FenvalixPersonID];
                            else
                            {
                                Messenger.Default.Send(new ImportExportLogMessage()
                                {
                                    Priority = ELogPriority.Information,
                                    Description = $"Marriage event not added: { MarrEvent.EventTypeName}" + "  (Person was not selected for exporting.)",
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                }
                                );
                                // Skips only this person. The marriage record written above stays
                                // in place.
                                continue;
                            }

                            if (!evtPerson.IncAKANote) evtPerson.AKANote = "";
                            // Passing indivMarrID as the final argument links the alternate name
                            // to this marriage instead of leaving it with no event.
                            altNameID = AddAltName(evtPerson, vLinkID, "", indivMarrID); //marringid used ass unique link
                                                                                         //export source for alternate name
                            if (altNameID > 0 && evtPerson.SrcDetail.IncSrcDetail)
                            {
                                // The source detail is attached to the new alternate-name row,
                                // using the type value 10 that ExportEvent also uses for names.
                                AddSourceDetail(idsr, altNameID, 10, evtPerson);      //10 Name
                            }
                        }
                    }
                }

            }
            catch (Exception ex) { Messenger.Default.Send(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = $"Export of {MarrEvent.EventTypeName} event failed.", TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General }); }
        }

        /// <summary>
        /// Export Person record to Legacy, add or update depending on flag update to false, or LegacyID = -1
        /// </summary>
        /// <returns>Fenvalix id</returns>
        public override Int64 ExportPerson(CPerson udtPerson, bool update = true)
        {
            DateTime dtUploaded = DateTime.Now;
            dtUploaded.ToUniversalTime();
            // AdvancedExport chooses which Legacy field receives AlternatePersonID: 1 sets RefNo,
            // 2 sets AFN and 3 sets FSID. Any other value leaves all three unchanged.
            if (AdvancedExport == 1)
            {
                udtPerson.RefNo = udtPerson.AlternatePersonID;
            }
            else if (AdvancedExport == 2)
            {
                udtPerson.AFN = udtPerson.AlternatePersonID;
            }
            else if (AdvancedExport == 3)
            {
                udtPerson.FSID = udtPerson.AlternatePersonID;
            }
            // an existing person selected to export to
            try
            {
                // A UniqueID of "-1" asks for a new record: the IDs are blanked so that the next
                // check takes the add path.
                if (string.Compare(udtPerson.UniqueID, "-1", false) == 0)
                {
                    udtPerson.UniqueID = "";
                    udtPerson.LinkedID = "";
                }
                // An empty or "0" UniqueID means there is no Legacy record yet, so the person is
                // added. Any other value is treated as an existing record and updated only when
                // update is true.
                if (string.Compare(udtPerson.UniqueID, "", false) == 0 || string.Compare(udtPerson.UniqueID, "0", false) == 0)
                {
                    //Person document, new person or export not from document
                    AddPersonToLegacy(udtPerson);
                    //add media after record added to Legacy
                    if (udtPerson.IncMedia)
                    {
                        int linkID = 0;
                        // LinkedID is parsed after AddPersonToLegacy, which is expected to have
                        // filled it in. If it does not parse, the media links are saved with ID 0.
                        if (Int32.TryParse(udtPerson.LinkedID, out int vID))
                            linkID = vID;
                        // Type 0 with the person's own ID in both ID positions links the media to
                        // the individual record, not to an event.
                        SaveMediaLinks(udtPerson.Media, 0, linkID, linkID);
                    }
                    // Per-person progress is logged only during a document export, but errors are
                    // logged in every mode.
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"Added to Legacy: Fenvalix ID {udtPerson.PersonID.ToString()}, RIN {udtPerson.LinkedID}.",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                        );
                    }
                }
                else if (update)
                {
                    //export to an existing person record
                    UpdatePersonInLegacy(udtPerson);
                    // The update path logs only during a document export and then links media to
                    // the existing record, again parsing LinkedID and falling back to 0.
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"Update completed for Fenvalix ID {udtPerson.PersonID.ToString()}, RIN {udtPerson.LinkedID}.",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                        );
                    }
                    if (udtPerson.IncMedia)
                    {
                        //update existing matched person with linked media 
                        int linkID = 0;
                        if (Int32.TryParse(udtPerson.LinkedID, out int vID))
                            linkID = vID;

                        SaveMediaLinks(udtPerson.Media, 0, linkID, linkID);
                    }
                }
                else
                {
                    // With update false and an existing UniqueID nothing is written. The person is
                    // still counted and their ID returned.
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"No update of Legacy was required for Fenvalix ID {udtPerson.PersonID.ToString()}, RIN {udtPerson.LinkedID}.",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                        );
                    }
                }
                // Counts every person that reaches this point without an exception, including
                // those that were not updated.
                PeopleExportedCount++;

                // Returns the Legacy ID held in UniqueID, converted by ObjectToInt. The add path
                // relies on AddPersonToLegacy having set it.
                return Fenvalix.Common.TextUtils.ObjectToInt(udtPerson.UniqueID);

            }
            catch (Exception ex) { Messenger.Default.Send(new ImportExportLogMessage() { Priority = ELogPriority.Error, Description = $"Error exporting Fenvalix person record {udtPerson.PersonID.ToString()}.", TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General }); }
            // Reached only when an exception was caught and logged, so 0 signals failure to the
            // caller.
            return 0;
        }

        /// <summary>
        /// Returns the Legacy repository ID to use for the export. It creates the repository unless
        /// UseExternalRepos selects an existing one, and returns 0 when IncRepos is false.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport)
        {
            long udtReposID = 0;
            if (SyncExport.IncRepos)
            {
                if (!SyncExport.UseExternalRepos)
                {
                    // The new repository ID is also stored on the repository model, so later steps
                    // that read IDAR see it.
                    udtReposID = AddReposToLegacy(SyncExport.Repository);
                    SyncExport.Repository.IDAR = udtReposID;
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"Repository added: {udtReposID}",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                        );
                    }

                }
                else
                {
                    // An existing repository is used by its IDAR, without writing anything to the
                    // database.
                    udtReposID = SyncExport.ExternalRepos.IDAR;
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"Existing Repository used: {udtReposID}",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                        );
                    }

                }
                // Repository media is added only for a repository created in this call, never for
                // an external one.
                if (SyncExport.IncReposMedia && !SyncExport.UseExternalRepos)
                {
                    foreach (MediaRecModel udtMedia in SyncExport.ReposMedia)

                    {
                        if (udtMedia.Include)
                        {
                            // The value 70 is the record type passed when the file is attached to
                            // the repository ID. The log message is sent only when the file was
                            // added and a document export is running.
                            if (AddFileToLegacy(udtMedia.FilePath, udtReposID, 70, udtMedia) && mbDocumentExportInProgress)
                            {
                                // Entries whose FileName is "<URL>" are logged by FilePath alone.
                                // Any other entry is logged as folder plus file name.
                                if (string.Compare(udtMedia.FileName, "<URL>", false) != 0)
                                {
                                    // Adds a trailing backslash so the logged folder and file name
                                    // join correctly. The change is made on the media model itself
                                    // and stays after this call.
                                    if (!udtMedia.FilePath.EndsWith("\\"))
                                    {
                                        udtMedia.FilePath = udtMedia.FilePath + "\\";
                                    }
                                    Messenger.Default.Send(new ImportExportLogMessage()
                                    {
                                        Priority = ELogPriority.Information,
                                        Description = $"Repository media added: {udtMedia.FilePath + udtMedia.FileName}",
                                        TechInfo = "",
                                        exception = null,
                                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                    }
                                    );
                                }
                                else
                                {
                                    Messenger.Default.Send(new ImportExportLogMessage()
                                    {
                                        Priority = ELogPriority.Information,
                                        Description = $"Repository media added: {udtMedia.FilePath}",
                                        TechInfo = "",
                                        exception = null,
                                        TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                    }
                                    );
                                }


                            }
                        }
                    }
                }

            }
            return udtReposID;
        }

        /// <summary>
        /// Returns the Legacy source ID for the export. It adds the source unless UseExternalSource
        /// selects an existing one, then attaches any included source media. Errors while adding a
        /// new source are logged and leave the ID at 0.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport)
        {
            long udtSourceID = 0; 
            DateTime dtUploaded = DateTime.Now;
            dtUploaded.ToUniversalTime();
            // udtSource is passed by ref to AddSourceToLegacy, so the ExternalID read afterwards
            // comes from whatever object that call leaves in it.
            CSource udtSource = SyncExport.Source;
            if (SyncExport.IncSource)
            {

                if (!SyncExport.UseExternalSource)
                {
                    try
                    {

                        // Looks for an existing external link for this source, matched on its ID,
                        // the Source sync type and the current SyncFileID.
                        EXTERNALSYNCVM ExternalSource = _parentService.GetExternalLinkModelVM().ExternalSourceLinks.Where(x =>
                        x.CLOOZID == udtSource.SourceID &&
                        x.CLOOZRECTYPE == (long)ESyncType.Source &&
                        x.SYNCFILEID == SyncFileID).FirstOrDefault();

                        // When no matching link exists, a new external link is requested from the
                        // current data service for this sync file.
                        if(ExternalSource is null)
                        {
                            var temp = new EXTERNALSYNCVM(_parentService.GetCurrentFenvalixDataService().NewExternalLink(SyncFileID));
                        }

                        // The source is added to Legacy even when a matching external link was
                        // found above.
                        AddSourceToLegacy(ref udtSource);
                        // ExternalID is expected to hold the new Legacy source ID after
                        // AddSourceToLegacy returns.
                        udtSourceID = udtSource.ExternalID;
                        if (mbDocumentExportInProgress)
                        {
                            Messenger.Default.Send(new ImportExportLogMessage()
                            {
                                Priority = ELogPriority.Information,
                                Description = $"Source added as: {udtSourceID}",
                                TechInfo = "",
                                exception = null,
                                TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                            }
                    );
                        }
                    }
                    catch (Exception e)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Error,
                            Description = $"Error exporting source record {udtSource.SourceID} (LegacyID: {udtSource.ExternalID}).",
                            TechInfo = "",
                            exception = e,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                    );
                    }
                }
                else
                {
                    // An existing source is used by its ExternalID, without writing anything to
                    // the database.
                    udtSourceID = SyncExport.ExternalSource.ExternalID;
                    if (mbDocumentExportInProgress)
                    {
                        Messenger.Default.Send(new ImportExportLogMessage()
                        {
                            Priority = ELogPriority.Information,
                            Description = $"Existing Source used: {udtSourceID}",
                            TechInfo = "",
                            exception = null,
                            TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                        }
                    );
                    }
                }

            }
            //Source Media
            if (SyncExport.IncSourceMedia)
            {
                // Source media is handled whenever IncSourceMedia is set, independent of
                // IncSource. If no source was exported or selected, udtSourceID is still 0 here.
                foreach (MediaRecModel udtMedia in SyncExport.SourceMedia)
                {
                    if (udtMedia.Include)
                    {
                        // The value 40 is the record type passed when each included file is
                        // attached to the source ID. Messages follow the same "<URL>" rule as
                        // repository media.
                        if (AddFileToLegacy(udtMedia.FilePath, udtSourceID, 40, udtMedia) && mbDocumentExportInProgress)
                        {
                            if (!(string.Compare(udtMedia.FileName, "<URL>", false) == 0))
                            {
                                // Adds a trailing backslash to the media model's FilePath for the
                                // log text. The change stays on the model after this call.
                                if (!udtMedia.FilePath.EndsWith("\\")) { udtMedia.FilePath = udtMedia.FilePath + "\\"; };
                                Messenger.Default.Send(new ImportExportLogMessage()
                                {
                                    Priority = ELogPriority.Information,
                                    Description = $"Source media added: {udtMedia.FilePath + udtMedia.FileName}",
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                }
                    );

                            }
                            else
                            {
                                Messenger.Default.Send(new ImportExportLogMessage()
                                {
                                    Priority = ELogPriority.Information,
                                    Description = $"Source media added: {udtMedia.FilePath}",
                                    TechInfo = "",
                                    exception = null,
                                    TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.General
                                }
                    );
                            }

                        }

                    }

                }

            }
            // Returns the created or external source ID, or 0 when no source was included or
            // adding it failed.
            return udtSourceID;
        }

    }
}
