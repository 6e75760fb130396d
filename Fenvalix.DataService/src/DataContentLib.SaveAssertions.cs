using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using EVENT = Fenvalix.DataAccess.EVENT;
using EVENTASSERTION = Fenvalix.DataAccess.EVENTASSERTION;
using FAMILYASSERTION = Fenvalix.DataAccess.FAMILYASSERTION;
using FAMILYGROUP = Fenvalix.DataAccess.FAMILYGROUP;
using ROLELOOKUP = Fenvalix.Models.ROLELOOKUP;
using SUBJECTGROUP = Fenvalix.DataAccess.SUBJECTGROUP;
using SUBJECTGROUPASSERTION = Fenvalix.DataAccess.SUBJECTGROUPASSERTION;


namespace Fenvalix.DataService
{
	public partial class DataContentLib
	{
		#region Assertion methods
		// save asserted targets and their assertions recursively
		internal void SaveAssertedTarget(AssertedTargetModelVM targetItem)
		{
			// Only target items (events, families, groups) are handled here. Assertion rows go
			// through SaveAssertion, which in turn rejects target items, so each node is written
			// by exactly one of the two methods.
			if (!targetItem.IsTargetItem)
				return;

			// save sortdate with correct format, based on userID culture
			int sortDate;
			// A sort date is derived only when there is date text and no sort date has been stored
			// yet, so an existing sort date is never recalculated. If parsing fails or throws, the
			// sort date stays 0 and the save goes on, so a bad date never blocks the record.
			if (!string.IsNullOrEmpty(targetItem.TargetDATE) && targetItem.TargetSORTDATE == 0)
			{
				try
				{
					// The DateField reads the configuration service to build the sort date, so the
					// same date text can give a different sort date under a different user
					// culture.
					var dateField = new DateField(targetItem.TargetDATE, DataSvc.ConfigService(), DataSvc.DialogService(), false);
					// Only a numeric SortDate string is kept. Any other result leaves
					// TargetSORTDATE at 0.
					if (int.TryParse(dateField.SortDate, out sortDate))
						targetItem.TargetSORTDATE = sortDate;
				}

				catch (Exception)
				{ }
			}

			// An ItemID of zero or below marks an item that has no database row yet. InsertRecord
			// replaces it with the real key.
			if (targetItem.ItemID <= 0)
			{
				// add new
				try
				{
					// first strip out empty published group ids
					if (targetItem.ParentItemID != null && targetItem.ParentItemID <= 0)
						targetItem.ParentItemID = null;

					switch (targetItem.AssertType)
					{
						case EAssertionSubjType.Event:
							// save new published event type, if wanted
							if (targetItem.eventTypeRec != null && targetItem.eventTypeRec.ID <= 0 && targetItem.eventTypeRec.EVENTTYPECODE > 0)
							{
								// The new event type is saved first, and its code is copied to
								// TargetTypeCode, so that the event inserted below refers to a
								// type that already exists.
								SaveEventType(targetItem.eventTypeRec);
								targetItem.TargetTypeCode = targetItem.eventTypeRec.EVENTTYPECODE;
							}

							var rec = new EVENT
							{
								// Event type is required.  Save failure on null value because the record
								// doesn't save, and a record without an ID is created in the cache.
								EVENTTYPECODE = targetItem.TargetTypeCode,
								TITLE =targetItem.TargetTitle ?? string.Empty,
								TITLE2 = targetItem.TITLE2 ?? string.Empty,
								SUBJECTTITLE = targetItem.TargetSubjectTitle ?? string.Empty,
								TITLELOCKED = (short)(targetItem.TargetTitleLocked ? 1 : 0),
								DATE = targetItem.TargetDATE ?? string.Empty,
								HIGHEREVENTID = null,  // this gets set with the hierarchical logic
								SORTDATE = targetItem.TargetSORTDATE,
								DOCUMENTID = targetItem.DOCUMENTID,
								PLACESUMMARY = targetItem.PLACESUMMARY ?? string.Empty,
								PLACEDETAIL = targetItem.PLACEDETAIL ?? string.Empty,
								DESCRIPTION = targetItem.DESCRIPTION ?? string.Empty,
								ISMAINEVENT = (short)(targetItem.IsMainEvent ? 1 : 0),
								REMARKS = targetItem.REMARKS ?? string.Empty,
								RATIONALE = targetItem.RATIONALE ?? string.Empty,
								INFORMANT= targetItem.INFORMANT ?? string.Empty,
								INFORATING = targetItem.INFORATING,
								EVIDENCEASSESSMENT = targetItem.EVIDENCEASSESSMENT ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								SEQUENCENO = targetItem.SEQUENCENO,
								CREATEDBYID = targetItem.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								CREATEDDATE = targetItem.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
								UPDATEDBYID = targetItem.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								UPDATEDDATE = targetItem.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()

							};
							// The returned key must be stored on the item before the children loop
							// runs, because every child takes its parent link from ItemID.
							targetItem.ItemID = DataSvc.GetDataAccess().InsertRecord(rec);
							break;

						case EAssertionSubjType.Family:
							var fam = new FAMILYGROUP
							{
								// first subject is required.  Save failure on null value because the record
								// doesn't save, and a record without an ID is created in the cache.
								HIGHERFAMILYID = null,  // this gets set with the hierarchical logic
								DOCUMENTID = targetItem.DOCUMENTID,
								TITLE = targetItem.TargetTitle ?? string.Empty,
								TITLELOCKED = (short)(targetItem.TargetTitleLocked ? 1 : 0),
								REMARKS = targetItem.REMARKS ?? string.Empty,
								RATIONALE = targetItem.RATIONALE ?? string.Empty,
								INFORMANT = targetItem.INFORMANT ?? string.Empty,
								INFORATING = targetItem.INFORATING,
								EVIDENCEASSESSMENT = targetItem.EVIDENCEASSESSMENT ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								SEQUENCENO = targetItem.SEQUENCENO,
								CREATEDBYID = targetItem.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								CREATEDDATE = targetItem.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
								UPDATEDBYID = targetItem.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								UPDATEDDATE = targetItem.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()

							};
							targetItem.ItemID = DataSvc.GetDataAccess().InsertRecord(fam);
							break;

						case EAssertionSubjType.Group:
							var grp = new SUBJECTGROUP
							{
								// first subject is required.  Save failure on null value because the record
								// doesn't save, and a record without an ID is created in the cache.
								HIGHERGROUPID = targetItem.ParentItemID,
								DOCUMENTID = targetItem.DOCUMENTID,
								TITLE = targetItem.TargetTitle ?? string.Empty,
								GROUPTYPECODE = targetItem.TargetTypeCode,
								DATE = targetItem.TargetDATE ?? string.Empty,
								SORTDATE = targetItem.TargetSORTDATE,
								REMARKS = targetItem.REMARKS ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								CREATEDBYID = targetItem.CREATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								CREATEDDATE = targetItem.CREATEDDATE ?? DateTime.Now.ToUniversalTime(),
								UPDATEDBYID = targetItem.UPDATEDBYID ?? DataSvc.GetCurrentResearcher().RESEARCHERID,  // current user
								UPDATEDDATE = targetItem.UPDATEDDATE ?? DateTime.Now.ToUniversalTime()

							};
							targetItem.ItemID = DataSvc.GetDataAccess().InsertRecord(grp);
							break;
					}

					// crawl subgroups array
					if (targetItem.SubGroups != null)
					{
						// Every child points to the freshly inserted parent. For assertion
						// children, SUBJECT2ID becomes the EVENTID, FAMILYGROUPID or GROUPID
						// column when SaveAssertion writes them.
						foreach (var child in targetItem.SubGroups)
						{
							child.ParentItemID = targetItem.ItemID; // update the new sub-assertion's parent event link
							// if it's an assertion, set its 'SubjectX' values equal to parent item unless its null
							if (child.IsTargetItem == false)
								child.SUBJECT2ID = targetItem.ItemID;
						}
					}

				}

				catch (Exception ex)
				{
					// Right now, I am not sure which method throws this.  30 Jan 2023
					LogUtil.Log($"Last record type: {DataSvc.GetDataAccess().LastRecordType}", ELogPriority.Error);
					// The logged record type, assert type, document ID and type code are the
					// fields most likely to explain a rejected insert. Null values get their own
					// log lines so they can be told apart from missing log entries.
					LogUtil.LogException(ex);
					LogUtil.Log($"Assert type: {targetItem.AssertType.ToString()}", ELogPriority.Error);

					if (targetItem.DOCUMENTID.HasValue)
						LogUtil.Log($"Doc ID: {targetItem.DOCUMENTID.ToString()}", ELogPriority.Error);
					else
						LogUtil.Log($"DocumentID was null", ELogPriority.Error);

					if (targetItem.TargetTypeCode.HasValue)
						LogUtil.Log($"TargetTypeCode: {targetItem.TargetTypeCode.ToString()}", ELogPriority.Error);
					else
						LogUtil.Log($"TargetTypeCode was null", ELogPriority.Error);

					// Clearing this flag marks the whole save as failed. The method still goes on
					// to removed items and children afterwards.
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The new asserted target item could not be added to the database.", "Contact Fenvalix support.", ex.Message);
				}
			}


			else if (targetItem.IsChanged)
			{
				// update existing
				try
				{
					// first strip out empty higher event ids
					if (targetItem.ParentItemID != null && targetItem.ParentItemID <= 0)
						targetItem.ParentItemID = null;

					// On update, the keys come from ItemID, and any new event type is not saved
					// here. The type code must already point to an existing lookup row.
					switch (targetItem.AssertType)
					{
						case EAssertionSubjType.Event:
							var rec = new EVENT
							{
								EVENTID = targetItem.ItemID,
								// Event type is not allowing null (unset) because it was declined earlier than this method
								// and since it's a FK in the existing record we don't have to be logically null out here
								// also.  Passing a null chokes DevartSQLite and it saves an empty string into the db
								// overwriting an existing value
								EVENTTYPECODE = targetItem.TargetTypeCode,
								SUBJECTTITLE = targetItem.TargetSubjectTitle ?? string.Empty,
								TITLELOCKED = (short)(targetItem.TargetTitleLocked ? 1 : 0),
								HIGHEREVENTID = null,  // this gets set with the hierarchical logic
								DOCUMENTID = targetItem.DOCUMENTID,
								TITLE = targetItem.TargetTitle ?? string.Empty,
								TITLE2 = targetItem.TITLE2 ?? string.Empty,
								DATE = targetItem.TargetDATE ?? string.Empty,
								SORTDATE = targetItem.TargetSORTDATE,
								PLACESUMMARY = targetItem.PLACESUMMARY ?? string.Empty,
								PLACEDETAIL = targetItem.PLACEDETAIL ?? string.Empty,
								DESCRIPTION = targetItem.DESCRIPTION ?? string.Empty,
								REMARKS = targetItem.REMARKS ?? string.Empty,
								ISMAINEVENT = (short)(targetItem.IsMainEvent ? 1 : 0),
								RATIONALE = targetItem.RATIONALE ?? string.Empty,
								INFORMANT = targetItem.INFORMANT ?? string.Empty,
								INFORATING = targetItem.INFORATING,
								EVIDENCEASSESSMENT = targetItem.EVIDENCEASSESSMENT ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								SEQUENCENO = targetItem.SEQUENCENO,
								CREATEDBYID = targetItem.CREATEDBYID,
								CREATEDDATE = targetItem.CREATEDDATE,
								UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,  // always current user
								UPDATEDDATE = DateTime.Now.ToUniversalTime()

							};
							// The created-by and created-date values are carried over from the
							// item unchanged. Only the updated-by and updated-date values are
							// restamped with the current researcher and UTC time.
							DataSvc.GetDataAccess().UpdateRecord(rec);
							break;

						case EAssertionSubjType.Family:
							var fam = new FAMILYGROUP
							{
								FAMILYGROUPID = targetItem.ItemID,
								HIGHERFAMILYID = null,  // this gets set with the hierarchical logic
								DOCUMENTID = targetItem.DOCUMENTID,
								TITLE = targetItem.TargetTitle ?? string.Empty,
								TITLELOCKED = (short)(targetItem.TargetTitleLocked ? 1 : 0),
								REMARKS = targetItem.REMARKS ?? string.Empty,
								RATIONALE = targetItem.RATIONALE ?? string.Empty,
								INFORMANT = targetItem.INFORMANT ?? string.Empty,
								INFORATING = targetItem.INFORATING,
								EVIDENCEASSESSMENT = targetItem.EVIDENCEASSESSMENT ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								SEQUENCENO = targetItem.SEQUENCENO,
								CREATEDBYID = targetItem.CREATEDBYID,
								CREATEDDATE = targetItem.CREATEDDATE,
								UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,  // always current user
								UPDATEDDATE = DateTime.Now.ToUniversalTime()

							};
							DataSvc.GetDataAccess().UpdateRecord(fam);
							break;

						case EAssertionSubjType.Group:
							var grp = new SUBJECTGROUP
							{
								GROUPID = targetItem.ItemID,
								HIGHERGROUPID = targetItem.ParentItemID,
								TITLE = targetItem.TargetTitle ?? string.Empty,
								GROUPTYPECODE = targetItem.TargetTypeCode,
								DATE = targetItem.TargetDATE ?? string.Empty,
								SORTDATE = targetItem.TargetSORTDATE,
								REMARKS = targetItem.REMARKS ?? string.Empty,
								TIP = targetItem.TIP ?? string.Empty,
								SEQUENCENO = targetItem.SEQUENCENO,
								CREATEDBYID = targetItem.CREATEDBYID,
								CREATEDDATE = targetItem.CREATEDDATE,
								UPDATEDBYID = DataSvc.GetCurrentResearcher().RESEARCHERID,  // always current user
								UPDATEDDATE = DateTime.Now.ToUniversalTime()

							};
							DataSvc.GetDataAccess().UpdateRecord(grp);
							break;
					}

					// crawl subgroups array
					if (targetItem.SubGroups != null)
					{
						// The parent link is reapplied even on update, so children that were moved
						// under this item in the tree follow it.
						foreach (var child in targetItem.SubGroups)
						{
							child.ParentItemID = targetItem.ItemID; // update the new sub-assertion's parent event link
							// if it's an assertion, set its SUBJECT2ID equal to parent item unless it's null
							if (child.IsTargetItem == false)
							child.SUBJECT2ID = targetItem.ItemID;
						}
					}
				}

				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					// The failure flag is shared with the insert path, so one failed node marks
					// the whole transaction.
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("There was an error while updating an event or family.", "Contact Fenvalix support.  Database may be corrupt.", ex.Message);
				}
			}

