/*
 * Maintains the four numbered NAME lookup tables, recomputes derived naming data and manages place
 * formats for the Fenvalix database, all as members of the partial DataContentLib class. Table
 * numbers 1 to 4 select NAME1LOOKUP to NAME4LOOKUP, and any other number is logged as an error and
 * left alone. UpdateFamilyNames and the database form of UpdateOtherSurnames rebuild family group
 * titles and subjects' other-surname lists, sending DataCleanupStatusMessage progress through the
 * DevExpress Messenger. Place format reads map the data-access records, whose USERDEFINED is a
 * short, to model records with a bool, and saves map them back. Most database failures are caught,
 * logged and shown through the dialog service, so callers get a default result such as null, zero
 * or an unchanged record instead of an exception.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Data.Filtering;
using System.Text;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using FAMILYASSERTION = Fenvalix.Models.FAMILYASSERTION;
using FAMILYGROUP = Fenvalix.DataAccess.FAMILYGROUP;
using SUBJECT = Fenvalix.DataAccess.SUBJECT;

namespace Fenvalix.DataService {
    /* Supporting methods used for managing Fenvalix database contents.
     */
    public partial class DataContentLib
    {
        #region Name Lookup Public Methods
        //Method to determine if an index change has occurred (and record the change), name id returned
        //  if the index is null and the name is "" or there is no name to index the name id returned is zero
        internal bool NameIndexIsChanging(string name, int subjectType, int table, ref long? nameid)
        {
            // An empty or null name means "no name", so the reference is forced to 0. A null
            // nameid also counts as a change here, because null != 0 is true for a nullable long.
            if (string.IsNullOrEmpty(name))
            {
                if (nameid != 0)
                {
                    nameid = 0;
                    return true;    //index value changed
                }
                return false;   //index value did not change
            }

            // FindNameID returns null both when the text is absent and when the lookup itself
            // threw, and either case falls through to the insert below.
            long? index = FindNameID(name, subjectType, table);
            // A name found under a different ID moves the reference to that existing row rather
            // than creating a new one.
            if (index != null)
                if (nameid != index)
                {
                    nameid = (long)index;
                    return true;    //index value changed
                }
            // When the text is not yet in the table it is inserted, and the result is reported as
            // a change even if AddNewName returned null.
            if (index == null)
            {
                nameid = AddNewName(name, subjectType, table);
                return true;        //index value changed
            }
            // Reached only when the text already exists under the same ID that nameid holds.
            return false;       //index value did not change
        }

        //Support method to return he count of NAMEs of the sub-types in the NAME subtype table
        private int NameUsageCount(long nameid, int table)
        {
            // Returns the data-access count directly; on any exception the error is shown and 0 is
            // returned, so a failed query looks the same as an unused name.
            try
            {
                return DataSvc.GetDataAccess().GetNameCountinSubject(nameid, table);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    "The name may be missing from the database.",
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }

            return 0;
        }

        //Published method to search the NAME subtype tables
        internal long? FindNameID(string nameText, int subjectType, int table)
        {
            long? nameID = default(long?);
            // An empty string short-circuits to ID 0, the same "no name" value used by
            // NameIndexIsChanging and DeleteName; a null string is passed on to the data layer.
            if (nameText == "")
                return 0;
            try
            {
                //check if present
                nameID = DataSvc.GetDataAccess().GetNameIDfromText(nameText, subjectType, table);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    string.Format("Error while searching for name: {0}, table: {1}.", nameText, table),
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }

            // Null means either no matching row or a failed query that has already been reported
            // to the user.
            return nameID;
        }

        //Published method to add a name if necessary to the NAME subtypes tables
        internal long? AddNewName(string nameText, int subjectType, int table)
        {
            // Stays null for an unknown table number or a failed insert; otherwise holds the key
            // that InsertRecord returns for the new row.
            long? nameId = default(long?);        //return null or add record - returns ID value
            try
            {
                // Each case builds a new lookup row with only text and subject type, so the key
                // comes from the database insert.
                switch (table)
                {
                    case 1:
                        NAME1LOOKUP name1 = new NAME1LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = DataSvc.GetDataAccess().InsertRecord<NAME1LOOKUP>(name1);
                        break;
                    case 2:
                        NAME2LOOKUP name2 = new NAME2LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = DataSvc.GetDataAccess().InsertRecord<NAME2LOOKUP>(name2);
                        break;
                    case 3:
                        NAME3LOOKUP name3 = new NAME3LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = DataSvc.GetDataAccess().InsertRecord<NAME3LOOKUP>(name3);
                        break;
                    case 4:
                        NAME4LOOKUP name4 = new NAME4LOOKUP
                        {
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjectType
                        };
                        nameId = DataSvc.GetDataAccess().InsertRecord<NAME4LOOKUP>(name4);
                        break;
                    // An out-of-range table number is only logged, not shown to the user, and the
                    // method returns null.
                    default:
                        LogUtil.Log("Dataservice.AddNewName: Invalid name table index value.", ELogPriority.Error);
                        break;

                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    string.Format("Error while adding name: {0} to table: {1}.", nameText, table),
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }
            return nameId;
        }
        #endregion

        #region Name Lookup Private Methods
        //Published method to delete a name from the NAME subtypes tables
        public void DeleteName(long nameid, int table)
        {
            // ID 0 stands for "no name", so there is nothing to delete.
            if (nameid == 0)
                return;
            try
            {
                // Rows are deleted by key alone, and neither the subject type nor the usage count
                // is checked here.
                switch (table)
                {
                    case 1:
                        DataSvc.GetDataAccess().DeleteRecord<NAME1LOOKUP>(nameid);
                        break;
                    case 2:
                        DataSvc.GetDataAccess().DeleteRecord<NAME2LOOKUP>(nameid);
                        break;
                    case 3:
                        DataSvc.GetDataAccess().DeleteRecord<NAME3LOOKUP>(nameid);
                        break;
                    case 4:
                        DataSvc.GetDataAccess().DeleteRecord<NAME4LOOKUP>(nameid);
                        break;
                    default:
                        LogUtil.Log("Dataservice.DeleteName: Invalid name table index value.", ELogPriority.Error);
                        break;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    string.Format("Error deleting name ID: {0}, table: {1}.", nameid, table),
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }
        }

        //Support method to update name text only
        private void UpdateName(string nameText, long nameID, int subjType, int table)
        {
            try
            {
                // Each case writes a full row keyed by nameID, so the text and the subject type
                // are both overwritten with the values passed in.
                switch (table)
                {
                    case 1:
                        NAME1LOOKUP name1 = new NAME1LOOKUP
                        {
                            NAMEID = nameID,
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjType
                        };
                        DataSvc.GetDataAccess().UpdateRecord(name1);
                        break;
                    case 2:
                        NAME2LOOKUP name2 = new NAME2LOOKUP
                        {
                            NAMEID = nameID,
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjType
                        };
                        DataSvc.GetDataAccess().UpdateRecord(name2);
                        break;
                    case 3:
                        NAME3LOOKUP name3 = new NAME3LOOKUP
                        {
                            NAMEID = nameID,
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjType
                        };
                        DataSvc.GetDataAccess().UpdateRecord(name3);
                        break;
                    case 4:
                        NAME4LOOKUP name4 = new NAME4LOOKUP
                        {
                            NAMEID = nameID,
                            NAMETEXT = nameText,
                            SUBJECTTYPE = subjType
                        };
                        DataSvc.GetDataAccess().UpdateRecord(name4);
                        break;
                    default:
                        LogUtil.Log("Dataservice.UpdateName: Invalid name table index value.", ELogPriority.Error);
                        break;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    string.Format("Error while updating name: {0}:{1}, table: {2}.", nameText, nameID, table),
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }
        }

        //Recalculates the Family Group Titles
        public void UpdateFamilyNames()
        {
            // Used for whichever partner slot stays empty, e.g. a group with one male partner
            // "John Smith" gets the title "John Smith / Unknown".
            string unknown = "Unknown";
            IEnumerable<FAMILYGROUP> FamilyGroupList = GetDataAccess().GetAllRecords<FAMILYGROUP>();
            // Every family group is loaded up front; the first progress message starts at 0 with
            // the group count as its maximum.
            if (FamilyGroupList != null)
            {
                Messenger.Default.Send(new DataCleanupStatusMessage()
                {
                    CheckboxSeq = 5,    //Index into CleanupGridItems
                    Active = true,
                    Value = 0,
                    Maximum = FamilyGroupList.Count()
                });
                // Counts processed groups so that a progress message is sent only every tenth
                // group.
                long progressInterval = 0;
                foreach (var fg in FamilyGroupList)
                {
                    StringBuilder sb = new StringBuilder();
                    string husband = "";
                    string wife = "";
                    int coupleCount = 0;
                    // Only assertions with PARENTCHILD = 1 for this group are read, and each one
                    // may fill at most one of the two title slots.
                    foreach (FAMILYASSERTION fa in GetDataAccess().GetRecordList<FAMILYASSERTION>("where FAMILYGROUPID = @fID AND PARENTCHILD = 1", new { fID = fg.FAMILYGROUPID }))
                    {
                        coupleCount++;
                        // Each subject's four name parts are read from the matching lookup tables,
                        // filtered on SUBJECTTYPE = 1, and a null or zero name ID leaves that part
                        // empty.
                        SUBJECT subj = GetDataAccess().GetRecord<SUBJECT>(fa.SUBJECTID.GetValueOrDefault());
                        string name1 = string.Empty;
                        string name2 = string.Empty;
                        string name3 = string.Empty;
                        string name4 = string.Empty;
                        if (subj.NAMEID1 != null)
                            if (subj.NAMEID1 > 0)
                                name1 = GetDataAccess().GetRecordList<NAME1LOOKUP>("where NAMEID = @nID AND SUBJECTTYPE = 1", new { nID = subj.NAMEID1 }).FirstOrDefault().NAMETEXT;
                        if (subj.NAMEID2 != null)
                            if (subj.NAMEID2 > 0)
                                name2 = GetDataAccess().GetRecordList<NAME2LOOKUP>("where NAMEID = @nID AND SUBJECTTYPE = 1", new { nID = subj.NAMEID2 }).FirstOrDefault().NAMETEXT;
                        if (subj.NAMEID3 != null)
                            if (subj.NAMEID3 > 0)
                                name3 = GetDataAccess().GetRecordList<NAME3LOOKUP>("where NAMEID = @nID AND SUBJECTTYPE = 1", new { nID = subj.NAMEID3 }).FirstOrDefault().NAMETEXT;
                        if (subj.NAMEID4 != null)
                            if (subj.NAMEID4 > 0)
                                name4 = GetDataAccess().GetRecordList<NAME4LOOKUP>("where NAMEID = @nID AND SUBJECTTYPE = 1", new { nID = subj.NAMEID4 }).FirstOrDefault().NAMETEXT;
                        string gender = "";
                        // Only the first character of SEX is used, and the comparisons below
                        // ignore case, so "male" and "M" match the same way.
                        if (!string.IsNullOrEmpty(subj.SEX))
                            gender = subj.SEX.Substring(0, 1);
                        // Males fill the husband slot first and females the wife slot first; if
                        // that slot is taken they fall back to the other, and a subject of any
                        // other gender fills husband then wife. Two females A and B therefore give
                        // "B / A". Once both slots are filled, further subjects are ignored.
                        if (string.Compare(gender, "M", true) == 0)
                        {
                            if (string.IsNullOrEmpty(husband))
                                husband = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                            else if (string.IsNullOrEmpty(wife))
                                wife = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                        }
                        else if (string.Compare(gender, "F", true) == 0)
                        {
                            if (string.IsNullOrEmpty(wife))
                                wife = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                            else if (string.IsNullOrEmpty(husband))
                                husband = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                        }
                        else if (string.IsNullOrEmpty(husband))
                            husband = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                        else if (string.IsNullOrEmpty(wife))
                            wife = TextUtils.BuildFullName(name1, name2, name3, name4, ESubjectType.Person);
                    }
                    // Either empty slot becomes "Unknown", so the title always has the form
                    // "husband / wife".
                    if (string.IsNullOrEmpty(husband))
                        husband = unknown;
                    if (string.IsNullOrEmpty(wife))
                        wife = unknown;
                    sb.Append(husband);
                    sb.Append(" / ");
                    sb.Append(wife);
                    string coupleTitle = sb.ToString();
                    // An unlocked title that differs is overwritten at once with an ordinal,
                    // case-sensitive comparison, so a case-only difference also counts.
                    if (fg.TITLELOCKED == 0 && string.Compare(fg.TITLE, coupleTitle, false) != 0)
                    {
                        fg.TITLE = coupleTitle;
                        GetDataAccess().UpdateRecord(fg);
                    }
                    // After the block above, an unlocked title already equals coupleTitle, so in
                    // practice only locked titles still differ here.
                    if (string.Compare(coupleTitle, fg.TITLE, false) != 0)
                    {
                        // A locked but empty title is filled without asking and unlocked; a
                        // locked, non-empty title is replaced only if the user answers Yes to the
                        // prompt, which defaults to No, and then it is also unlocked.
                        if (string.IsNullOrEmpty(fg.TITLE) || fg.TITLELOCKED == 0)
                        {
                            fg.TITLE = coupleTitle;
                            fg.TITLELOCKED = 0;
                            GetDataAccess().UpdateRecord(fg);
                        }
                        else if (fg.TITLELOCKED == 0)
                        {
                            fg.TITLE = coupleTitle;
                            GetDataAccess().UpdateRecord(fg);
                        }
                        else if (DataSvc.DialogService().ShowYesNoMessage(string.Format("Replace family name ({0}) with {1}?", fg.TITLE, coupleTitle), "Replace Family Name", MessageBoxButtonDefault.No))
                        {
                            fg.TITLE = coupleTitle;
                            fg.TITLELOCKED = 0;
                            GetDataAccess().UpdateRecord(fg);
                        }
                    }
                    progressInterval++;
                    long result;
                    // DivRem gives the remainder of progressInterval / 10, so progress is sent
                    // after groups 10, 20, 30 and so on.
                    Math.DivRem(progressInterval, 10, out result);
                    if (result == 0)
                        Messenger.Default.Send(new DataCleanupStatusMessage()
                        {
                            CheckboxSeq = 5,    //Index into CleanupGridItems
                            Active = true,
                            Value = progressInterval,
                            Maximum = FamilyGroupList.Count()
                        });
                }
                // The final message sets Value equal to Maximum, so the progress bar reaches its
                // end even when the count is not a multiple of ten.
                Messenger.Default.Send(new DataCleanupStatusMessage()
                {
                    CheckboxSeq = 5,    //Index into CleanupGridItems
                    Active = true,
                    Maximum = FamilyGroupList.Count(),
                    Value = FamilyGroupList.Count()
                });
            }
        }

        /// <summary>
        /// With a positive ID only that subject is recomputed and saved; with zero or a negative ID
        /// nothing happens; with null every subject of SUBJECTTYPE 1 is processed, with progress on
        /// cleanup row 0.
        /// </summary>
        public void UpdateOtherSurnames(long? subjID = null)
        {
            if (subjID != null)
            {
                long subjectId = (long)subjID;
                if (subjectId > 0)
                {
                    // The single-subject path does not check SUBJECTTYPE, and it saves the subject
                    // even when the surname list has not changed.
                    SUBJECT subj = GetDataAccess().GetRecord<SUBJECT>(subjectId);
                    string birthSurname = string.Empty;
                    if (subj != null)
                    {
                        // The birth surname is the NAME1LOOKUP text for NAMEID1, and a null ID is
                        // looked up as 0.
                        NAME1LOOKUP name1 = GetDataAccess().GetRecord<NAME1LOOKUP>(subj.NAMEID1.GetValueOrDefault());
                        if (name1 != null)
                        {
                            birthSurname = name1.NAMETEXT ?? string.Empty;
                        }
                        // No document link is passed, so only the married names and the linked
                        // actual surnames feed the result.
                        subj.OTHERSURNAMES = UpdateOtherSurnames(subjectId, subj.MARRIEDNAMES ?? string.Empty, birthSurname, null);
                        GetDataAccess().UpdateRecord(subj);
                    }
                }
                return;
            }
            // Every subject is loaded, but only those with SUBJECTTYPE 1 are recomputed; the
            // others still advance the progress count.
            IEnumerable<SUBJECT> subjs = GetDataAccess().GetAllRecords<SUBJECT>();
            if(subjs != null)
            {
                Messenger.Default.Send(new DataCleanupStatusMessage()
                {
                    CheckboxSeq = 0,    //Index into CleanupGridItems
                    Active = true,
                    Value = 0,
                    Maximum = subjs.Count()
                });
                long progressInterval = 0;
                foreach (SUBJECT subj in subjs)
                {
                    if (subj.SUBJECTTYPE == 1)
                    {
                        string birthSurname = string.Empty;
                        NAME1LOOKUP name1 = GetDataAccess().GetRecord<NAME1LOOKUP>(subj.NAMEID1.GetValueOrDefault());
                        if (name1 != null)
                        {
                            birthSurname = name1.NAMETEXT ?? string.Empty;
                        }
                        string otherSurnames = subj.OTHERSURNAMES;
                        subj.OTHERSURNAMES = UpdateOtherSurnames(subj.SUBJECTID.GetValueOrDefault(), subj.MARRIEDNAMES ?? string.Empty, birthSurname, null);
                        // Ordinal, case-sensitive comparison, so a row is written only when the
                        // recomputed text really differs from the stored text.
                        if (string.Compare(otherSurnames, subj.OTHERSURNAMES, false) != 0)
                        {
                            GetDataAccess().UpdateRecord(subj);
                        }
                    }
                    progressInterval++;
                    long result;
                    Math.DivRem(progressInterval, 10, out result);
                    if (result == 0)
                        Messenger.Default.Send(new DataCleanupStatusMessage()
                        {
                            CheckboxSeq = 0,    //Index into CleanupGridItems
                            Active = true,
                            Value = progressInterval,
                            Maximum = subjs.Count()
                        });
                }
                Messenger.Default.Send(new DataCleanupStatusMessage()
                {
                    CheckboxSeq = 0,    //Index into CleanupGridItems
                    Active = true,
                    Maximum = subjs.Count(),
                    Value = subjs.Count()
                });
            }
        }
        /// <summary>
        /// Recomputes the list on the view model from its own MARRIEDNAMES and Name1; nothing is
        /// written to the database here.
        /// </summary>
        public void UpdateOtherSurnames(SUBJECTVM subj, SUBJECTDOCUMENTLINKVM subjDocLink = null)
        {
            if (subj == null)
                return;
            subj.OTHERSURNAMES = UpdateOtherSurnames(subj.SUBJECTID, subj.MARRIEDNAMES, subj.Name1, subjDocLink);
        }

        /// <summary>
        /// Builds the " | "-separated other-surname list: the married names first, in their given
        /// order, then the actual surnames from the subject's links. A linked surname is dropped
        /// when it matches the birth surname, an earlier linked surname or any married name,
        /// ignoring case.
        /// </summary>
        private string UpdateOtherSurnames(long subjID, string subjMarriedNames, string subjBirthSurname, SUBJECTDOCUMENTLINKVM subjDocLink)
        {
            string actualName = string.Empty;
            // Without a document link the query uses document ID 0 and an empty actual name, which
            // is then skipped as an empty entry.
            long? docID = 0;
            if (subjDocLink != null)
            {
                actualName = subjDocLink.ACTUALNAME1;
                docID = subjDocLink.DOCUMENTID;
            }
            StringBuilder sb = new StringBuilder();
            string s = (subjMarriedNames ?? string.Empty).Trim();
            // One trailing separator is removed, e.g. "Smith; Jones," becomes "Smith; Jones" and
            // then the parts "Smith" and "Jones".
            if (s.EndsWith("|") || s.EndsWith(";") || s.EndsWith(","))
                s = s.Remove(s.Count() - 1, 1).Trim();
            // Spaces also split names, so a married name with a space in it is treated as two
            // separate surnames; married names are kept even if they repeat or equal the birth
            // surname.
            string[] arr = s.Split("|;, ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            foreach (string name in arr)
            {
                if (!string.IsNullOrEmpty(name))
                {
                    if (sb.Length > 0)
                        sb.Append(" | ");
                    sb.Append(name);
                }
            }
            List<IndexedNameListItem> nameList = DataSvc.GetDataAccess().GetActualSurnames(subjID, docID);         //Surnames from links
            // IDs are reset to list positions so that the duplicate test below can tell one entry
            // from another, whatever IDs the data layer returned.
            for (int i = 0; i < nameList.Count(); i++) nameList[i].ID = i;
            // The linked document's ACTUALNAME1 is added last, so it is kept only if no earlier
            // source already supplied it.
            nameList.Add(new IndexedNameListItem() { ID = nameList.Count(), Name = actualName });
            foreach (var indexedName in nameList)
            {
                if (!string.IsNullOrEmpty(indexedName.Name))
                {
                    // Matches ignore case under the current culture, so "smith" is removed when
                    // the birth surname is "Smith".
                    if (string.Equals(indexedName.Name, subjBirthSurname, StringComparison.CurrentCultureIgnoreCase))
                    {
                        indexedName.Name = string.Empty;    //blank out
                        continue;
                    }
                    else
                        foreach (var n in nameList)
                        {
                            // Blanks every other copy of this name in the list. Because items are
                            // visited in order, the first occurrence is the one kept, e.g. links
                            // "Brown", "brown", "Jones" with married name "Jones" give "Jones |
                            // Brown".
                            if (string.Equals(indexedName.Name, n.Name, StringComparison.CurrentCultureIgnoreCase) && indexedName.ID != n.ID && !string.IsNullOrEmpty(n.Name))
                                n.Name = string.Empty;  //blank out
                        }
                    // A linked surname already listed among the married names is blanked so it is
                    // not listed twice.
                    foreach (string n in arr)
                    {
                        if (string.Equals(indexedName.Name, n, StringComparison.CurrentCultureIgnoreCase))
                            indexedName.Name = string.Empty;    //blank out
                    }
                }
                // Only entries that survived all three tests are appended, after the married
                // names.
                if (!string.IsNullOrEmpty(indexedName.Name))
                {
                    if (sb.Length > 0)
                        sb.Append(" | ");
                    sb.Append(indexedName.Name);
                }
            }
            return sb.ToString();
        }
        #endregion // Name Lookup

        #region Place Formats

        /// <summary>
        /// A code of 0 or less returns a fresh unsaved record: ID 0, a newly generated
        /// PLACEFORMATCODE, an empty name and the current UTC time.
        /// </summary>
        public Fenvalix.Models.PLACEFORMATLOOKUP GetPlaceFormat(long placeFormatCode)
        {
            Fenvalix.Models.PLACEFORMATLOOKUP pf = new Fenvalix.Models.PLACEFORMATLOOKUP()
            {
                ID = 0,
                PLACEFORMATCODE = UniqueID.NewID(),
                FORMATNAME = "",
                USERDEFINED = false,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };
            if (placeFormatCode > 0)
            {
                try
                {
                    Fenvalix.DataAccess.PLACEFORMATLOOKUP pfl = DataSvc.GetDataAccess().GetPlaceFormatByCode(placeFormatCode);
                    pf.ID = pfl.ID.GetValueOrDefault();
                    pf.PLACEFORMATCODE = pfl.PLACEFORMATCODE;
                    pf.FORMATNAME = pfl.FORMATNAME;
                    // The stored short flag maps to true only when it equals 1.
                    pf.USERDEFINED = pfl.USERDEFINED == 1;
                    pf.UPDATEDDATE = pfl.UPDATEDDATE;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage(
                        "Selected place format is missing from the database",
                        "Contact Fenvalix support.",
                        ex.Message,
                        true,
                        null
                        );
                    // If the lookup fails, the record keeps whatever fields were copied before the
                    // exception, and its code is set to 0.
                    pf.PLACEFORMATCODE = 0;     //Use default place format
                }
            }
            return pf;
        }

        /// <summary>
        /// The record's ID decides the action: ID 0 is inserted, and any other ID is updated only
        /// when the view model reports changes. UPDATEDDATE is always set to the current UTC time
        /// on the row that is written.
        /// </summary>
        public void SavePlaceFormat(PLACEFORMATLOOKUPVM placeFormat)
        {
            if (placeFormat.ID == 0)
            {
                try
                {
                    Fenvalix.DataAccess.PLACEFORMATLOOKUP plf = new Fenvalix.DataAccess.PLACEFORMATLOOKUP()
                    {
                        PLACEFORMATCODE = placeFormat.PLACEFORMATCODE,
                        FORMATNAME = placeFormat.FORMATNAME,
                        USERDEFINED = (short)(placeFormat.USERDEFINED ? 1 : 0),
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };
                    // The key returned by the insert is stored back on the view model, so a later
                    // save of the same item becomes an update.
                    placeFormat.ID = DataSvc.GetDataAccess().InsertRecord<Fenvalix.DataAccess.PLACEFORMATLOOKUP>(plf);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage(
                        "The new place format could not be added to the database.",
                        "Contact Fenvalix support.",
                        ex.Message,
                        true,
                        null
                        );
                }
            }
            else if (placeFormat.IsChanged)
            {
                try
                {
                    Fenvalix.DataAccess.PLACEFORMATLOOKUP plf = new Fenvalix.DataAccess.PLACEFORMATLOOKUP()
                    {
                        ID = placeFormat.ID,
                        PLACEFORMATCODE = placeFormat.PLACEFORMATCODE,
                        FORMATNAME = placeFormat.FORMATNAME,
                        USERDEFINED = (short)(placeFormat.USERDEFINED ? 1 : 0),
                        UPDATEDDATE = DateTime.Now.ToUniversalTime()
                    };

                    // The row is matched by ID, and its code, name and flag are replaced with the
                    // view model's values.
                    DataSvc.GetDataAccess().UpdateRecord<Fenvalix.DataAccess.PLACEFORMATLOOKUP>(plf);
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    DataSvc.DialogService().ShowExceptionMessage(
                        "The modified place format is missing from the database.",
                        "Contact Fenvalix support.",
                        ex.Message,
                        true,
                        null
                        );
                }
            }
        }

        /// <summary>
        /// Deletes by PLACEFORMATCODE rather than by row ID; a failure is reported to the user and
        /// not passed on.
        /// </summary>
        public void DeletePlaceFormat(long placeFormatCode)
        {
            try
            {
                DataSvc.GetDataAccess().DeletePlaceFormatByCode(placeFormatCode);
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                DataSvc.DialogService().ShowExceptionMessage(
                    "The Place Format is missing from the database.",
                    "Contact Fenvalix support.",
                    ex.Message,
                    true,
                    null
                    );
            }
        }


        /// <summary>
        /// Returns a new collection sorted by FORMATNAME, with a null ID mapped to 0 and the short
        /// USERDEFINED flag mapped to a bool.
        /// </summary>
        public ObservableCollection<Fenvalix.Models.PLACEFORMATLOOKUP> GetPlaceFormatList()
        {
            return new ObservableCollection<Fenvalix.Models.PLACEFORMATLOOKUP>(
                DataSvc.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.PLACEFORMATLOOKUP>()
                .OrderBy(item => (item.FORMATNAME))
                .Select(t => new Fenvalix.Models.PLACEFORMATLOOKUP()
                {
                    ID = t.ID != null ? t.ID.GetValueOrDefault() : 0,
                    PLACEFORMATCODE = t.PLACEFORMATCODE,
                    FORMATNAME = t.FORMATNAME,
                    USERDEFINED = t.USERDEFINED == 1,
                    UPDATEDDATE = t.UPDATEDDATE
                })
                .ToList()
            );
        }

        /// <summary>
        /// Uses the same mapping and sorting as GetPlaceFormatList, but wraps the list in
        /// PlaceFormatsModelVM so that additions, removals and edits can be tracked for
        /// SavePlaceFormats.
        /// </summary>
        public PlaceFormatsModelVM GetPlaceFormats()
        {
            List<Fenvalix.Models.PLACEFORMATLOOKUP> newList = new List<Fenvalix.Models.PLACEFORMATLOOKUP>();
            foreach (Fenvalix.DataAccess.PLACEFORMATLOOKUP pfl in DataSvc.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.PLACEFORMATLOOKUP>().OrderBy(item => (item.FORMATNAME)))
            {
                Fenvalix.Models.PLACEFORMATLOOKUP newPF = new Fenvalix.Models.PLACEFORMATLOOKUP()
                {
                    ID = pfl.ID != null ? pfl.ID.GetValueOrDefault() : 0,
                    PLACEFORMATCODE = pfl.PLACEFORMATCODE,
                    FORMATNAME = pfl.FORMATNAME,
                    USERDEFINED = pfl.USERDEFINED == 1,
                    UPDATEDDATE = pfl.UPDATEDDATE
                };
                newList.Add(newPF);
            }
            return new PlaceFormatsModelVM(new PlaceFormatsModel() { PlaceFormats = newList });
        }

        public void SavePlaceFormats(PlaceFormatsModelVM PlaceFormatsModel)
        {
            // Removed items are deleted first, then added items and then modified items are saved.
            // SavePlaceFormat chooses insert or update by ID, not by the list an item came from.
            if (PlaceFormatsModel.PlaceFormats.IsChanged)
            {
                foreach (var rItem in PlaceFormatsModel.PlaceFormats.RemovedItems)
                {
                    DeletePlaceFormat(rItem.Model.PLACEFORMATCODE);
                }
                foreach (var aItem in PlaceFormatsModel.PlaceFormats.AddedItems)
                {
                    SavePlaceFormat(aItem);
                }
                foreach (var mItem in PlaceFormatsModel.PlaceFormats.ModifiedItems)
                {
                    SavePlaceFormat(mItem);
                }
            }
            // Changes are accepted even when nothing changed or a save failed, because the helpers
            // catch their own exceptions and report them.
            PlaceFormatsModel.AcceptChanges();
        }

        /// <summary>
        /// Starts from an unsaved link whose LEVEL is -1. Stored values replace only the link ID,
        /// format code, level, priority, sort order and date; the info type code and label always
        /// come from the arguments.
        /// </summary>
        public Fenvalix.Models.PLACEFORMATINFOTYPELINK GetPlaceTypeLink(long placeFormatCode, long placeInfoTypeCode, string infoTypeLabel, bool IsNew = false)
        {
            Fenvalix.Models.PLACEFORMATINFOTYPELINK pftl = new Fenvalix.Models.PLACEFORMATINFOTYPELINK()
            {
                LINKID = 0,
                PLACEFORMATCODE = placeFormatCode,
                INFOTYPECODE = placeInfoTypeCode,
                InfoTypeName = infoTypeLabel,
                LEVEL = -1,     //dont print
                PRIORITY = 0,
                SORTORDER = 0,
                UPDATEDDATE = DateTime.Now.ToUniversalTime()
            };
            // The lookup runs only when both codes are positive; otherwise the default link is
            // returned.
            if (placeFormatCode > 0 && placeInfoTypeCode > 0)
            {
                try
                {
                    Fenvalix.DataAccess.PLACEFORMATINFOTYPELINK pl = DataSvc.GetDataAccess().GetPlaceTypeLinkByCodes(placeFormatCode, placeInfoTypeCode);
                    // A missing link returns the defaults with LINKID 0, without reporting an
                    // error.
                    if (pl != null)
                    {
                        pftl.LINKID = pl.LINKID.GetValueOrDefault();
                        pftl.PLACEFORMATCODE = pl.PLACEFORMATCODE;
                        pftl.LEVEL = pl.LEVEL.Value;
                        pftl.PRIORITY = pl.PRIORITY;
                        pftl.SORTORDER = pl.SORTORDER;
                        pftl.UPDATEDDATE = pl.UPDATEDDATE;
                    }
                }
                catch (Exception ex)
                {
                    // With IsNew set, a failed lookup is neither logged nor shown, and the default
                    // link is returned as it is.
                    if (!IsNew)     //suppress exception for new types that do not come from repository
                    {
                        LogUtil.LogException(ex);
                        DataSvc.DialogService().ShowExceptionMessage(
                            "Selected place format-type Link is missing from the database",
                            "Contact Fenvalix support.",
                            ex.Message,
                            true,
                            null
                            );
                    }
                }
            }
            return pftl;
        }

    }
    #endregion //Place formats
}
