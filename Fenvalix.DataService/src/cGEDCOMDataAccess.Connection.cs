/*
 * Builds a GEDCOM document for export from a sync-export request and manages the GEDCOM reader
 * that backs this data access class. BuildExportDocument first calls ClearLists to reset the
 * shared People list, link lists, family dictionaries and GEDFile, then registers the included
 * people. It exports the repository and then the source, linking the source to the repository ID,
 * and then the families. Next it attaches marriage events to matching or newly created family
 * records, and then it exports each person with merged names, alternate names, events, media and
 * family links. Individuals, families, repository and source are added to GEDFile in that order.
 * ConnectionOpen, ConnectionClose and ConnectionStateGet open, close and report on gedcomReader,
 * using the cached header for its character encoding.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Devart.Data.SQLite;

using Fenvalix.Common;
using System.IO;
using System;
using System.Windows;
using System.Xml;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region Variable declarations
        #endregion

        /// <summary>
        /// Moves a non-empty event description into the note, address or place, depending on the
        /// event type, and then blanks the description; an empty description leaves all four values
        /// untouched. For example, outside LegacyFamilyTreeMember, with place "" and description
        /// "12 Main St", the address becomes "12 Main St". With place "Boston", the place becomes
        /// "12 Main St, Boston".
        /// </summary>
        private void AdjustDescription(int idertype, ref string pEventDesc, ref string pEventPlace, ref string pEventAddr, ref string pEventNote)
        {
            int iCasa;
            // The category returned by GEDCOMEventTypes is tested below for the values 1, 3 and 4,
            // alongside the raw type 9.
            iCasa = GEDCOMEventTypes(idertype);
            if (string.Compare(pEventDesc, "", false) != 0)
            {
                if (idertype == 13) //Note
                {
                    pEventNote = pEventDesc;
                    pEventDesc = "";
                }
                else if (iCasa == 1 | iCasa == 3 | iCasa == 4 | idertype == 9) //ADDRESS or RESIDENCE or OCCUPATION
                {
                    // Only non-LegacyFamilyTreeMember files with no place put the text in the
                    // address; every other case folds the description into the place, in front of
                    // any existing place.
                    if (this.ExtFileType != EFileInterfaceType.LegacyFamilyTreeMember
                       && string.IsNullOrEmpty(pEventPlace))
                    {
                        pEventAddr = pEventDesc;
                    }
                    else
                    {
                        if (string.Compare(pEventPlace, "", false) == 0)
                        {
                            pEventPlace = pEventDesc;
                        }
                        else
                        {
                            pEventPlace = pEventDesc + ", " + pEventPlace;
                        }
                    }
                    pEventDesc = "";
                }
            }
        }

        /// <summary>
        /// Tests whether two pipe-separated ID lists share an entry, comparing trimmed parts
        /// without regard to case; a null or empty list on either side gives false. For example,
        /// "A1|B2" and "b2 |C3" match on B2. With limitToFirstPsn, only the first entry of each
        /// list is compared, so "A1|B2" and "B2|A1" do not match.
        /// </summary>
        private bool UIDListMatch(string uID1, string uID2, bool limitToFirstPsn)
        {
            string[] uid1Parts;
            string[] uid2Parts;

            if (!string.IsNullOrEmpty(uID1))
            {
                // RemoveEmptyEntries drops the empty parts produced by doubled or trailing pipes,
                // so "A1||B2|" yields two entries.
                uid1Parts = uID1.Split(new char[] { '|' }, System.StringSplitOptions.RemoveEmptyEntries);
            }
            else
            {
                return false;
            }
            if (!string.IsNullOrEmpty(uID2))
            {
                uid2Parts = uID2.Split(new char[] { '|' }, System.StringSplitOptions.RemoveEmptyEntries);
            }
            else
            {
                return false;
            }

            if (limitToFirstPsn)
            {
                if (string.Compare(uid1Parts[0].Trim(), uid2Parts[0].Trim(), true) == 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }

            foreach (string idpart1 in uid1Parts)
            {
                foreach (string idpart2 in uid2Parts)
                {
                    if (string.Compare(idpart1.Trim(), idpart2.Trim(), true) == 0)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Assembles the GEDCOM file for one export request and returns GEDFile, which ClearLists
        /// replaced at the start. Repository and source come first because their IDs are passed on
        /// to events and people. The family pass comes before the marriage pass so that marriage
        /// events can reuse those family records. The people are exported last, after families are
        /// processed, so that child and spouse links can be resolved against each person's XREF.
        /// </summary>
        public virtual cGEDFile BuildExportDocument(CSyncExport SyncExport)
        {
            cGedcomFamRecord FamRec = null;
            cGedcomRepositoryRecord RepoRec = null;
            cGedcomSourceRecord SourceRec = null;
            cGedcomIndividualEventStructure Event = null;
            cGedcomIndividualRecord Person;
            EventPersonModel fatherPerson = null;
            EventPersonModel motherPerson = null;
            SourceDetailModel aSourceDetailModel = null;
            // These IDs stay 0 when no repository or source is exported; the records are added to
            // the file at the end only when the ID is positive.
            Int64 lnRepoID = 0;
            Int64 lnSourceID = 0;
            mbDocumentExportInProgress = true;
            List<cGedcomFamRecord> FamList = new List<cGedcomFamRecord>();

            int iEventCount = 0;
            // These dictionaries carry alternate-name parts gathered from marriage participants.
            // They are filled during the marriage pass and read back during the person pass, where
            // they become an extra name on the individual record.
            Dictionary<string, bool> dictAltName = new Dictionary<string, bool>();
            Dictionary<string, string> dictAltGiven = new Dictionary<string, string>();
            Dictionary<string, string> dictAKASurname = new Dictionary<string, string>();
            Dictionary<string, string> dictAKAPrefix = new Dictionary<string, string>();
            Dictionary<string, string> dictAKASuffix = new Dictionary<string, string>();
            Dictionary<string, string> dictAKANote = new Dictionary<string, string>();
            List<CPerson> ExportedPeople = new List<CPerson>();

            //for marriage event
            bool HasPrimaryPerson;
            string aliasGiven = "";
            string aliasSurname = "";
            string aliasPrefix = "";
            string aliasSuffix = "";
            string aliasPersonNote = "";
            bool bHasMedia = false;
            string sMediaFilePathName = "";
            string sMediaCaption = "";
            #region Export People for this file only - this one only
            // Resets the shared People list, link lists, family and object dictionaries and
            // GEDFile, so that nothing from an earlier export leaks into this one. This must run
            // before IncludePerson.
            ClearLists();
            foreach (CPerson p in SyncExport.People)
            {
                if (p.Include)
                {
                    // Only people flagged Include are passed to IncludePerson; the person pass
                    // below iterates People, which ClearLists has just emptied.
                    IncludePerson(p);
                }
            }
            
            #region Export Repo record - if exporting Source
            if (SyncExport.IncRepos)
            {
                LogUtil.XLog(string.Format("Exporting Repository -- Name: '{0}'.",
                    SyncExport.Repository.AddrName), ELogPriority.Information);

                // ExportRepository fills RepoRec through the ref parameter; the record is added to
                // GEDFile at the end only when the returned ID is above 0.
                lnRepoID = ExportRepository(SyncExport, ref RepoRec);

                LogUtil.XLog(string.Format("Repository Exported ID={0} - Name: '{1}' .",
                    lnRepoID,
                    SyncExport.Repository.AddrName),
                    ELogPriority.Information);
            }
            #endregion

            #region Export Source record - if export events
            if (SyncExport.IncSource)
            {
                CSource aSource = SyncExport.Source;
                // The absolute value of the repository ID is stored, so a negative returned ID
                // still links as a positive one; with no repository exported, the link is 0.
                aSource.IDAR = Math.Abs(lnRepoID);  //Attach the repository to the source
                SyncExport.Source = aSource;

                LogUtil.XLog(string.Format("Exporting Source: '{0}'.",
                    aSource.SourceTitle),
                    ELogPriority.Information);

                // SourceRec is filled by reference, and lnSourceID is passed to every event and
                // person exported below.
                lnSourceID = ExportSource(SyncExport, ref SourceRec);

                LogUtil.XLog(string.Format("Source Exported ID={0} - Name: '{1}'",
                    lnSourceID,
                    aSource.SourceTitle),
                    ELogPriority.Information);
            }
            #endregion
            #endregion

            #region Export Families
            LogUtil.XLog(string.Format("---Processing FamilyList---"), ELogPriority.Information);
            iEventCount = 0;
            // Cleared again here, as well as in ClearLists, so that family tracking starts empty
            // right before ExportFamily runs for each family.
            dictNewFAM.Clear();
            dictModifiedFAM.Clear();
            foreach (Family iFamily in SyncExport.FamilyList)
            {
                // ExportFamily can return null; only non-null records are counted and kept in
                // FamList, which the marriage pass searches.
                FamRec = ExportFamily(iFamily, SyncExport);
                if (FamRec != null)
                {
                    iEventCount++;
                    FamList.Add(FamRec);
                }
            }

            LogUtil.XLog(string.Format("---{0} families processed", iEventCount), ELogPriority.Information);
            #endregion

            #region Export Marraige By Married People
            LogUtil.XLog(string.Format("---Processing Marriage Events---"), ELogPriority.Information);
            iEventCount = 0;
            // Only included marriage events with persons included are handled here; the person
            // pass skips marriage events by name, so each one is written at most once and only
            // onto a family record.
            foreach (DocumentEventModel p in SyncExport.Events)
            {
                if (p.Include && p.IncPersons 
                    && string.Compare(p.EventTypeName, "Marriage", false) == 0)
                {
                    // fID and sPersonID hold the individual XREF numbers of husband and wife; the
                    // fallback passes below treat 0 as not yet resolved.
                    long fID = 0, sPersonID = 0;
                    fatherPerson = null;
                    motherPerson = null;

                    //find husband and wife
                    foreach (EventPersonModel pm in p.EventPersons)
                    {
                        // First pass by role: a GROOM becomes the husband and a BRIDE becomes the
                        // wife, regardless of case. If several people hold the same role, the last
                        // one wins.
                        if (string.Compare(pm.Role.ToUpper(), "GROOM", false) == 0)
                        {
                            fID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                            fatherPerson = pm;
                        }
                        else if (string.Compare(pm.Role.ToUpper(), "BRIDE", false) == 0)
                        {
                            sPersonID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                            motherPerson = pm;
                        }
                    }

                    //try with no primary roles
                    if (fID == 0)
                    {
                        // Second pass, used when no GROOM was found: take a primary male who is
                        // not the BRIDE; the last such person wins.
                        foreach (EventPersonModel pm in p.EventPersons)
                        {
                            if (pm.Primary && string.Compare(pm.Role.ToUpper(), "BRIDE", false) != 0
                                && string.Compare(pm.Sex.ToUpper(), "M", false) == 0)
                            {
                                fID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                                fatherPerson = pm;
                            }
                        }
                    }

                    if (sPersonID == 0)
                    {
                        foreach (EventPersonModel pm in p.EventPersons)
                        {
                            if (pm.Primary && string.Compare(pm.Role.ToUpper(), "GROOM", false) != 0
                                && string.Compare(pm.Sex.ToUpper(), "F", false) == 0)
                            {
                                sPersonID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                                motherPerson = pm;
                            }
                        }
                    }

                    //Try with no sex
                    if (fID == 0)
                    {
                        // Last fallback, ignoring sex: take any primary person whose XREF differs
                        // from the wife's. For example, with primaries A (XREF 3) and B (XREF 7)
                        // and no roles or sex, this pass picks 7 because sPersonID is still 0. The
                        // wife pass then picks 3 because it differs from 7.
                        foreach (EventPersonModel pm in p.EventPersons)
                        {
                            if (pm.Primary && GetIndiXrefFromDict((int)pm.FenvalixPersonID) != sPersonID)
                            {
                                fID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                                fatherPerson = pm;
                            }
                        }
                    }
                    if (sPersonID == 0)
                    {
                        foreach (EventPersonModel pm in p.EventPersons)
                        {
                            if (pm.Primary && GetIndiXrefFromDict((int)pm.FenvalixPersonID) != fID)
                            {
                                sPersonID = GetIndiXrefFromDict((int)pm.FenvalixPersonID);
                                motherPerson = pm;
                            }
                        }
                    }
                    

                    // HasPrimaryPerson is reused here as a flag meaning the search should go on;
                    // it turns false when a family with this couple is found, leaving FamRec
                    // pointing at it.
                    int iKount = 0;
                    HasPrimaryPerson = true;
                    while (iKount < FamList.Count & HasPrimaryPerson)
                    {
                        //Search for family with H and W
                        if ((string.Compare(FamList[iKount].SpouseID_1, TextUtils.ObjectToString(fID), false) == 0
                             && string.Compare(FamList[iKount].SpouseID_2, TextUtils.ObjectToString(sPersonID), false) == 0)
                            ||
                            //husband and wife may be spouse 2 and 1 respectively
                            (string.Compare(FamList[iKount].SpouseID_2, TextUtils.ObjectToString(fID), false) == 0
                             && string.Compare(FamList[iKount].SpouseID_1, TextUtils.ObjectToString(sPersonID), false) == 0))
                        {
                            HasPrimaryPerson = false;
                            FamRec = FamList[iKount];
                        }
                        else
                        {
                            iKount += 1;
                        }
                    }

                    if (!HasPrimaryPerson)
                    {
                        LogUtil.XLog(string.Format("Using family for marriage event -- F{0}, HUSB: {1}   WIFE: {2}",
                            FamRec.XREF, FamRec.SpouseID_1, FamRec.SpouseID_2), ELogPriority.Information);
                    }
                    else
                    {
                        // No family matched, so a new one is made with the next family XREF. This
                        // happens even when one spouse is still 0.
                        Int64 iNextXREF = TextUtils.ObjectToLong(GetNextFAMXREF());
                        LogUtil.XLog(string.Format("Created new family for marriage event -- F{0}, HUSB: {1}   WIFE: {2}",
                           iNextXREF, fID, sPersonID), ELogPriority.Information);

                        //Person not found, New family is needed
                        FamRec = new cGedcomFamRecord(
                            TextUtils.ObjectToString(iNextXREF),
                            TextUtils.ObjectToString(fID), "",
                            TextUtils.ObjectToString(sPersonID), "", "");
                        // Adding the new family to FamList lets a later marriage of the same
                        // couple find and reuse it instead of creating another.
                        FamList.Add(FamRec);
                    }

                    // Alternate names are keyed by FenvalixPersonID as text and read back by
                    // p.PersonID.ToString(), so both IDs must format the same. A person who
                    // already has an entry, as from a second included marriage with IncAltName,
                    // keeps the first one.
                    if (fatherPerson != null && fatherPerson.IncAltName
                        && !dictAltName.ContainsKey(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID)))
                    {
                        dictAltName.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), true);
                        dictAltGiven.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), fatherPerson.ActualGiven);
                        dictAKASurname.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), fatherPerson.ActualSurname);
                        dictAKAPrefix.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), fatherPerson.ActualPrefix);
                        dictAKASuffix.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), fatherPerson.ActualSuffix);
                        if (fatherPerson.IncAKANote)
                        {
                            dictAKANote.Add(TextUtils.ObjectToString(fatherPerson.FenvalixPersonID), fatherPerson.AKANote);
                        }
                    }

                    if (motherPerson != null && motherPerson.IncAltName
                        && !dictAltName.ContainsKey(TextUtils.ObjectToString(motherPerson.FenvalixPersonID)))
                    {
                        dictAltName.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), true);
                        dictAltGiven.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), motherPerson.ActualGiven);
                        dictAKASurname.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), motherPerson.ActualSurname);
                        dictAKAPrefix.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), motherPerson.ActualPrefix);
                        dictAKASuffix.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), motherPerson.ActualSuffix);
                        if (motherPerson.IncAKANote)
                        {
                            dictAKANote.Add(TextUtils.ObjectToString(motherPerson.FenvalixPersonID), motherPerson.AKANote);
                        }
                    }

                    // The marriage event is exported only when both spouses were resolved to
                    // participant models; otherwise the family may exist without the event.
                    if (motherPerson != null && fatherPerson != null)
                    {
                        cGedcomIndividualEventStructure MarriageEvent = ExportEvent(p, fatherPerson, lnSourceID, SyncExport.Document.PersonalFileID, motherPerson);
                        if (MarriageEvent != null)
                        {
                            // Each marriage event is attached to the family record, not to either
                            // individual.
                            FamRec.addevent(ref MarriageEvent);
                            iEventCount += 1;
                        }
                    }
                    LogUtil.XLog("Marriage event export was skipped when the husband, wife, or both were not included in the export.", ELogPriority.Information);
                    LogUtil.XLog("Both persons must be marked Primary people in Fenvalix marriage event, with roles defined.", ELogPriority.Information);
                }
            }

            LogUtil.XLog(string.Format("---{0} families processed", iEventCount), ELogPriority.Information);
            #endregion

            #region Export People
            // The source detail of the first event's first participant is used for every person
            // exported below, whatever events that person belongs to.
            if (SyncExport.Events != null && SyncExport.Events.Count > 0)
            {
                DocumentEventModel dem = SyncExport.Events[0];

                if (dem.EventPersons != null && dem.EventPersons.Count > 0)
                {
                    aSourceDetailModel = dem.EventPersons[0].SrcDetail;
                }
                dem = null;
            }

            // Runs after the marriage pass, so it sees the families that were created for marriage
            // events as well as the exported ones.
            ProcessFamiliesBeforeExport(ref FamList, ref SyncExport);
            foreach (CPerson p in People)
            {
                if (!string.IsNullOrEmpty(p.UniqueID))
                {
                    // For people with a UniqueID, names and sex are merged from the external
                    // database record with the same UniqueID, compared with case. A part the user
                    // did not include is replaced by the external value. For example, with
                    // IncGiven false and an external Given of "Anna", Given becomes "Anna" and
                    // IncGiven becomes true.
                    foreach (CPerson extPerson in SyncExport.ExternalDBPeople)
                    {
                        if (0 == string.Compare(extPerson.UniqueID, p.UniqueID, false))
                        {
                            if (!p.IncGiven)
                            {
                                p.Given = extPerson.Given;
                            }
                            // The include flags for given name and surname are recomputed from the
                            // final value, so an empty value clears the flag even when the user
                            // had set it.
                            p.IncGiven = !string.IsNullOrEmpty(p.Given);

                            if (!p.IncSurname)
                            {
                                p.Surname = extPerson.Surname;
                            }
                            p.IncSurname = !string.IsNullOrEmpty(p.Surname);

                            if (!p.IncPrefix)
                            {
                                p.Prefix = extPerson.Prefix;
                                // Prefix, suffix and nickname flags are recomputed only when the
                                // external value was taken, so a user-included empty value keeps
                                // its flag.
                                p.IncPrefix = !string.IsNullOrEmpty(p.Prefix);
                            }

                            if (!p.IncSuffix)
                            {
                                p.Suffix = extPerson.Suffix;
                                p.IncSuffix = !string.IsNullOrEmpty(p.Suffix);
                            }

                            if (!p.IncNickname)
                            {
                                p.NickName = extPerson.NickName;
                                p.IncNickname = !string.IsNullOrEmpty(p.NickName);
                            }

                            if (!string.IsNullOrEmpty(extPerson.Sex))
                            {//update sex
                                // Sex is taken from the external record only when the local value
                                // is empty, "?" or "U"; a known local sex is kept.
                                if (string.IsNullOrEmpty(p.Sex) || p.Sex == "?" || p.Sex == "U")
                                {
                                    p.Sex = extPerson.Sex;
                                }
                            }
                            p.IncSex = !string.IsNullOrEmpty(p.Sex);
                        }
                    }
                }

                // A person with no UniqueID gets the current UTC time as its update date before
                // export.
                if (string.IsNullOrEmpty(p.UniqueID))
                {
                    //Always update the date in this case
                    p.UpdateDate = System.DateTime.Now.ToUniversalTime();
                }

                Person = ExportPerson(p, lnSourceID, aSourceDetailModel, SyncExport.Document.PersonalFileID);

                // After ExportPerson the UniqueID is chosen as TempUniqueID if set, else "I" plus
                // TempLinkedID (for example "42" gives "I42"), else a null ID becomes "".
                if (!string.IsNullOrEmpty(p.TempUniqueID))
                {
                    p.UniqueID = p.TempUniqueID;
                }
                else if (!string.IsNullOrEmpty(p.TempLinkedID))
                {
                    p.UniqueID = "I" + p.TempLinkedID;
                }
                else if (p.UniqueID == null)
                {  //added 3/9/17 for versions < 3.7
                    p.UniqueID = "";
                }

                if (!string.IsNullOrEmpty(p.TempLinkedID))
                {
                    p.LinkedID = p.TempLinkedID;
                }

                ExportedPeople.Add(p);

                //Export other events
                iEventCount = 0;
                // HasPrimaryPerson now means an alternate name was already added for this person.
                // Both the dictionary path and the event path below set it, so each person gets at
                // most one extra name here.
                if (!dictAltName.ContainsKey(p.PersonID.ToString()))
                {
                    HasPrimaryPerson = false;
                }
                else
                {
                    HasPrimaryPerson = true;
                    aliasGiven = dictAltGiven[p.PersonID.ToString()];
                    aliasSurname = dictAKASurname[p.PersonID.ToString()];
                    aliasPrefix = dictAKAPrefix[p.PersonID.ToString()];
                    aliasSuffix = dictAKASuffix[p.PersonID.ToString()];
                    // The AKA note is optional, because it was stored only when the marriage
                    // participant had IncAKANote set.
                    aliasPersonNote = !dictAKANote.ContainsKey(p.PersonID.ToString()) ? "" : dictAKANote[p.PersonID.ToString()];
                    Person.AddName(aliasGiven, aliasSurname, aliasPrefix, aliasSuffix, aliasPersonNote);
                }
                LogUtil.XLog(string.Format("Exporting events for: {0} {1}",
                              p.Given,
                              p.Surname), ELogPriority.Information);

                foreach (DocumentEventModel De in SyncExport.Events)
                {
                    // Marriage events were already attached to families in the marriage pass, so
                    // they are skipped here.
                    if (string.Compare(De.EventTypeName, "Marriage", false) != 0) {
                    //not exported marriage event again

                    if (De.Include && De.IncPersons)
                    {
                        // The media flag is the person's own, so when it is set, all of the
                        // person's media goes onto every event exported for them.
                        bHasMedia = p.IncMedia;
                        foreach (EventPersonModel dem in De.EventPersons)
                        {
                            // Only rows where this person is a primary participant of the event
                            // produce an event on their record.
                            if (dem.FenvalixPersonID == p.PersonID && dem.Primary)
                            {
                                // The first primary event row with IncAltName supplies the
                                // alternate name when the marriage pass did not already provide
                                // one.
                                if (dem.IncAltName && !HasPrimaryPerson)
                                {
                                    HasPrimaryPerson = true;

                                    //get the alternate name for the primary person
                                    aliasPersonNote = !dem.IncAKANote ? "" : dem.AKANote;
                                    Person.AddName(
                                        dem.ActualGiven,
                                        dem.ActualSurname,
                                        dem.ActualPrefix,
                                        dem.ActualSuffix,
                                        aliasPersonNote);
                                }

                                switch (ExtFileType)
                                {
                                    // For these two file types, each primary row is exported; the
                                    // filing reference is passed only when IncFilingRef is set,
                                    // and otherwise "" is passed.
                                    case EFileInterfaceType.EAServicesFileFormat:
                                    case EFileInterfaceType.LegacyFamilyTreeMember:
                                        if (dem.IncFilingRef)
                                        {
                                            Event = ExportEvent(De, dem, lnSourceID, dem.FilingRef, null);//API: ExportEvent
                                        }
                                        else
                                        {
                                            Event = ExportEvent(De, dem, lnSourceID, "", null);//API: ExportEvent
                                        }
                                        break;
                                    case EFileInterfaceType.WindowsFamilyTree:
                                    case EFileInterfaceType.LegacyTreeWriter:
                                    case EFileInterfaceType.LegacyRootsMagic:
                                        // For these file types, a shareable event is exported only
                                        // for a primary participant, and a non-shareable one for
                                        // any participant; otherwise Event is set to null and
                                        // nothing is added.
                                        if (De.Shareable && dem.Primary || !De.Shareable)
                                        {
                                            if (dem.IncFilingRef)
                                            {
                                                Event = ExportEvent(De, dem, lnSourceID, dem.FilingRef, null);//API: ExportEvent
                                            }
                                            else
                                            {
                                                Event = ExportEvent(De, dem, lnSourceID, "", null);//API: ExportEvent
                                            }
                                        }
                                        else
                                        {
                                            Event = null;
                                        }
                                        break;
                                }

                                if (Event != null)
                                {
                                    if (bHasMedia)
                                    {
                                        // Each media item is added to the event. A blank FilePath
                                        // leaves just the file name; otherwise the two are joined,
                                        // so "C:\Photos" and "a.jpg" give "C:\Photos\a.jpg".
                                        foreach (MediaRecModel mrm in p.Media)
                                        {
                                            sMediaFilePathName = mrm.FilePath.Trim();

                                            sMediaFilePathName = (sMediaFilePathName.Length <= 0) ? mrm.FileName.Trim() : Path.Combine(sMediaFilePathName, mrm.FileName.Trim());

                                            sMediaCaption = mrm.Caption.Trim();

                                            // The event detail is read into a local, passed to
                                            // ExportEventMedia, and then assigned back so that the
                                            // event holds the result.
                                            cGedcomEventDetail eventDetail = Event.EventDetail;
                                            ExportEventMedia(eventDetail, sMediaCaption, sMediaFilePathName, mrm.FileRef.Trim());
                                            Event.EventDetail = eventDetail;
                                        }
                                    }
                                    
                                    Person.AddEvent(ref Event);
                                    iEventCount += 1;
                                }
                            }
                        }
                    }
                    }
                }
                LogUtil.XLog(string.Format("{0} Events exported for: {1} {2}",
                            Person.Events.Count,
                            p.Given,
                            p.Surname), ELogPriority.Information);

                // Child links are matched to the person by XREF text, and each match adds a
                // child-to-family link to the record.
                foreach (familyChildLink fcl in ChildLinks)
                {
                    if (fcl != null)
                    {
                        if (string.Compare(fcl.childID, Person.XREF, false) == 0)
                        {
                            Person.Children.Add(new cGedcomChildToFamilyLink(fcl.famID));
                        }
                    }
                }

                // Spouse links are matched the same way, adding one spouse-to-family link for each
                // family in which this XREF is a spouse.
                foreach (familySpouseLink fcl in SpouseLinks)
                {
                    if (fcl != null)
                    {
                        if (string.Compare(fcl.spouseID, Person.XREF, false) == 0)
                        {
                            Person.Spouses.Add(new cGedcomSpouseToFamilyLink(fcl.famID));
                        }
                    }
                }

                //Add new person to file
                GEDFile.AddIndiRecord(Person);
            }
            //In those cases where parent is not there for a fam
            AddParentToParentlessFamilies(FamList, lnSourceID);
            //Add new families to file
            foreach (cGedcomFamRecord FamRecordItem in FamList)
            {
                // Families go into the file after all individuals and after parentless families
                // have been given a parent.
                GEDFile.AddFamRecord(FamRecordItem);
            }

            // The repository and source records are added only when their export returned a
            // positive ID, matching the checks that set RepoRec and SourceRec.
            if (lnRepoID > 0)
            {
                GEDFile.AddRepoRecord(RepoRec);
            }

            if (lnSourceID > 0)
            {
                GEDFile.AddSourRecord(SourceRec);
            }

            return GEDFile;
            #endregion
        }

        /// <summary>
        /// Empties the shared lists and dictionaries used during an export and replaces GEDFile
        /// with a new instance, so a later export starts a separate document instead of adding to
        /// one already returned.
        /// </summary>
        public void ClearLists()
        {
            dictINDIXREF.Clear();
            People.Clear();
            ChildLinks.Clear();
            SpouseLinks.Clear();
            dictNewFAM.Clear();
            dictModifiedFAM.Clear();
            dictOBJE.Clear();
            GEDFile = new cGEDFile();
        }

        /// <summary>
        /// Closes the reader through ConnectionClose and reports success regardless of what that
        /// call ran into.
        /// </summary>
        public override bool Close()
        {
            ConnectionClose();
            return true;
        }

        /// <summary>
        /// Closes gedcomReader only when it exists and is not already closed; any error is logged
        /// and shown to the user, not rethrown.
        /// </summary>
        public override void ConnectionClose()
        {
            try
            {
                if (gedcomReader != null)
                {
                    if (gedcomReader.ReadState != ReadState.Closed)
                    {
                        gedcomReader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("Fenvalix encountered an error while close the GEDCOM file.",
                                "Contact Fenvalix support",
                                ex.Message, true, null);
            }
        }

        /// <summary>
        /// Used to open file
        /// </summary>
        private bool ConnectionOpen(string Connectionstring)
        {
            // Opens a reader on the given path: an empty path returns false without touching the
            // current reader. Otherwise, an open reader is closed first, and the header is parsed
            // only if none is cached in ExistingHeader. A new reader is created with the header's
            // character encoding when the header was read successfully.
            bool bIsOpen = false;
            if (Connectionstring.Length != 0)
            {
                if (gedcomReader != null)
                {
                    if (gedcomReader.ReadState != ReadState.Closed)
                    {
                        gedcomReader.Close();
                    }
                }
                if (ExistingHeader == null)
                {
                    ExistingHeader = new cGEDHeader(Connectionstring);
                }
                if (ExistingHeader.HeaderSuccessful)
                {
                    gedcomReader = new GedcomReader(Connectionstring, ExistingHeader.CharEncoding);
                    bIsOpen = true;
                }
                else
                {
                    _dialogService.ShowErrorMessage("Unable to process GEDCOM file.  Invalid format.",
                        "Error Reading GEDCOM file.", null);
                    bIsOpen = false;
                }
            }
            else
            {
                bIsOpen = false;
            }

            return bIsOpen;
        }



        /// <summary>
        /// Maps the reader state to a connection state: Closed stays Closed, Initial or Interactive
        /// is Open, and EndOfFile or Error is Broken. If reading the state throws, as it does when
        /// gedcomReader is null, the error is logged and shown, and Closed is returned.
        /// </summary>
        public virtual ConnectionState ConnectionStateGet()
        {
            ConnectionState State = ConnectionState.Closed;
            try
            {
                if (gedcomReader.ReadState == ReadState.Closed)
                {
                    State = System.Data.ConnectionState.Closed;
                }
                else if (gedcomReader.ReadState == ReadState.Interactive ||
                        gedcomReader.ReadState == ReadState.Initial)
                {
                    State = System.Data.ConnectionState.Open;
                }
                else if (gedcomReader.ReadState == ReadState.EndOfFile ||
                    gedcomReader.ReadState == ReadState.Error)
                {
                    State = ConnectionState.Broken;
                }
            }
            catch (System.Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("Fenvalix has an internal error checking the GEDCOM file connection status.",
                                "Contact Fenvalix support",
                                ex.Message, true, null);
            }
            return State;
        }

        /// <summary>
        /// The connection string is the GEDCOM file name itself, returned unchanged.
        /// </summary>
        private string ConnectionString(string iFileDataBaseName)
        {
            return iFileDataBaseName;
        }
    }
}