			// crawl subgroups array to find removed items
			if (targetItem.SubGroups != null)
			{
				// Deletions run before the children are saved. Items whose ItemID is -1 were never
				// stored, so they are only dropped from the collection and nothing is deleted.
				foreach (var child in targetItem.SubGroups.RemovedItems)
				{
					// Removed targets go through DeleteAssertedTarget. Removed assertions are
					// deleted by their type and ID.
					if (child.IsTargetItem && child.ItemID > -1)
						DeleteAssertedTarget(child);
					else if (child.ItemID > -1)
						DeleteAssertion(child.AssertType, child.ItemID);
				}
			}

			// gather assertions before targets since asserted targets can be assertions
			if (targetItem.SubGroups != null)
			{
				// crawl subgroups array
				// It is here because you have to get the ItemID of the new target first
				foreach (var child in targetItem.SubGroups)
				{
					// Recursion happens only after this item has its key, so new children can link
					// to it. Nested targets repeat the same insert, delete and recurse steps at
					// their own level.
					if (child.IsTargetItem)
						SaveAssertedTarget(child);
					else
						SaveAssertion(child);
				}
			}
		}


		/// <summary>
		/// This saves one assertion row (a subject's link to an event, family or group) and does
		/// not recurse. Its parent link in SUBJECT2ID must already be set by SaveAssertedTarget.
		/// </summary>
		internal void SaveAssertion(AssertedTargetModelVM assertion)
		{
			// Target items are skipped here, since SaveAssertedTarget writes them.
			if (assertion.IsTargetItem)
				return;

			// validate documentID
			if (assertion.DOCUMENTID == null || assertion.DOCUMENTID <= 0)
			{
				// An assertion with no document is not saved and no error is shown. Only a warning
				// is logged, and the transaction flag is left unchanged.
				LogUtil.Log("WARNING:  Attempeted to save an assertion with no document ID (null or -1)");
				return;
			}

			// An ItemID of zero or below means insert. A positive ItemID means update, but only
			// when IsChanged is set.
			if (assertion.ItemID <= 0)
			{
				// add new
				try
				{
					switch (assertion.AssertType)
					{
						// A new role is created only when the code is zero or negative and text
						// was typed. A null ROLE1CODE fails the <= 0 test because of C# lifted
						// comparison, so typed text alone with a null code does not create a role.
						case EAssertionSubjType.Event:
							// the user is trying to insert a new lookup value for a role,
							// so let's check for the text value in the role column combo
							if (assertion.ROLE1CODE <= 0 && !string.IsNullOrEmpty(assertion.Role1))
							{
								// then go ahead and save it as a new role record since they've done everything
								// we've asked to define a new value for the Role column correctly
								var roleRec = new ROLELOOKUPVM(
									new ROLELOOKUP
									{
										ROLECODE = UniqueID.NewID(), // we've added a sequence number to the table, but client will use guids
										ROLEDESCRIPTOR = assertion.Role1,
										INFOTYPECODE = 600,  // we are only allow events in this iteration of the software
										UPDATEDDATE = DateTime.Now.ToUniversalTime(),
										STANDARD = false // this is a user defined specification
									}); ;
								// The role row must exist before the assertion refers to its code,
								// so it is saved first and its generated code is copied back.
								SaveRoleModel(roleRec);
								assertion.ROLE1CODE = roleRec.ROLECODE;
							}
							else if (string.IsNullOrEmpty(assertion.Role1))
							{
								// role was erased, so null out the value
								assertion.ROLE1CODE = null;
							}
							// Only EVENTID and SUBJECTID are required by the table. Every other
							// text column is written as an empty string instead of null.
							var eventAssertion = new EVENTASSERTION
							{
								// only EVENTID and SUBJECT1ID are NOT NULL in the table
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								EVENTID = assertion.SUBJECT2ID,
								ISPRINCIPAL = (short)(assertion.ISPRINCIPAL ? 1 : 0),
								CAUSE = assertion.CAUSE ?? string.Empty,
								AGE = assertion.AGE ?? string.Empty,
								ROLECODE = assertion.ROLE1CODE,
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE ?? string.Empty,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? "",
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty
							};
							// get the ID so child items can link up to this assertion, etc...
							assertion.ItemID = DataSvc.GetDataAccess().InsertRecord(eventAssertion);
							// Only event assertions create new role lookups. Family and group
							// assertions store whatever codes they already hold.
							break;

						// For families, ROLE1CODE and ROLE2CODE map to RELATION1CODE and
						// RELATION2CODE, one for each side of the relation. PARENTCHILD is
						// narrowed to a short to fit the column type.
						case EAssertionSubjType.Family:
							var familyAssertion = new FAMILYASSERTION
							{
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								SUBJECT2TYPE = assertion.SUBJECT2TYPE,
								FAMILYGROUPID = assertion.SUBJECT2ID,
								RELATION1CODE = assertion.ROLE1CODE, // role
								RELATION2CODE = assertion.ROLE2CODE,
								PARENTCHILD = (short)assertion.PARENTCHILD,
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE ?? string.Empty,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? string.Empty,
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty
							};
							// get the ID so child items can link up to this assertion, etc...
							assertion.ItemID = DataSvc.GetDataAccess().InsertRecord(familyAssertion);
							break;

						// For groups, SUBJECT2TYPE holds the group type code, not a subject type.
						case EAssertionSubjType.Group:
							var groupAssertion = new SUBJECTGROUPASSERTION
							{
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								GROUPTYPECODE = assertion.SUBJECT2TYPE,
								GROUPID = assertion.SUBJECT2ID,
								ROLECODE = assertion.ROLE1CODE, // role
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE ?? string.Empty,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? string.Empty
							};
							// get the ID so child items can link up to this assertion, etc...
							assertion.ItemID = DataSvc.GetDataAccess().InsertRecord(groupAssertion);
							break;
					}
				}

				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					// A failed insert leaves ItemID at zero or below, so the item is treated as
					// new again on the next save.
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The new media link could not be added to the database.", "Contact Fenvalix support.", ex.Message);
				}
			}

