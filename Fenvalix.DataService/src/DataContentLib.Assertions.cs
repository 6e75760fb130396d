/*
 * Turns stored event, family and group assertion rows into AssertedTargetModel trees for document
 * and subject views, and creates blank models for new targets and assertions. GetAllAssertions
 * reads the rows for one kind of target by document, target or subject ID and turns them into a
 * flat list of non-target models. The list form of FillAssertionTarget groups those rows by the
 * target they point at, loading each target once through BuildTargetModel and placing the rows in
 * its SubGroups. The document and subject forms of FillAssertionTarget run that flow and store the
 * result on the model passed in, with CheckSequenceIntegrity ordering each SubGroups list by
 * SEQUENCENO. Every new in-memory model starts from GetNewAssertedTargetModel, with an ItemID of
 * -1 and the current researcher in its audit fields.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using EVENT = Fenvalix.DataAccess.EVENT;
using EVENTASSERTION = Fenvalix.DataAccess.EVENTASSERTION;
using FAMILYASSERTION = Fenvalix.DataAccess.FAMILYASSERTION;
using FAMILYGROUP = Fenvalix.DataAccess.FAMILYGROUP;
using SUBJECTGROUP = Fenvalix.DataAccess.SUBJECTGROUP;
using SUBJECTGROUPASSERTION = Fenvalix.DataAccess.SUBJECTGROUPASSERTION;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// Returns one flat model per stored assertion of the given kind, none marked as a target
        /// item; the query used depends on idType (document, target or subject ID). An idType
        /// outside those three returns null rather than an empty list, while a targetType other
        /// than Event, Family or Group yields an empty list. The display strings are set to empty
        /// here and filled afterwards by FillAssertionNames over the whole list.
        /// </summary>
        private List<AssertedTargetModel> GetAllAssertions(EAssertionSubjType targetType, long? id, IDtype idType)
        {
            var atmList = new List<AssertedTargetModel>();
            // Each kind of target has its own assertion table, so the three branches differ only
            // in the query and in how a row maps onto the shared model.
            switch (targetType) {
                case EAssertionSubjType.Event:
                    IEnumerable<EVENTASSERTION> eventAssertions = null;
                    switch (idType) {
                        case IDtype.Document:
                            eventAssertions = DataSvc.GetDataAccess().GetDocEventAssertions(id);
                            break;
                        case IDtype.Target:
                            eventAssertions = DataSvc.GetDataAccess().GetEventAssertions(id);
                            break;
                        case IDtype.Subject:
                            eventAssertions = DataSvc.GetDataAccess().GetSubjectEventAssertions(id);
                            break;
                        default:
                            return null;
                    }
                    if (eventAssertions != null) {
                        foreach (var eventAssertion in eventAssertions) {
                            // SUBJECT1 is the asserted subject and SUBJECT2 is the event itself,
                            // which is what the grouping code keys on through SUBJECT2ID. A
                            // missing ASSERTIONID becomes 0 for event rows, not -1 as for family
                            // and group rows, and ISPRINCIPAL is true for any nonzero stored
                            // value.
                            var model = new AssertedTargetModel() {
                                IsTargetItem = false,
                                ItemID = eventAssertion.ASSERTIONID ?? 0,
                                DOCUMENTID = eventAssertion.DOCUMENTID,
                                AssertType = targetType,
                                SUBJECT1TYPE = eventAssertion.SUBJECTTYPE,
                                SUBJECT1ID = eventAssertion.SUBJECTID,
                                SUBJECT2TYPE = (long)EAssertionSubjType.Event,
                                SUBJECT2ID = eventAssertion.EVENTID,
                                ROLE1CODE = eventAssertion.ROLECODE,
                                ROLE2CODE = null,
                                RATIONALE = eventAssertion.RATIONALE,
                                INFORMANT = eventAssertion.INFORMANT,
                                INFORATING = eventAssertion.INFORATING,
                                SEQUENCENO = eventAssertion.SEQUENCENO ?? 0,
                                ISPRINCIPAL = eventAssertion.ISPRINCIPAL != 0,
                                CAUSE = eventAssertion.CAUSE,
                                AGE = eventAssertion.AGE,
                                EVIDENCEASSESSMENT = eventAssertion.EVIDENCEASSESSMENT,
                                SOURCEDETAIL = eventAssertion.SOURCEDETAIL,
                                SOURCEDETAILCOMMENTS = eventAssertion.SOURCEDETAILCOMMENTS,
                                AKANOTE = eventAssertion.AKANOTE,
                                REMARKS = eventAssertion.REMARKS,
                                Role1 = "",
                                Role2 = "",
                                Sex = "",
                                SubjectName = "",
                                ActualName = "",
                                Surname = "",
                                GivenName = "",
                                Prefix = "",
                                Suffix = "",
                                ActualGiven = "",
                                ActualSurname = "",
                                ActualPrefix = "",
                                ActualSuffix = "",
                                DocumentDate = "",
                                DocumentType = "",
                                UpdatedBy = "",
                                CreatedBy = "",
                                TIP = ""
                            };
                            atmList.Add(model);
                        }
                    }
                    break;
                case EAssertionSubjType.Family:
                    IEnumerable<FAMILYASSERTION> familyAssertions = null;
                    switch (idType) {
                        case IDtype.Document:
                            familyAssertions = DataSvc.GetDataAccess().GetDocFamilyAssertions(id);
                            break;
                        case IDtype.Target:
                            familyAssertions = DataSvc.GetDataAccess().GetFamilyAssertions(id);
                            break;
                        case IDtype.Subject:
                            familyAssertions = DataSvc.GetDataAccess().GetSubjectFamilyAssertions(id);
                            break;
                        default:
                            return null;
                    }
                    if (familyAssertions != null) {
                        foreach (var familyAssertion in familyAssertions) {
                            // Family rows carry both relation codes, keep their own SUBJECT2TYPE,
                            // and cast the stored PARENTCHILD number to EParentChild, which later
                            // drives the family-specific ordering in CheckSequenceIntegrity.
                            var model = new AssertedTargetModel() {
                                IsTargetItem = false,
                                ItemID = familyAssertion.ASSERTIONID ?? -1,
                                DOCUMENTID = familyAssertion.DOCUMENTID,
                                AssertType = targetType,
                                SUBJECT1TYPE = familyAssertion.SUBJECTTYPE,
                                SUBJECT1ID = familyAssertion.SUBJECTID,
                                SUBJECT2TYPE = familyAssertion.SUBJECT2TYPE,
                                SUBJECT2ID = familyAssertion.FAMILYGROUPID,
                                ROLE1CODE = familyAssertion.RELATION1CODE,
                                ROLE2CODE = familyAssertion.RELATION2CODE,
                                PARENTCHILD = (EParentChild)familyAssertion.PARENTCHILD,
                                RATIONALE = familyAssertion.RATIONALE,
                                INFORMANT = familyAssertion.INFORMANT,
                                INFORATING = familyAssertion.INFORATING,
                                SEQUENCENO = familyAssertion.SEQUENCENO ?? 0,
                                EVIDENCEASSESSMENT = familyAssertion.EVIDENCEASSESSMENT,
                                SOURCEDETAIL = familyAssertion.SOURCEDETAIL,
                                SOURCEDETAILCOMMENTS = familyAssertion.SOURCEDETAILCOMMENTS,
                                AKANOTE = familyAssertion.AKANOTE,
                                REMARKS = familyAssertion.REMARKS,
                                Role1 = "",
                                Role2 = "",
                                Sex = "",
                                SubjectName = "",
                                ActualName = "",
                                Surname = "",
                                GivenName = "",
                                Prefix = "",
                                Suffix = "",
                                ActualGiven = "",
                                ActualSurname = "",
                                ActualPrefix = "",
                                ActualSuffix = "",
                                DocumentDate = "",
                                DocumentType = "",
                                UpdatedBy = "",
                                CreatedBy = "",
                                TIP = ""
                            };
                            atmList.Add(model);
                        }
                    }
                    break;
                case EAssertionSubjType.Group:
                    IEnumerable<SUBJECTGROUPASSERTION> groupAssertions;
                    switch (idType) {
                        case IDtype.Document:
                            groupAssertions = DataSvc.GetDataAccess().GetDocGroupAssertions(id);
                            break;
                        case IDtype.Target:
                            groupAssertions = DataSvc.GetDataAccess().GetSubjGroupAssertions(id);
                            break;
                        case IDtype.Subject:
                            groupAssertions = DataSvc.GetDataAccess().GetSubjectSubjGroupAssertions(id);
                            break;
                        default:
                            return null;
                    }
                    if (groupAssertions != null) {
                        foreach (var groupAssertion in groupAssertions) {
                            // For group rows SUBJECT2TYPE holds the group's type code instead of
                            // an EAssertionSubjType value, and there is no second role code.
                            var model = new AssertedTargetModel() {
                                IsTargetItem = false,
                                ItemID = groupAssertion.ASSERTIONID ?? -1,
                                DOCUMENTID = groupAssertion.DOCUMENTID,
                                AssertType = targetType,
                                SUBJECT1TYPE = groupAssertion.SUBJECTTYPE,
                                SUBJECT1ID = groupAssertion.SUBJECTID,
                                SUBJECT2TYPE = groupAssertion.GROUPTYPECODE,
                                SUBJECT2ID = groupAssertion.GROUPID,
                                ROLE1CODE = groupAssertion.ROLECODE,
                                ROLE2CODE = null,
                                RATIONALE = groupAssertion.RATIONALE,
                                INFORMANT = groupAssertion.INFORMANT,
                                INFORATING = groupAssertion.INFORATING,
                                SEQUENCENO = groupAssertion.SEQUENCENO ?? 0,
                                EVIDENCEASSESSMENT = groupAssertion.EVIDENCEASSESSMENT,
                                SOURCEDETAIL = groupAssertion.SOURCEDETAIL,
                                SOURCEDETAILCOMMENTS = groupAssertion.SOURCEDETAILCOMMENTS,
                                AKANOTE = groupAssertion.AKANOTE,
                                REMARKS = groupAssertion.REMARKS,
                                Role1 = "",
                                Role2 = "",
                                Sex = "",
                                SubjectName = "",
                                ActualName = "",
                                Surname = "",
                                GivenName = "",
                                Prefix = "",
                                Suffix = "",
                                ActualGiven = "",
                                ActualSurname = "",
                                ActualPrefix = "",
                                ActualSuffix = "",
                                DocumentDate = "",
                                DocumentType = "",
                                UpdatedBy = "",
                                CreatedBy = "",
                                TIP = ""
                            };
                            atmList.Add(model);
                        }
                    }
                    break;
            }
            // Runs once on the complete list after the switch, so an empty list is passed through
            // it as well.
            FillAssertionNames(atmList);
            return atmList;
        }

        /// <summary>
        /// Returns a target-item model; with no targetID it is the blank default from
        /// GetNewAssertedTargetModel, with ItemID -1, for a new target. Otherwise the stored record
        /// is loaded by ID and its fields are copied over the defaults, including DOCUMENTID, so
        /// the documentID argument only survives when no record is read. Fields a kind lacks, such
        /// as place and description for families and groups, keep their default values.
        /// </summary>
        private AssertedTargetModel BuildTargetModel(EAssertionSubjType targetType, long? documentID, long? targetID = null)
        {
            AssertedTargetModel model = GetNewAssertedTargetModel(documentID, true, null, targetType);
            if (targetID == null) { return model; }
            switch(targetType) {
                case EAssertionSubjType.Event:
                    // The cast relies on targetID being non-null, which the early return above
                    // ensures; ItemID falls back to -1 when the record has no ID.
                    EVENT eventObject = DataSvc.GetDataAccess().GetRecord<EVENT>((long)targetID);
                    model.ItemID = eventObject.EVENTID ?? -1;
                    model.ParentItemID = eventObject.HIGHEREVENTID;
                    model.DOCUMENTID = eventObject.DOCUMENTID;
                    model.TargetTypeCode = eventObject.EVENTTYPECODE;
                    model.TargetTitle = eventObject.TITLE;
                    model.TITLE2 = eventObject.TITLE2;
                    model.TargetSubjectTitle = eventObject.SUBJECTTITLE;
                    // Stored flags are numbers: TITLELOCKED counts as locked only when it is
                    // exactly 1, while ISMAINEVENT counts as set for any nonzero value.
                    model.TargetTitleLocked = eventObject.TITLELOCKED == 1;
                    model.TargetDATE = eventObject.DATE;
                    model.TargetSORTDATE = eventObject.SORTDATE;
                    model.PLACESUMMARY = eventObject.PLACESUMMARY;
                    model.PLACEDETAIL = eventObject.PLACEDETAIL;
                    model.DESCRIPTION = eventObject.DESCRIPTION;
                    model.REMARKS = eventObject.REMARKS;
                    model.RATIONALE = eventObject.RATIONALE;
                    model.IsMainEvent = eventObject.ISMAINEVENT != 0;
                    model.INFORMANT = eventObject.INFORMANT;
                    model.INFORATING = eventObject.INFORATING;
                    model.EVIDENCEASSESSMENT = eventObject.EVIDENCEASSESSMENT;
                    model.TIP = eventObject.TIP;
                    model.SEQUENCENO = eventObject.SEQUENCENO ?? 0;
                    model.CREATEDBYID = eventObject.CREATEDBYID;
                    model.CREATEDDATE = eventObject.CREATEDDATE;
                    model.UPDATEDBYID = eventObject.UPDATEDBYID;
                    model.UPDATEDDATE = eventObject.UPDATEDDATE;
                    // Both the stored dates and their DateTimeUtils string forms are kept on the
                    // model.
                    model.CreatedDate = DateTimeUtils.DateTimeString(eventObject.CREATEDDATE);
                    model.UpdatedDate = DateTimeUtils.DateTimeString(eventObject.UPDATEDDATE);

                    break;
                case EAssertionSubjType.Family:
                    FAMILYGROUP familyObject = DataSvc.GetDataAccess().GetRecord<FAMILYGROUP>((long)targetID);
                    model.ItemID = familyObject.FAMILYGROUPID ?? -1;
                    model.ParentItemID = familyObject.HIGHERFAMILYID;
                    model.DOCUMENTID = familyObject.DOCUMENTID;
                    model.TargetTitle = familyObject.TITLE;
                    model.TargetTitleLocked = familyObject.TITLELOCKED == 1;
                    model.REMARKS = familyObject.REMARKS;
                    // Null RATIONALE and INFORMANT become empty strings here, so these two fields
                    // are never null on family targets.
                    model.RATIONALE = familyObject.RATIONALE ?? "";
                    model.INFORMANT = familyObject.INFORMANT ?? "";
                    model.INFORATING = familyObject.INFORATING;
                    model.EVIDENCEASSESSMENT = familyObject.EVIDENCEASSESSMENT;
                    model.TIP = familyObject.TIP;
                    model.SEQUENCENO = familyObject.SEQUENCENO ?? 0;
                    model.CREATEDBYID = familyObject.CREATEDBYID;
                    model.CREATEDDATE = familyObject.CREATEDDATE;
                    model.UPDATEDBYID = familyObject.UPDATEDBYID;
                    model.UPDATEDDATE = familyObject.UPDATEDDATE;
                    model.CreatedDate = DateTimeUtils.DateTimeString(familyObject.CREATEDDATE);
                    model.UpdatedDate = DateTimeUtils.DateTimeString(familyObject.UPDATEDDATE);

                    break;
                case EAssertionSubjType.Group:
                    // Group records supply no title lock, rationale, informant or evidence fields,
                    // so those keep their blank defaults.
                    SUBJECTGROUP groupObject = DataSvc.GetDataAccess().GetRecord<SUBJECTGROUP>((long)targetID);
                    model.ItemID = groupObject.GROUPID ?? -1;
                    model.ParentItemID = groupObject.HIGHERGROUPID;
                    model.DOCUMENTID = groupObject.DOCUMENTID;
                    model.TargetTypeCode = groupObject.GROUPTYPECODE;
                    model.TargetTitle = groupObject.TITLE;
                    model.TargetDATE = groupObject.DATE;
                    model.TargetSORTDATE = groupObject.SORTDATE;
                    model.REMARKS = groupObject.REMARKS;
                    model.TIP = groupObject.TIP;
                    model.SEQUENCENO = groupObject.SEQUENCENO ?? 0;
                    model.CREATEDBYID = groupObject.CREATEDBYID;
                    model.CREATEDDATE = groupObject.CREATEDDATE;
                    model.UPDATEDBYID = groupObject.UPDATEDBYID;
                    model.UPDATEDDATE = groupObject.UPDATEDDATE;
                    model.CreatedDate = DateTimeUtils.DateTimeString(groupObject.CREATEDDATE);
                    model.UpdatedDate = DateTimeUtils.DateTimeString(groupObject.UPDATEDDATE);
                    break;
            }
            // A targetType other than the three handled kinds also returns the blank model.
            return model;
        }

        /// <summary>
        /// Loads every assertion of one kind in a document and stores the grouped targets on
        /// docModel. When the document has no such assertions it returns at once and leaves the
        /// docModel list unchanged, so the extra event pass below is skipped too.
        /// </summary>
        private void FillAssertionTarget(EAssertionSubjType targetType, DocumentDataModel docModel)
        {
            var atmList = GetAllAssertions(targetType, docModel.DocumentID, IDtype.Document);
            if (atmList == null || atmList.Count == 0) { return; }
            switch (targetType) {
                case EAssertionSubjType.Event:
                    docModel.Events = FillAssertionTarget(targetType, atmList);
                    // Events in the document that have no assertion would not appear through
                    // grouping, so each one missing from the list is loaded and appended as a
                    // target with an empty SubGroups list. The inner loop compares each stored
                    // EVENTID with every ItemID collected so far, including targets appended
                    // earlier in this pass.
                    IEnumerable<EVENT> events = DataSvc.GetDataAccess().GetDocEvents(docModel.DocumentID);
                    foreach (var evt in events) {
                        bool hasIt = false;
                        foreach (var evm in docModel.Events) {
                            if (evt.EVENTID == evm.ItemID) {
                                hasIt = true;
                                break;
                            }
                        }
                        if (hasIt == false) {
                            docModel.Events.Add(BuildTargetModel(targetType, docModel.DocumentID, evt.EVENTID));
                        }
                    }
                    break;
                // Families and groups get no such pass, so only those with at least one assertion
                // in the document are listed.
                case EAssertionSubjType.Family:
                    docModel.Families = FillAssertionTarget(targetType, atmList);
                    break;
                case EAssertionSubjType.Group:
                    docModel.Groups = FillAssertionTarget(targetType, atmList);
                    break;
            }
        }

        /// <summary>
        /// Gives every item whose SEQUENCENO is null or 0 a number starting at twice the list
        /// length, then returns the list ordered by SEQUENCENO. For example, three items numbered
        /// 4, 0 and 0 become 4, 6 and 7 and keep that order. Items are changed in place; a list of
        /// fewer than two items is returned as the same instance, and otherwise a new list comes
        /// back, so callers must use the return value.
        /// </summary>
        private List<AssertedTargetModel> CheckSequenceIntegrity(List<AssertedTargetModel> atmList, bool sortParent)
        {
            int seq = atmList.Count * 2;
            foreach (AssertedTargetModel atm in atmList) {
                if (atm.SEQUENCENO == null || atm.SEQUENCENO == 0) {
                    atm.SEQUENCENO = seq;
                    seq++;
                }
            }
            if (atmList.Count < 2) { return atmList; }
            List<AssertedTargetModel> retList;
            // With sortParent the items are grouped by their PARENTCHILD value first and ordered
            // by sequence inside each group; OrderBy is stable, so equal keys keep their input
            // order.
            if (sortParent == true) {
                retList = atmList.OrderBy(p => p.PARENTCHILD).ThenBy(o => o.SEQUENCENO).ToList();
            } else {
                retList = atmList.OrderBy(o => o.SEQUENCENO).ToList();
            }
            return retList;
        }

        /// <summary>
        /// Renumbers the collection 1, 2, 3 and so on in its current order, overwriting any earlier
        /// numbers, so each SEQUENCENO matches the item's position.
        /// </summary>
        private void ResequenceCollection(ChangeTrackingCollection<AssertedTargetModelVM> atmList)
        {
            long seq = 1;
            foreach (var atm in atmList) {
                atm.SEQUENCENO = seq;
                seq++;
            }
        }

        /// <summary>
        /// Loads the targets a subject is asserted on and then, for each target, all of its
        /// assertions from every subject, storing the result on subjModel. With no assertions the
        /// matching list is set to a new empty list, unlike the document form, which leaves its
        /// list unchanged.
        /// </summary>
        internal void FillAssertionTarget(EAssertionSubjType targetType, SubjectDataModel subjModel, bool bConclusionsOnly = false)
        {
            var atmList = GetAllAssertions(targetType, subjModel.SUBJECT.SUBJECTID, IDtype.Subject);

            if (atmList == null || atmList.Count == 0) {
                switch (targetType) {
                    case EAssertionSubjType.Event:
                        subjModel.Events = new List<AssertedTargetModel>();
                        break;
                    case EAssertionSubjType.Family:
                        subjModel.Families = new List<AssertedTargetModel>();
                        break;
                    case EAssertionSubjType.Group:
                        subjModel.Groups = new List<AssertedTargetModel>();
                        break;
                }
                return;
            }
            switch (targetType) {
                case EAssertionSubjType.Event:
                    // Event targets are ordered by TargetSORTDATE before their assertion lists are
                    // rebuilt.
                    subjModel.Events = FillAssertionTarget(targetType, atmList).OrderBy(o => o.TargetSORTDATE).ToList();
                    // Clearing the first list does not empty the targets: they hold the assertion
                    // models in their own SubGroups lists, and the variable is reassigned for each
                    // target below.
                    atmList.Clear();
                    foreach (var evt in subjModel.Events) {
                        atmList = GetAllAssertions(targetType, evt.ItemID, IDtype.Target); // lower-level assertions
                        atmList = CheckSequenceIntegrity(atmList, false);
                        // Replaces the SubGroups built by grouping, which held only this subject's
                        // assertions, with every assertion on the target in sequence order.
                        evt.SubGroups.Clear();
                        foreach (var atm in atmList) {
                            evt.SubGroups.Add(atm);
                            if (atm.SUBJECT1ID == subjModel.SUBJECT.SUBJECTID) { // assertions with just the target are event participants - set title and preferred name
                                evt.SubjectName = atm.SubjectName;
                                evt.ActualName = atm.ActualName;
                                evt.Role1 = atm.Role1;
                                // If the subject appears in several assertions on one event, the
                                // last one in sequence order sets these values.
                                evt.ISPRINCIPAL = atm.ISPRINCIPAL;
                                evt.SEQUENCENO = atm.SEQUENCENO;
                            }
                        }
                    }
                    // Regrouping the targets themselves moves any target with a positive
                    // ParentItemID under a parent loaded from the store, so the returned list
                    // holds those parents and the targets without one. Each SubGroups list is
                    // sequenced again along the way.
                    if (bConclusionsOnly == true) {
                        subjModel.Events = FillAssertionTarget(targetType, subjModel.Events);
                    }
                    break;
                case EAssertionSubjType.Family:
                    subjModel.Families = FillAssertionTarget(targetType, atmList);
                    atmList.Clear();
                    foreach (var fam in subjModel.Families) {
                        atmList = GetAllAssertions(targetType, fam.ItemID, IDtype.Target); // lower-level assertions
                        // Family assertions are ordered by parent/child value first, then by
                        // sequence.
                        atmList = CheckSequenceIntegrity(atmList, true);
                        fam.SubGroups.Clear();
                        foreach (var atm in atmList) {
                            fam.SubGroups.Add(atm);
                            if (atm.SUBJECT1ID == subjModel.SUBJECT.SUBJECTID) { // assertions with just the target are group participants - set title and preferred name
                                fam.SubjectName = atm.SubjectName;
                                fam.ActualName = atm.ActualName;
                                fam.Role1 = atm.Role1;
                                fam.Role2 = atm.Role2;
                                // Family targets take both roles and the parent/child value of the
                                // subject's assertion, but not its principal flag or sequence
                                // number.
                                fam.PARENTCHILD = atm.PARENTCHILD;
                            }
                        }
                    }
                    if (bConclusionsOnly == true) {
                        subjModel.Families = FillAssertionTarget(targetType, subjModel.Families);
                    }
                    break;
                case EAssertionSubjType.Group:
                    subjModel.Groups = FillAssertionTarget(targetType, atmList);
                    atmList.Clear();
                    foreach (var sgm in subjModel.Groups) {
                        atmList = GetAllAssertions(targetType, sgm.ItemID, IDtype.Target); // lower-level assertions
                        atmList = CheckSequenceIntegrity(atmList, false);
                        sgm.SubGroups.Clear();
                        foreach (var atm in atmList) {
                            sgm.SubGroups.Add(atm);
                            if (atm.SUBJECT1ID == subjModel.SUBJECT.SUBJECTID) { // assertions with just the target are group participants - set title and preferred name
                                // Group targets take the subject's names and both roles; as in the
                                // other branches, the last matching assertion wins.
                                sgm.SubjectName = atm.SubjectName;
                                sgm.ActualName = atm.ActualName;
                                sgm.Role1 = atm.Role1;
                                sgm.Role2 = atm.Role2;
                            }
                        }
                    }
                    if (bConclusionsOnly == true) {
                        subjModel.Groups = FillAssertionTarget(targetType, subjModel.Groups);
                    }
                    break;
            }
        }

        /// <summary>
        /// Groups a mixed list of assertion and target models into one model per target, keyed by
        /// target ID in a dictionary. Assertion rows go under the target named by their SUBJECT2ID,
        /// which is loaded with BuildTargetModel the first time it is seen. Target rows with a
        /// positive ParentItemID go under a loaded parent, and other target rows are kept as they
        /// are. Example: assertions pointing at targets 7, 7 and 9 give two targets, with 7 holding
        /// two assertions and 9 holding one.
        /// </summary>
        private List<AssertedTargetModel> FillAssertionTarget(EAssertionSubjType targetType, List<AssertedTargetModel> srcAssertions)
        {
            var targetList = new List<AssertedTargetModel>();
            Dictionary<long, AssertedTargetModel> dictAssertedTargets = new Dictionary<long, AssertedTargetModel>();

            foreach (AssertedTargetModel atm in srcAssertions) {
                if (atm.IsTargetItem == true) {
                    if (atm.ParentItemID != null && atm.ParentItemID > 0) { // this assertion is on another assertion, not a target
                        if (dictAssertedTargets.Keys.Contains((long)atm.ParentItemID) == false) {
                            // Passing no documentID is enough here because BuildTargetModel copies
                            // DOCUMENTID from the loaded parent record.
                            AssertedTargetModel parent = BuildTargetModel(targetType, null, atm.ParentItemID);
                            parent.SubGroups.Add(atm);
                            dictAssertedTargets.Add((long)atm.ParentItemID, parent);
                        } else {
                            dictAssertedTargets[(long)atm.ParentItemID].SubGroups.Add(atm);
                        }
                    } else { // this assertion target exists already
                        // If a lower target already brought this ID in as a loaded parent, that
                        // entry's nested targets are moved over and this row takes its place.
                        AssertedTargetModel placeholder;
                        if (dictAssertedTargets.TryGetValue(atm.ItemID, out placeholder)) {
                            atm.SubGroups.AddRange(placeholder.SubGroups);
                        }
                        // Indexer assignment either adds the row or replaces the placeholder, so a
                        // target ID never appears twice in the result.
                        dictAssertedTargets[atm.ItemID] = atm;
                    }
                } else {
                    // Rows missing either subject ID or the document ID are logged and left out of
                    // every target.
                    if (atm.SUBJECT1ID == null || atm.SUBJECT2ID == null || atm.DOCUMENTID == null) {
                        LogUtil.Log("DataService.AssertionsData: Subject IDs or DocumentID were incomplete, so skipped.", ELogPriority.Information);
                        continue;
                    }
                    if (dictAssertedTargets.Keys.Contains((long)atm.SUBJECT2ID) == false) {
                        // The target is loaded once per distinct SUBJECT2ID; later rows for the
                        // same ID are only appended.
                        AssertedTargetModel target = BuildTargetModel(targetType, atm.DOCUMENTID, atm.SUBJECT2ID);
                        target.SubGroups.Add(atm);
                        dictAssertedTargets.Add((long)atm.SUBJECT2ID, target);
                    } else {
                        dictAssertedTargets[(long)atm.SUBJECT2ID].SubGroups.Add(atm);
                    }
                }
            }
            // Every dictionary entry becomes a top-level result.
            foreach (var tgt in dictAssertedTargets.Values) {
                targetList.Add(tgt);
            }
            foreach (var tgt in targetList) {
                // Each target's children are given missing sequence numbers and reordered, with
                // family targets ordered by parent/child value first. The returned list is
                // assigned back because CheckSequenceIntegrity may return a new list.
                tgt.SubGroups = CheckSequenceIntegrity(tgt.SubGroups, targetType == EAssertionSubjType.Family);
            }
            return targetList;
        }

        /// <summary>
        /// Builds the blank model used for both new targets and new assertions. ItemID -1 marks a
        /// model with no stored record, and parentID is written to both ParentItemID and
        /// SUBJECT2ID, so a new assertion already points at its target, while SUBJECT1TYPE defaults
        /// to an individual. Creator and updater are the current researcher, both timestamps are
        /// the current UTC time, each is also kept as a formatted string, and the three collections
        /// start empty so callers can add to them directly.
        /// </summary>
        public AssertedTargetModel GetNewAssertedTargetModel(long? documentID, bool isTarget, long? parentID, EAssertionSubjType aType)
        {
            return new AssertedTargetModel() {
                IsTargetItem = isTarget,
                ItemID = -1,
                ParentItemID = parentID,
                DOCUMENTID = documentID,
                AssertType = aType,
                TargetTypeCode = null,
                TargetTitle = "",
                TargetSubjectTitle = "",
                TargetTitleLocked = false,
                TargetDATE = "",
                TargetSORTDATE = 0,
                PLACESUMMARY = "",
                PLACEDETAIL = "",
                DESCRIPTION = "",
                IsMainEvent = false,
                SUBJECT1TYPE = (long)EAssertionSubjType.Individual,
                SUBJECT1ID = null,
                SUBJECT2TYPE = (long)aType,
                SUBJECT2ID = parentID,
                ROLE1CODE = null,
                ROLE2CODE = null,
                RATIONALE = "",
                INFORMANT = "",
                INFORATING = 0,
                SEQUENCENO = 0,
                EVIDENCEASSESSMENT = "",
                SOURCEDETAIL = "",
                SOURCEDETAILCOMMENTS = "",
                AKANOTE = "",
                ISPRINCIPAL = false,
                CAUSE = "",
                AGE = "",
                PARENTCHILD = EParentChild.Neither,
                REMARKS = "",
                Role1 = "",
                Role2 = "",
                SubjectName = "",
                ActualName = "",
                TIP = "",
                DocumentDate = "",
                DocumentType = "",
                UpdatedBy = "",
                CreatedBy = "",
                CREATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                CREATEDDATE = DateTime.Now.ToUniversalTime(),
                UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,
                UPDATEDDATE = DateTime.Now.ToUniversalTime(),
                CreatedDate = DateTimeUtils.DateTimeString(DateTime.Now.ToUniversalTime()),
                UpdatedDate = DateTimeUtils.DateTimeString(DateTime.Now.ToUniversalTime()),
                SubGroups = new List<AssertedTargetModel>(),
                MediaLinks = new List<MediaLinkModel>(),
                TreeRecord = new List<TreeGridRecord>()
            };
        }

        /// <summary>
        /// Creates an in-memory assertion under targetModel. Its document and kind come from the
        /// target, and so do SUBJECT2ID and ParentItemID, through the parentID argument; a target
        /// that has no stored record passes its ItemID of -1. The new model is wrapped and appended
        /// to the target's SubGroups, and the unwrapped model is returned.
        /// </summary>
        public AssertedTargetModel AddNewAssertionToTarget(AssertedTargetModelVM targetModel, long? subjectID, ESubjectType subjectType)
        {
            var newAssertion = GetNewAssertedTargetModel(targetModel.DOCUMENTID, false, targetModel.ItemID, targetModel.AssertType);
            newAssertion.REMARKS = targetModel.REMARKS; // this will be the qualifier
            // saving remarks, because they are the qualifier
            newAssertion.SUBJECT1TYPE = (long)subjectType; // individual, group or document
            newAssertion.SUBJECT1ID = subjectID;
            targetModel.SubGroups.Add(new AssertedTargetModelVM(newAssertion));

            return newAssertion;
        }

        /// <summary>
        /// Appends a blank target of the given kind to the list, wrapped in a view model, and
        /// returns the unwrapped model. Because targetID is null, no record is loaded and the
        /// target keeps ItemID -1.
        /// </summary>
        public AssertedTargetModel AddNewTargetToListOfAssertedTargets(ChangeTrackingCollection<AssertedTargetModelVM> modelList, EAssertionSubjType targetType, long? documentID)
        {

            var newModel = BuildTargetModel(targetType, documentID, null);

            modelList.Add(new AssertedTargetModelVM(newModel));
            return newModel;
        }
    }
}
