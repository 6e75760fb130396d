/*
 * Pushes one prepared CSyncExport into the Legacy database in a fixed order: the optional
 * repository, then the optional source, then each included person, then the included events, then
 * the families. The repository ID is stamped on the source. The source ID then feeds person
 * citations, events and new marriage records. Person export fills two maps keyed by Fenvalix
 * person ID, and the family stage reads one of them when a dialog names the husband and wife.
 * Families either reuse an existing MRIN, filling empty spouse slots and reporting conflicts, or
 * get a new marriage record; in both cases their children are linked to it. Progress and problems
 * are sent as ImportExportLogMessage through the DevExpress Messenger.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Properties;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Windows;


namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {      
        #region IExtDataAccess Members

        /// <summary>
        /// Returns true once every stage has run; no stage's outcome changes the return value.
        /// SyncExport.People and SyncExport.ExternalDBPeople are read with one shared counter, so
        /// they must be in the same order, and ExternalDBPeople must hold at least as many entries
        /// as People. Persons, the source, events and family MRINs are changed in place, so
        /// afterwards the caller's object holds the export-ready values, not the ones the user
        /// picked.
        /// </summary>
        public override bool ExportInformationData(CSyncExport SyncExport)
        {
            // Holds the value returned by ExportPerson for the current person; only a positive
            // value causes the person to be recorded in the translation maps.
            long lngMRIN;
            int intEventIndex;
            // Stays false for the whole method; it is passed to AddMRRec, UpdateIRPrefMR and
            // UpdateIRPrefParents when a new family is built.
            var bSecondaryOnly = false;
            long lngRepoID;
            long lngSourceID;
            
            // The flag is set before any message is built, so every TransferMode in this method
            // resolves to DocumentExport unless a called method clears it. The two maps are
            // emptied so that IDs from an earlier run cannot match persons of this one; the person
            // loop refills them.
            mbDocumentExportInProgress = true;
            mtransPersIDtoID.Clear();
            mtransPersIDtoIDIR.Clear();

            // The repository is exported first because its ID must be written onto the source
            // record below. When it is left out, lngRepoID is 0.
            if (SyncExport.IncRepos == true)
            {
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Exporting Repository: '{0}'.", SyncExport.Repository.AddrName), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                lngRepoID = ExportRepository(SyncExport);
            }
            else
            {
                lngRepoID = 0;
            }
            
            CSource xSource;
            if (SyncExport.IncSource == true)
            {
                xSource = SyncExport.Source;
                // IDAR links the source to the repository just exported, or to 0 when no
                // repository was included.
                xSource.IDAR = lngRepoID;
                // The edited copy is written back so the change reaches SyncExport whether CSource
                // is a class or a struct.
                SyncExport.Source = xSource;
                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Exporting Source: '{0}'.", xSource.SourceTitle), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                // lngSourceID stays 0 when no source is exported. That turns off both citation
                // blocks in the person loop, and the 0 is passed unchanged to ExportEvent,
                // ExportMarriage and AddMRRec.
                lngSourceID = ExportSource(SyncExport);
            }
            else
            {
                lngSourceID = 0;
            }

            // cntr advances for every person, included or not, so it always equals the person's
            // position in People and can index the parallel ExternalDBPeople list. mupdated
            // records whether any chosen field was kept and is handed to ExportPerson.
            var cntr = 0;
            var mupdated = false;
            foreach (CPerson xPerson in SyncExport.People)
            {
                // Reset for each person, so one person's kept fields never mark the next person as
                // updated.
                mupdated = false;
                if (xPerson.Include == true)
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Exporting: {0} {1}", xPerson.Given, xPerson.Surname), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                    // An empty LinkedID means there is no Legacy record yet. A null LinkedID does
                    // not compare equal to the empty string, so it takes the linked branch.
                    var LincPerson = SyncExport.ExternalDBPeople[cntr];
                    if (string.Compare(LincPerson.LinkedID, "", false) == 0)
                    {
                        /* Not linked to external database */
                        if (xPerson.IncGiven == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Given = "";
                        }
                        if (xPerson.IncSurname == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Surname = "";
                        }
                        if (xPerson.IncPrefix == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Prefix = "";
                        }
                        // Suffix counts as kept only when it is included and also non-empty, so an
                        // included but empty suffix is handled the same way as an excluded one.
                        if (xPerson.IncSuffix == true && string.IsNullOrEmpty(xPerson.Suffix) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Suffix = "";
                        }
                        if (xPerson.IncNickname == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.NickName = "";
                        }
                        if (xPerson.IncSex == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // An excluded sex becomes "?" rather than an empty string.
                            xPerson.Sex = "?";
                        }
                        // BirthYear, like Suffix, needs a non-empty value to set mupdated.
                        if (xPerson.IncBirthYear == true && string.IsNullOrEmpty(xPerson.BirthYear) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.BirthYear = "";
                        }
                        if (xPerson.IncBirthLoc == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.BirthLoc = "";
                        }
                        if (xPerson.IncDeathYear == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.DeathYear = "";
                        }
                        if (xPerson.IncDeathLoc == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.DeathLoc = "";
                        }
                        if (xPerson.IncUF1 == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.UserField1 = "";
                        }
                        if (xPerson.IncUF2 == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.UserField2 = "";
                        }
                        if (xPerson.IncRefNo == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // AdvancedExport picks which identifier is carried in
                            // AlternatePersonID. When it equals 1, an excluded RefNo clears
                            // AlternatePersonID and leaves RefNo itself as it was. Example: with
                            // AdvancedExport 1 and IncRefNo false, RefNo is kept and
                            // AlternatePersonID becomes empty; with AdvancedExport 2, RefNo is
                            // cleared instead.
                            if (AdvancedExport != 1)
                            {
                                xPerson.RefNo = "";
                            }
                            else
                            {
                                xPerson.AlternatePersonID = "";
                            }
                        }
                        if (xPerson.IncAFN == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // Same pairing as RefNo, but with the value 2 for AFN.
                            if (AdvancedExport != 2)
                            {
                                xPerson.AFN = "";
                            }
                            else
                            {
                                xPerson.AlternatePersonID = "";
                            }
                        }
                        if (xPerson.IncFSID == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // Same pairing again, with the value 3 for FSID.
                            if (AdvancedExport != 3)
                            {
                                xPerson.FSID = "";
                            }
                            else
                            {
                                xPerson.AlternatePersonID = "";
                            }
                        }
                        /* 19.0c5 - add MarriageYear to Secondary Person properties */                        
                        if (xPerson.IncMarriage == false)
                        {
                            // MarriageYear is only cleared when excluded. Unlike the other fields,
                            // including it never sets mupdated.
                            xPerson.MarriageYear = "";
                        }

                        // Media sets mupdated only when it is included and the list has entries.
                        // Count is read directly, so Media must not be null when IncMedia is true.
                        if (xPerson.IncMedia == true)
                        {                           
                            if (xPerson.Media.Count > 0)
                            {
                                mupdated = true;
                            }
                        }
                    }
                    else
                    {
                        /* Linked to external database */
                        xPerson.IsLiving = LincPerson.IsLiving;
                        // For a person already linked to Legacy, a field is kept only when it is
                        // included and non-empty. Otherwise the value from the linked record
                        // replaces it, so an unchecked or blank field keeps Legacy's existing
                        // data. Example: IncBirthLoc true with an empty BirthLoc still takes
                        // LincPerson.BirthLoc.
                        if (xPerson.IncGiven == true && string.IsNullOrEmpty(xPerson.Given) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Given = LincPerson.Given;
                        }
                        if (xPerson.IncSurname == true && string.IsNullOrEmpty(xPerson.Surname) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Surname = LincPerson.Surname;
                        }
                        if (xPerson.IncPrefix == true && string.IsNullOrEmpty(xPerson.Prefix) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Prefix = LincPerson.Prefix;
                        }
                        if (xPerson.IncSuffix == true && string.IsNullOrEmpty(xPerson.Suffix) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Suffix = LincPerson.Suffix;
                        }
                        if (xPerson.IncNickname == true)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // NickName is the one field not refilled from the linked record; when
                            // excluded it is emptied, just as in the unlinked branch.
                            xPerson.NickName = "";
                        }
                        // A sex of "?" counts as no value, so it is replaced by the linked
                        // record's sex even when included.
                        if (xPerson.IncSex == true && string.IsNullOrEmpty(xPerson.Sex) == false && xPerson.Sex != "?")
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.Sex = LincPerson.Sex;
                        }
                        if (xPerson.IncBirthYear == true && string.IsNullOrEmpty(xPerson.BirthYear) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.BirthYear = LincPerson.BirthYear;
                        }
                        if (xPerson.IncBirthLoc == true && string.IsNullOrEmpty(xPerson.BirthLoc) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.BirthLoc = LincPerson.BirthLoc;
                        }
                        if (xPerson.IncDeathYear == true && string.IsNullOrEmpty(xPerson.DeathYear) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.DeathYear = LincPerson.DeathYear;
                        }
                        if (xPerson.IncDeathLoc == true && string.IsNullOrEmpty(xPerson.DeathLoc) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            xPerson.DeathLoc = LincPerson.DeathLoc;
                        }
                        if (xPerson.IncRefNo == true && string.IsNullOrEmpty(xPerson.RefNo) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            // As in the unlinked branch, AdvancedExport 1 sends the linked RefNo
                            // into AlternatePersonID and leaves RefNo untouched.
                            if (AdvancedExport != 1)
                            {
                                xPerson.RefNo = LincPerson.RefNo;
                            }
                            else
                            {
                                xPerson.AlternatePersonID = LincPerson.RefNo;
                            }
                        }
                        if (xPerson.IncAFN == true && string.IsNullOrEmpty(xPerson.AFN) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            if (AdvancedExport != 2)
                            {
                                xPerson.AFN = LincPerson.AFN;
                            }
                            else
                            {
                                xPerson.AlternatePersonID = LincPerson.AFN;
                            }
                        }
                        if (xPerson.IncFSID == true && string.IsNullOrEmpty(xPerson.FSID) == false)
                        {
                            mupdated = true;
                        }
                        else
                        {
                            if (AdvancedExport != 3)
                            {
                                xPerson.FSID = LincPerson.FSID;
                            }
                            else
                            {
                                xPerson.AlternatePersonID = LincPerson.FSID;
                            }
                        }
                        /* 19.0c5 - add MarriageYear to update person properties */
                        if (xPerson.IncMarriage == false)
                        {
                            // An excluded MarriageYear takes the linked record's value, and again
                            // mupdated is not affected.
                            xPerson.MarriageYear = LincPerson.MarriageYear;
                        }

                        if (xPerson.IncMedia == true)
                        {
                            // Media is judged the same way in both branches: included with at
                            // least one item.
                            if (xPerson.Media.Count > 0)
                            {
                                mupdated = true;
                            }
                        }
                    }                                        
                    // Lengths are capped after both branches, so values copied from the linked
                    // record are limited as well: 120 for name parts, 100 for the year texts, 50
                    // for RefNo and 20 for AFN and FSID. BirthLoc, DeathLoc and MarriageYear get
                    // no cap here.
                    xPerson.Prefix = LimitStringLength(xPerson.Prefix, 120);
                    xPerson.Suffix = LimitStringLength(xPerson.Suffix, 120);
                    xPerson.NickName = LimitStringLength(xPerson.NickName, 120);
                    xPerson.Surname = LimitStringLength(xPerson.Surname, 120);
                    xPerson.Given = LimitStringLength(xPerson.Given, 120);
                    xPerson.BirthYear = LimitStringLength(xPerson.BirthYear, 100);
                    xPerson.DeathYear = LimitStringLength(xPerson.DeathYear, 100);
                    xPerson.RefNo = LimitStringLength(xPerson.RefNo, 50);
                    xPerson.AFN = LimitStringLength(xPerson.AFN, 20);
                    xPerson.FSID = LimitStringLength(xPerson.FSID, 20);

                    // Titles are removed from the capped Given before QuoteDoubler runs on it, so
                    // the doubling works on the final name text.
                    xPerson.Given = xPerson.GivenNameSansTitles();                
                    xPerson.Surname = TextUtils.QuoteDoubler(xPerson.Surname);
                    xPerson.Given = TextUtils.QuoteDoubler(xPerson.Given);
                    xPerson.Prefix = TextUtils.QuoteDoubler(xPerson.Prefix);
                    xPerson.Suffix = TextUtils.QuoteDoubler(xPerson.Suffix);
                    // These four are emptied for every exported person, whatever the Inc flags
                    // chose above. mupdated can still be true because of IncNickname even though
                    // NickName is now empty.
                    xPerson.MarriedNames = "";
                    xPerson.AltSurnames = "";
                    xPerson.NickName = "";
                    xPerson.Alias = "";
                    xPerson.BirthYear = TextUtils.QuoteDoubler(xPerson.BirthYear);
                    xPerson.DeathYear = TextUtils.QuoteDoubler(xPerson.DeathYear);
                    xPerson.MarriageYear = TextUtils.QuoteDoubler(xPerson.MarriageYear);
                    xPerson.RefNo = TextUtils.QuoteDoubler(xPerson.RefNo);
                    xPerson.AFN = TextUtils.QuoteDoubler(xPerson.AFN);
                    xPerson.BirthLoc = TextUtils.QuoteDoubler(xPerson.BirthLoc);
                    xPerson.DeathLoc = TextUtils.QuoteDoubler(xPerson.DeathLoc);
                    xPerson.MarriageLoc = TextUtils.QuoteDoubler(xPerson.MarriageLoc);
                    lngMRIN = 0;

                    // ExportPerson receives the prepared person and the mupdated flag. Only a
                    // positive return is recorded below; any other value leaves the person out of
                    // both maps.
                    lngMRIN = ExportPerson(xPerson, mupdated);

                    if (lngMRIN > 0)
                    {
                        // Both maps are keyed by the Fenvalix PersonID. The first maps to the
                        // value ExportPerson returned, the second to LinkedID as it reads after
                        // the call. The family stage indexes the second map by the IDs chosen in
                        // the husband/wife dialog, so a person whose export returned 0 or less has
                        // no entry there.
                        mtransPersIDtoID.Add(TextUtils.ObjectToLong(xPerson.PersonID.ToString()), lngMRIN);
                        mtransPersIDtoIDIR.Add(TextUtils.ObjectToLong(xPerson.PersonID.ToString()), TextUtils.ObjectToLong(xPerson.LinkedID));
                        // Passes the same PersonID and LinkedID pair back to SyncExport so its own
                        // records carry the Legacy ID.
                        SyncExport.UpdateRINSbyFenvalixID(xPerson.PersonID.ToString(), xPerson.LinkedID);
                    }

                    /* enter source records */
                    var ecntr = 0;
                    foreach (DocumentEventModel xEvent in SyncExport.Events)
                    {
                        if (xEvent.Include)
                        {
                            ecntr++;
                        }
                    }

                    // The name citation is added only when a source was exported and the person
                    // has IncCiteName set.
                    if (lngSourceID > 0 && xPerson.IncCiteName)
                    {
                        var xepm = new EventPersonModel { FenvalixPersonID = xPerson.PersonID };
                        // A filing reference is attached only when the document has a
                        // PersonalFileID; otherwise IncFilingRef is false.
                        if (string.IsNullOrEmpty(SyncExport.Document.PersonalFileID) == false)
                        {
                            xepm.IncFilingRef = true;
                            xepm.FilingRef = SyncExport.Document.PersonalFileID;
                        }
                        else
                        {
                            xepm.IncFilingRef = false;
                        }
                        // The model starts with an empty detail and with no comment or media.
                        // SourceDetail is replaced only when the export has events.
                        xepm.SrcDetail.IncSrcComment = false;
                        xepm.SrcDetail.IncSrcDetail = true;
                        xepm.SrcDetail.SourceDetail = "";
                        xepm.SrcDetail.SourceDetailComment = "";
                        xepm.SrcDetail.IncSrcMedia = false;
                        if (SyncExport.Events.Count > 0)
                        {
                            // SyncExport is passed by reference, so FindSrcDetail works on the
                            // same export object this method is walking.
                            xepm.SrcDetail.SourceDetail = FindSrcDetail(ref SyncExport, xPerson.PersonID);
                        }
                        // The citation is built after the detail and filing reference are set,
                        // because GetFullCitation receives this same model by reference.
                        xepm.SrcDetail.FullCitation = GetFullCitation(lngSourceID, ref xepm);
                        // CiteMedia is checked for null before Count, so a missing media list just
                        // leaves IncSrcMedia false.
                        if (SyncExport.CiteMedia != null && SyncExport.CiteMedia.Count > 0)
                        {
                            xepm.SrcDetail.IncSrcMedia = true;
                            xepm.SrcDetail.SourceDetailMedia = SyncExport.CiteMedia;
                        }
                        // The detail is attached to the Legacy record named by LinkedID, passing 1
                        // here and 0 in the unspecified citation below.
                        AddSourceDetail(lngSourceID, TextUtils.ObjectToInt(xPerson.LinkedID), 1, xepm);
                    }
                    // This second citation is independent of the first, so a person with both
                    // flags set gets two details. It adds the person's own comment and always sets
                    // SourceDetail, using an empty string when there are no events.
                    if (lngSourceID > 0 && xPerson.IncCiteUnspecified)
                    {
                        var xepm = new EventPersonModel { FenvalixPersonID = TextUtils.ObjectToInt(xPerson.PersonID) };
                        xepm.SrcDetail.IncSrcComment = true;
                        xepm.SrcDetail.SourceDetailComment = xPerson.citeunspecifiedcomment;
                        if (string.IsNullOrEmpty(SyncExport.Document.PersonalFileID) == false)
                        {
                            xepm.IncFilingRef = true;
                            xepm.FilingRef = SyncExport.Document.PersonalFileID;
                        }
                        else
                        {
                            xepm.IncFilingRef = false;
                        }
                        xepm.SrcDetail.IncSrcDetail = true;
                        xepm.SrcDetail.IncSrcMedia = false;
                        if (SyncExport.CiteMedia != null && SyncExport.CiteMedia.Count > 0)
                        {
                            xepm.SrcDetail.IncSrcMedia = true;
                            xepm.SrcDetail.SourceDetailMedia = SyncExport.CiteMedia;
                        }
                        if (SyncExport.Events.Count > 0)
                        {
                            xepm.SrcDetail.SourceDetail = FindSrcDetail(ref SyncExport, TextUtils.ObjectToInt(xPerson.PersonID));
                        }
                        else
                        {
                            xepm.SrcDetail.SourceDetail = "";
                        }
                        xepm.SrcDetail.FullCitation = GetFullCitation(lngSourceID, ref xepm);
                        AddSourceDetail(lngSourceID, TextUtils.ObjectToInt(xPerson.LinkedID), 0, xepm);
                    }

                }
                // The increment sits outside the Include test, which keeps cntr aligned with
                // ExternalDBPeople for excluded persons too.
                cntr++;
            }

            // The index starts at -1 and is raised before the Include test, so it always equals
            // the event's position in SyncExport.Events. The third event, included or not, has
            // index 2, and that index is what ExportEvent and the log messages use.
            intEventIndex = -1;
            foreach (DocumentEventModel xEvent in SyncExport.Events)
            {
                intEventIndex++;
                if (xEvent.Include == true)
                {
                    byte ididt;
                    // An event with a blank name is not exported; it goes to the warning at the
                    // end of this block.
                    if (string.IsNullOrEmpty(xEvent.EventTypeName) == false)
                    {
                        // Only types above Unspecified are renamed, each to its matching
                        // LegacyEventNames entry, and MedicalEvent maps to the CaesareanSection
                        // entry. A type with no case here keeps its own name.
                        if (xEvent.FenvalixEventType > EFenvalixEventType.Unspecified)
                        {
                            switch (xEvent.FenvalixEventType)
                            {
                                case EFenvalixEventType.MedicalEvent:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.CaesareanSection];
                                    break;

                                case EFenvalixEventType.Common:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Common];
                                    break;

                                case EFenvalixEventType.Unclassified:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Unclassified];
                                    break;

                                case EFenvalixEventType.Consanguinity:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Consanguinity];
                                    break;

                                /* Birth Event Classes */
                                case EFenvalixEventType.LiveBirth:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.LiveBirth];
                                    break;

                                case EFenvalixEventType.FetalDeath:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.FetalDeath];
                                    break;

                                case EFenvalixEventType.MultipleBirth:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.MultipleBirth];
                                    break;

                                case EFenvalixEventType.IllegitimateBirth:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.IllegitimateBirth];
                                    break;

                                case EFenvalixEventType.Miscarriage:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Miscarriage];
                                    break;

                                case EFenvalixEventType.StillBirth:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.StillBirth];
                                    break;

                                case EFenvalixEventType.DoT:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.DoT];
                                    break;

                                case EFenvalixEventType.LegalBirthEvent:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.LegalBirthEvent];
                                    break;

                                case EFenvalixEventType.Adoption:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Adoption];
                                    break;

                                /* Marriage Event Classes */
                                case EFenvalixEventType.MarriageIntention:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.MarriageIntention];
                                    break;

                                case EFenvalixEventType.MarriageSettlement:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.MarriageSettlement];
                                    break;

                                case EFenvalixEventType.MarriageContract:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.MarriageContract];
                                    break;

                                case EFenvalixEventType.Banns:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Banns];
                                    break;

                                case EFenvalixEventType.Licence:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Licence];
                                    break;

                                case EFenvalixEventType.Trothal:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Trothal];
                                    break;

                                case EFenvalixEventType.Wedding:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Wedding];
                                    break;

                                case EFenvalixEventType.Divorce:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Divorce];
                                    break;

                                case EFenvalixEventType.Coroners:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Coroners];
                                    break;

                                case EFenvalixEventType.Burial:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Burial];
                                    break;

                                case EFenvalixEventType.Inquest:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Inquest];
                                    break;

                                case EFenvalixEventType.Cremation:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Cremation];
                                    break;

                                case EFenvalixEventType.Probate:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Probate];
                                    break;

                                case EFenvalixEventType.Graduation:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Graduation];
                                    break;

                                case EFenvalixEventType.Dictionary:
                                    xEvent.EventTypeName = LegacyEventNames[ETypeRefDetail.Dictionary];
                                    break;

                                default:
                                    break;
                            }
                        }
                        // Set only when a baptism or christening is sent as an individual event;
                        // it is passed to GetEventType below.
                        var lUseLegacyBaptism = false;
                        // Names are matched case-sensitively against Birth, Death, Christening or
                        // Baptism, Burial or Buried, and Marriage. Any other name, including most
                        // names set by the switch above, becomes an individual event.
                        if (string.Compare(xEvent.EventTypeName, "Birth", false) == 0)
                        {
                            ididt = IDERTYPE_BIRTH;
                        }
                        else if (string.Compare(xEvent.EventTypeName, "Death", false) == 0)
                        {
                            ididt = IDERTYPE_DEATH;
                        }
                        else if (string.Compare(xEvent.EventTypeName, "Christening", false) == 0
                            || string.Compare(xEvent.EventTypeName, "Baptism", false) == 0)
                        {
                            // Choose between Baptism and Christening based on user's choice at start of export
                            if (string.Compare(xEvent.EventTypeName, "Baptism", false) == 0)
                            {
                                // Fenvalix Baptism event has arrived.
                                if (mbLegacyUseBaptism)
                                {
                                    // Use Legacy Baptism.
                                    ididt = IDERTYPE_BAPTISM;
                                }
                                else
                                {
                                    // Use Legacy Christening.
                                    ididt = IDERTYPE_INDIV_EVENTS;
                                    // With mbLegacyUseBaptism true, Baptism goes to the baptism
                                    // type and Christening becomes an individual event. With it
                                    // false the roles swap, and Baptism becomes the individual
                                    // event. In either individual-event case lUseLegacyBaptism is
                                    // set to true.
                                    lUseLegacyBaptism = true;
                                }
                            }
                            else
                            {
                                // Fenvalix Christening event has arrived.
                                if (mbLegacyUseBaptism)
                                {
                                    // Map Christening (non-Fenvalix) to Individual Event.
                                    ididt = IDERTYPE_INDIV_EVENTS;
                                    // This is the Christening side of the same swap: it becomes an
                                    // individual event only when mbLegacyUseBaptism is true.
                                    lUseLegacyBaptism = true;
                                }
                                else
                                {
                                    // Use Legacy Baptism.
                                    ididt = IDERTYPE_BAPTISM;
                                }
                            }
                        }
                        else if (string.Compare(xEvent.EventTypeName, "Burial", false) == 0
                            || string.Compare(xEvent.EventTypeName, "Buried", false) == 0)
                        {
                            ididt = IDERTYPE_BURIAL;
                        }
                        else if (string.Compare(xEvent.EventTypeName, "Marriage", false) == 0)
                        {
                            ididt = IDERTYPE_MARRIAGE;
                        }
                        else
                        {
                            // Every unmatched name shares the individual-event type, and the
                            // specific type is left to GetEventType.
                            ididt = IDERTYPE_INDIV_EVENTS;
                        }

                        // Determine Event Type based on cloozeventtypeid
                        var lngIDET = GetEventType(xEvent, lUseLegacyBaptism);

                        // A non-positive result from GetEventType skips the event without a log
                        // entry. Marriages go to ExportMarriage with the event object itself;
                        // every other event goes to ExportEvent by index, which is why
                        // intEventIndex must match the list position.
                        if (lngIDET > 0)
                        {
                            if (ididt != IDERTYPE_MARRIAGE)
                            {
                                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Exporting Event: {0}", SyncExport.Events[intEventIndex].EventTypeName), TechInfo = string.Format("EIndex: {0}, IDType: {1}, IDET: {2}, IDSR: {3}", intEventIndex, ididt, lngIDET, lngSourceID), TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                                // The log's TechInfo records the index, the record type, the event
                                // type and the source ID, and these are the same values passed to
                                // ExportEvent.
                                ExportEvent(SyncExport, intEventIndex, lngIDET, ididt, lngSourceID);
                            }
                            else
                            {
                                Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Exporting Marriage Event: {0}", SyncExport.Events[intEventIndex].EventTypeName), TechInfo = string.Format("EIndex: {0}, IDType: {1}, IDET: {2}, IDSR: {3}", intEventIndex, ididt, lngIDET, lngSourceID), TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                                var ere = SyncExport.Events[intEventIndex];
                                ExportMarriage(SyncExport, ere, lngIDET, ididt, lngSourceID);
                            }
                        }
                    }
                    else
                    {
                        // Only events that are included but have no name reach this warning;
                        // excluded events are skipped silently.
                        Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = "Export of event failed because event name was blank.", TechInfo = string.Format("Event Type ID: {0}", xEvent.EventTypeID), TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                    }
                }
            }

            /* Export family data */
            foreach (Family xFamily in SyncExport.FamilyList)
            {
                // The member count only chooses the log text. Both paths continue into the
                // processing below, including families with a single member.
                if (xFamily.Count > 1)
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Setting up Marriages and Parent/Child relationships (families) for '{0}'.", TextUtils.QuoteDoubler(xFamily.FamilyName)), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                }
                else
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Skipped Family '{0}' due to insufficient number of family members ({1}).", TextUtils.QuoteDoubler(xFamily.FamilyName), xFamily.Count), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                }
                // All lookup results are reset for each family. llngFather1 and llngFather2 hold
                // the RIN of the first and second parent in member order, whatever their sex,
                // while lngFather and lngMother hold the resolved husband and wife.
                long llngFather1 = 0;
                long llngFather2 = 0;
                string lstrFatherPA = "";
                string lstrMotherPA = "";
                string lstrFName = "";
                string lstrSex = "";
                var lintTitle = 0;
                long lngFather = 0;
                long lngHusband = 0;
                long lngMother = 0;
                long lngTestRIN = 0;
                long lngDuplicateRIN = 0;
                long lngRINaqc = 0;

                // A positive MRIN means the family already has a Legacy marriage record. The code
                // here only fills its empty spouse slots and links children; it never creates a
                // new record.
                if (xFamily.MRIN > 0)
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("{0} family is already in Legacy.", xFamily.FamilyName), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                    /* at least one parent already exists, so use existing one */
                    foreach (FamilyMember xMember in xFamily)
                    {
                        // Only active parents with a positive FenvalixID count, and only the first
                        // two of them; any further parent is ignored.
                        if (SyncExport.IsActivePerson(xMember.FenvalixID) && string.Compare(xMember.FamilyPsn, "Parent", false) == 0 && xMember.FenvalixID > 0)
                        {
                            if (llngFather1 == 0)
                            {
                                llngFather1 = xMember.RIN;
                                // getIRdetails reads the parent's record. The sex code it returns
                                // lands in lstrFName here and is matched case-sensitively to M or
                                // F. A parent with any other code stays unassigned until the
                                // fill-in step below.
                                getIRdetails(llngFather1, ref lstrFatherPA, ref lstrMotherPA, ref lintTitle, ref lstrFName, ref lngTestRIN, ref lngDuplicateRIN);
                                if (llngFather1 > 0)
                                {
                                    if (string.Compare(lstrFName, "M", false) == 0)
                                    {
                                        // Checking the other slot keeps one RIN from being used as
                                        // both husband and wife.
                                        if (lngFather == 0 && lngMother != llngFather1)
                                        {
                                            lngFather = llngFather1;
                                        }
                                    }
                                    else if (string.Compare(lstrFName, "F", false) == 0)
                                    {
                                        if (lngMother == 0 && lngFather != llngFather1)
                                        {
                                            lngMother = llngFather1;
                                        }
                                    }
                                }
                            }
                            else if (llngFather2 == 0)
                            {
                                llngFather2 = xMember.RIN;
                                getIRdetails(llngFather2, ref lstrFatherPA, ref lstrMotherPA, ref lintTitle, ref lstrSex, ref lngTestRIN, ref lngDuplicateRIN);
                                if (llngFather2 > 0)
                                {
                                    if (string.Compare(lstrSex, "M", false) == 0)
                                    {
                                        if (lngFather == 0 && lngMother != llngFather2)
                                        {
                                            lngFather = llngFather2;
                                        }
                                    }
                                    else if (string.Compare(lstrSex, "F", false) == 0)
                                    {
                                        if (lngMother == 0 && lngFather != llngFather2)
                                        {
                                            lngMother = llngFather2;
                                        }
                                    }
                                }
                            }
                        }
                    }

                    long llngMotherRIN = 0;
                    long lngRINtch = 0;

                    // Parents whose sex code did not settle a slot now fill whichever slot is
                    // still empty, father first. Example: a first parent with "?" and a second
                    // with "F" gives the mother from the second parent, and then the father from
                    // the first.
                    if (llngFather1 > 0 || llngFather2 > 0)
                    {
                        if (llngFather1 > 0 && llngFather1 != lngFather && llngFather1 != lngMother)
                        {
                            if (lngFather == 0)
                            {
                                lngFather = llngFather1;
                            }
                            else if (lngMother == 0)
                            {
                                lngMother = llngFather1;
                            }
                        }
                        if (llngFather2 > 0 && llngFather2 != lngFather && llngFather2 != lngMother)
                        {
                            if (lngFather == 0)
                            {
                                lngFather = llngFather2;
                            }
                            else if (lngMother == 0)
                            {
                                lngMother = llngFather2;
                            }
                        }
                        // getMRdetails reads the existing husband and wife RINs. If it fails, a
                        // warning is logged and no spouse is written, but the children are still
                        // linked below.
                        if (getMRdetails(xFamily.MRIN, ref lngHusband, ref lstrFatherPA, ref lstrMotherPA, ref llngMotherRIN, ref lstrFName, ref lstrSex) == false)
                        {
                            /* error */
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Processing Family: {0}", xFamily.FamilyName) + Environment.NewLine + string.Format("Error reading marriage record for MRIN {0}.", xFamily.MRIN), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                        }
                        else
                        {
                            // With both slots empty, each resolved parent is written into its
                            // slot; a parent that is still 0 is not written.
                            if (lngHusband == 0 && llngMotherRIN == 0)
                            {
                                if (lngFather > 0)
                                {
                                    lngHusband = lngFather;
                                    UpdateMRRec(xFamily.MRIN, lngHusband, "Husb");
                                }
                                if (lngMother > 0)
                                {
                                    llngMotherRIN = lngMother;
                                    UpdateMRRec(xFamily.MRIN, llngMotherRIN, "Wife");
                                }
                            }
                            else if (lngHusband == 0 || llngMotherRIN == 0)
                            {
                                // With one slot empty, the parent who is not already the spouse
                                // fills it. Example: the wife is 17, lngFather is 17 and lngMother
                                // is 23, so 17 is already the wife and 23 is written as husband.
                                if (lngHusband == 0)
                                {
                                    /* husband is unknown */
                                    if (lngFather == llngMotherRIN)
                                    {
                                        lngHusband = lngMother;
                                        UpdateMRRec(xFamily.MRIN, lngHusband, "Husb");
                                    }
                                    else
                                    {
                                        lngHusband = lngFather;
                                        UpdateMRRec(xFamily.MRIN, lngHusband, "Husb");
                                    }
                                }
                                else if (llngMotherRIN == 0)
                                {
                                    /* wife is unknown */
                                    if (lngMother == lngHusband)
                                    {
                                        // This mirrors the husband case: if the resolved mother is
                                        // already the husband, the other parent becomes the wife.
                                        llngMotherRIN = lngFather;
                                        UpdateMRRec(xFamily.MRIN, llngMotherRIN, "Wife");
                                    }
                                    else
                                    {
                                        llngMotherRIN = lngMother;
                                        UpdateMRRec(xFamily.MRIN, llngMotherRIN, "Wife");
                                    }
                                }
                            }
                            else
                            {
                                // When both slots are already filled, nothing is changed. A parent
                                // RIN found in neither slot only raises a warning.
                                if (lngFather > 0 && lngFather != lngHusband && lngFather != llngMotherRIN)
                                {
                                    // mismatch
                                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Processing Family: {0}", xFamily.FamilyName) + Environment.NewLine + string.Format("Conflict exists:  MRIN {0} with RINs {1} and {2} does not contain {3}.", xFamily.MRIN, lngHusband, llngMotherRIN, lngFather), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                                }
                                if (lngMother > 0 && lngMother != lngHusband && lngMother != llngMotherRIN)
                                {
                                    // mismatch
                                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Processing Family: {0}", xFamily.FamilyName) + Environment.NewLine + string.Format("Conflict exists:  MRIN {0} with RINs {1} and {2} does not contain {3}.", xFamily.MRIN, lngHusband, llngMotherRIN, lngMother), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                                }
                            }
                        }
                    }
                    // Only active members with a positive FenvalixID and the position Child are
                    // linked to this MRIN.
                    foreach (FamilyMember xMember in xFamily)
                    {
                        /* Set up parent/child relationship */
                        if (SyncExport.IsActivePerson(xMember.FenvalixID) && xMember.FenvalixID > 0 && string.Compare(xMember.FamilyPsn, "Child", false) == 0)
                        {
                            // CR_Exists stops a second child link being made for the same child
                            // and marriage when the export runs again.
                            if (CR_Exists(xMember.RIN, xFamily.MRIN, ref lngRINtch) == false)
                            {
                                // The child's order comes from SyncExport.GetSortedBirth. The
                                // child's preferred parents are then set to this family, with
                                // false passed as the last argument.
                                AddCRRec(xMember.RIN, xFamily.MRIN, SyncExport.GetSortedBirth(xMember.FenvalixID));
                                UpdateIRPrefParents(xFamily.MRIN, xMember.RIN, false);
                            }
                        }
                    }
                }
                else
                {
                    Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Information, Description = string.Format("Starting new {0} family.", TextUtils.QuoteDoubler(xFamily.FamilyName)), TechInfo = "", TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                    /* brand new family */
                    int iFatherIndex = 0, iMotherIndex = 0;

                    // ere collects one person entry per family member and is handed to AddMRRec by
                    // reference.
                    var ere = new DocumentEventModel { EventPersons = new List<EventPersonModel>(), IncMedia = false };
                    foreach (FamilyMember xMember in xFamily)
                    {
                        // Every member is added, active or not, as primary and with no citation
                        // parts.
                        var lepm = new EventPersonModel { FenvalixPersonID = xMember.FenvalixID, Include = true, Primary = true };
                        lepm.SrcDetail.IncSrcComment = false;
                        lepm.SrcDetail.IncSrcDetail = false;
                        lepm.SrcDetail.IncSrcMedia = false;
                        lepm.IncFilingRef = false;
                        ere.EventPersons.Add(lepm);
                        // Unlike the existing-family branch, this test does not require a positive
                        // FenvalixID.
                        if (SyncExport.IsActivePerson(xMember.FenvalixID) && string.Compare(xMember.FamilyPsn, "Parent", false) == 0)
                        {
                            if (llngFather1 == 0)
                            {
                                // iFatherIndex and iMotherIndex hold the FenvalixIDs of the first
                                // and second parent and are passed to the husband/wife dialog.
                                llngFather1 = xMember.RIN;
                                /* 8/18/2015 - Add support for default father choice */
                                iFatherIndex = TextUtils.ObjectToInt(xMember.FenvalixID);

                                getIRdetails(llngFather1, ref lstrFatherPA, ref lstrMotherPA, ref lintTitle,
                                    ref lstrFName, ref lngTestRIN, ref lngDuplicateRIN);
                                // The first parent goes straight into the slot given by its sex
                                // code; any other code leaves both slots empty.
                                if (llngFather1 > 0)
                                {
                                    if (string.Compare(lstrFName, "M", false) == 0)
                                    {
                                        lngFather = llngFather1;
                                    }
                                    else if (string.Compare(lstrFName, "F", false) == 0)
                                    {
                                        lngMother = llngFather1;
                                    }
                                }
                            }
                            else if (llngFather2 == 0)
                            {
                                llngFather2 = xMember.RIN;
                                /* 8/18/2015 - Add support for default father choice */
                                iMotherIndex = TextUtils.ObjectToInt(xMember.FenvalixID);

                                getIRdetails(llngFather2, ref lstrFatherPA, ref lstrMotherPA, ref lintTitle,
                                    ref lstrSex, ref lngTestRIN, ref lngDuplicateRIN);
                                if (llngFather2 > 0)
                                {
                                    // The second parent is matched case-insensitively, and it
                                    // moves to the other slot if its own is taken. Example: when
                                    // both parents are M, the first becomes father and the second
                                    // mother.
                                    if (string.Compare(lstrSex, "M", true) == 0)
                                    {
                                        if (lngFather == 0)
                                        {
                                            lngFather = llngFather2;
                                        }
                                        else
                                        {
                                            if (lngMother == 0)
                                            {
                                                lngMother = llngFather2;
                                            }
                                        }

                                    }
                                    else if (string.Compare(lstrSex, "F", true) == 0)
                                    {
                                        if (lngMother == 0)
                                        {
                                            lngMother = llngFather2;
                                        }
                                        else
                                        {
                                            if (lngFather == 0)
                                            {
                                                lngFather = llngFather2;
                                            }
                                        }

                                    }
                                }
                            }
                        }
                    }
                    // With no parent found, a blank person is created to act as husband so that a
                    // marriage record can still be made for the children.
                    if (llngFather1 == 0 && llngFather2 == 0)
                    {
                        try
                        {
                            /* need to drop marriage record in place for child adoption */
                            if (ere.EventPersons.Count > 0)
                            {
                                /* 8/21/2014 - drop parent record in place */
                                var xPerson = new CPerson { Surname = "", Given = "" };
                                // ere has one entry per member, so the placeholder is created
                                // whenever the family has any members.
                                xPerson.Surname = "";
                                xPerson.Given = "";
                                xPerson.Prefix = "";
                                xPerson.Suffix = "";
                                xPerson.MarriedNames = "";
                                xPerson.AltSurnames = "";
                                xPerson.NickName = "";
                                xPerson.Alias = "";
                                xPerson.BirthYear = "";
                                xPerson.DeathYear = "";
                                xPerson.MarriageYear = "";
                                xPerson.RefNo = "";
                                xPerson.AFN = "";
                                xPerson.FSID = "";
                                // The new record's LinkedID is read back from the same CPerson and
                                // becomes the husband; the wife stays 0.
                                AddPersonToLegacy(xPerson);
                                lngFather = TextUtils.ObjectToInt(xPerson.LinkedID);
                                lngMother = 0;
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure is only logged, and AddMRRec below still runs with
                            // whatever lngFather and lngMother hold.
                            Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = string.Format("Error exporting parent record (unknown case).", Array.Empty<object>()), TechInfo = "", exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.DocumentExport : EDataTransferType.InformationExport });
                        }
                    }
                    else if (llngFather1 > 0 && llngFather2 == 0)
                    {
                        // a mother still possible
                        if (lngFather == 0 && lngMother == 0)
                        {
                            // ask user for clarification
                            var hwv = new HusbandWifeView { Owner = Application.Current.MainWindow };
                            // Only one parent was found, and its sex code was neither M nor F, so
                            // the user is asked through a modal dialog; iMotherIndex is still 0
                            // here. IsFather on the first parent's ID decides which slot it fills.
                            hwv.ShowModal(SyncExport, xFamily, iFatherIndex, iMotherIndex);
                            if (hwv.IsFather(iFatherIndex) == false)
                            {
                                lngMother = llngFather1;
                            }
                            else
                            {
                                lngFather = llngFather1;
                            }
                            // The owner is cleared after closing so the dialog no longer refers to
                            // the main window.
                            hwv.Close();
                            hwv.Owner = null;
                        }
                    }
                    else if (lngFather == 0 || lngMother == 0)
                    {
                        // This branch is reached only with two parents, since a second parent is
                        // recorded only after the first, and with at least one slot still empty.
                        // When both slots are empty the user is asked.
                        if (lngFather == 0 && lngMother == 0)
                        {
                            // ask user for clarification
                            var hwv = new HusbandWifeView();
                            hwv.Owner = Application.Current.MainWindow;
                            hwv.ShowModal(SyncExport, xFamily, iFatherIndex, iMotherIndex);
                            // The dialog's chosen IDs are looked up in mtransPersIDtoIDIR, so they
                            // must be PersonIDs that were exported with a positive result earlier
                            // in this call. The values stored there are those persons' LinkedIDs.
                            lngFather = mtransPersIDtoIDIR[hwv.FatherID];
                            lngMother = mtransPersIDtoIDIR[hwv.MotherID];
                            hwv.Close();
                            hwv.Owner = null;
                            hwv = null;
                        }
                        // The empty slot is filled by elimination. Example: llngFather1 is 10,
                        // llngFather2 is 20 and lngMother is 10, so the father becomes 20 and the
                        // mother stays 10.
                        if (lngFather == 0)
                        {
                            if (lngMother == llngFather1)
                            {
                                lngFather = llngFather2;
                                lngMother = llngFather1;
                            }
                            else
                            {
                                lngFather = llngFather1;
                                lngMother = llngFather2;
                            }
                        }
                        else if (lngMother == 0)
                        {
                            // This is the wife-side mirror: the mother is whichever parent RIN is
                            // not already the father.
                            if (lngFather == llngFather1)
                            {
                                lngMother = llngFather2;
                            }
                            else
                            {
                                lngMother = llngFather1;
                            }
                        }
                    }

                    // The new MRIN is stored on the family, so the caller sees it. lngRINaqc is
                    // filled through the same reference and reused by CR_Exists below.
                    xFamily.MRIN = AddMRRec(lngFather, lngMother, lngSourceID, ref ere, ref lngRINaqc, bSecondaryOnly);

                    if (lngFather > 0)
                    {
                        // Each non-zero spouse gets this marriage set as preferred; a spouse that
                        // is 0 is left alone.
                        UpdateIRPrefMR(xFamily.MRIN, lngFather, bSecondaryOnly);
                    }
                    if (lngMother > 0)
                    {
                        UpdateIRPrefMR(xFamily.MRIN, lngMother, bSecondaryOnly);
                    }

                    foreach (FamilyMember xMember in xFamily)
                    {
                        // Unlike the existing-family branch, this test does not require a positive
                        // FenvalixID before linking the child.
                        if (SyncExport.IsActivePerson(xMember.FenvalixID) && string.Compare(xMember.FamilyPsn, "Child", false) == 0)
                        {
                            if (CR_Exists(xMember.RIN, xFamily.MRIN, ref lngRINaqc) == false)
                            {
                                AddCRRec(xMember.RIN, xFamily.MRIN, SyncExport.GetSortedBirth(xMember.FenvalixID));
                                UpdateIRPrefParents(xFamily.MRIN, xMember.RIN, bSecondaryOnly);
                            }
                        }
                    }
                }
            }

            // Reaching this point always returns true; an exception outside the placeholder
            // block's catch ends the method before it gets here.
            return true;
        }

        #endregion

    }
}