			else if (assertion.IsChanged)
			{
				// update existing
				try
				{
					switch (assertion.AssertType)
					{
						// The same role rule applies on update: new text with no code creates a
						// role, and cleared text clears the code.
						case EAssertionSubjType.Event:
							// the user is trying to insert a new lookup value for a role,
							// so let's check for the text value in the role column combo
							if (assertion.ROLE1CODE <= 0 && !string.IsNullOrEmpty(assertion.Role1))
							{
								// then go ahead and save it as a new role record since they've done everything
								// we've asked to define a new value for the Role column correctly
								var roleRec = new ROLELOOKUPVM(
									new ROLELOOKUP
									{
										ROLECODE = UniqueID.NewID(), // we've added a sequence number to the table, but client will use guids
										ROLEDESCRIPTOR = assertion.Role1,
										INFOTYPECODE = 600,  // we are only allow events in this iteration of the software
										UPDATEDDATE = DateTime.Now.ToUniversalTime(),
										STANDARD = false // this is a user defined specification
									}); ;
								SaveRoleModel(roleRec);
								assertion.ROLE1CODE = roleRec.ROLECODE;
							}
							else if (string.IsNullOrEmpty(assertion.Role1))
							{
								// role was erased, so null out the value
								assertion.ROLE1CODE = null;
							}
							var eventAssertion = new EVENTASSERTION
							{
								ASSERTIONID = assertion.ItemID,
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								EVENTID = assertion.SUBJECT2ID,
								ROLECODE = assertion.ROLE1CODE,
								ISPRINCIPAL = (short)(assertion.ISPRINCIPAL ? 1 : 0),
								CAUSE = assertion.CAUSE ?? string.Empty,
								AGE = assertion.AGE ?? string.Empty,
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE ?? string.Empty,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? string.Empty,
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty
							};
							// The update rewrites every column from the item, so a field left null
							// on the view model replaces the stored value.
							DataSvc.GetDataAccess().UpdateRecord(eventAssertion);
							break;

						case EAssertionSubjType.Family:
							var familyAssertion = new FAMILYASSERTION
							{
								ASSERTIONID = assertion.ItemID,
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								SUBJECT2TYPE = assertion.SUBJECT2TYPE,
								FAMILYGROUPID = assertion.SUBJECT2ID,
								RELATION1CODE = assertion.ROLE1CODE,
								RELATION2CODE = assertion.ROLE2CODE,
								PARENTCHILD = (short)assertion.PARENTCHILD,
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE ?? string.Empty,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? string.Empty,
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty
							};
							DataSvc.GetDataAccess().UpdateRecord(familyAssertion);
							break;

						case EAssertionSubjType.Group:
							var groupAssertion = new SUBJECTGROUPASSERTION
							{
								ASSERTIONID = assertion.ItemID,
								DOCUMENTID = assertion.DOCUMENTID,
								SUBJECTTYPE = assertion.SUBJECT1TYPE,
								SUBJECTID = assertion.SUBJECT1ID,
								GROUPTYPECODE = assertion.SUBJECT2TYPE,
								GROUPID = assertion.SUBJECT2ID,
								ROLECODE = assertion.ROLE1CODE,
								REMARKS = assertion.REMARKS ?? string.Empty,
								RATIONALE = assertion.RATIONALE,
								INFORMANT = assertion.INFORMANT ?? string.Empty,
								INFORATING = assertion.INFORATING,
								SEQUENCENO = assertion.SEQUENCENO,
								SOURCEDETAIL = assertion.SOURCEDETAIL ?? string.Empty,
								SOURCEDETAILCOMMENTS = assertion.SOURCEDETAILCOMMENTS ?? string.Empty,
								AKANOTE = assertion.AKANOTE ?? string.Empty,
								EVIDENCEASSESSMENT = assertion.EVIDENCEASSESSMENT ?? string.Empty
							};
							DataSvc.GetDataAccess().UpdateRecord(groupAssertion);
							break;
					}
				}

				catch (Exception ex)
				{
					LogUtil.LogException(ex);
					// A failed update clears the transaction flag just as a failed insert does.
					// The item keeps its ItemID.
					SaveFenvalixDBTransaction = false;
					DataSvc.DialogService().ShowExceptionMessage("The modified assertion item is missing from the database.", "Contact Fenvalix support.", ex.Message);
				}
			}
		}


		#endregion
	}
}
