/*
 * Imports Subject and Repository records into the current database as part of a transfer. The
 * source is either a second database read through _fenvalix2DataService (file type C2DB) or an
 * external source read through _ExtDBAccess. Each method first checks its transfer dictionary
 * entry, so a record already saved from the other list returns its stored ID. Foreign keys in a
 * copied record are remapped through the other XferIn helpers, so names, places, list values,
 * media and researchers are imported first. A non-null existing ID means the record is updated in
 * place; otherwise it is added and the new ID goes back into the transfer dictionary with a new
 * external sync link.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;


namespace Fenvalix.DataService
{
	/// <summary>
	/// ExtDataService
	/// </summary>
	public partial class ExtDataService : IExtDataService
	{
		/// <summary>
		/// Transfer a Subject entity from source to destination.
		/// </summary>
		/// <param name="ID"></param>
		/// <param name="transferObj"></param>
		/// <returns></returns>
		private long? XferInSubject(long ID, TransferObj transferObj)
		{
			// Null when no transfer object is passed, which sends the record down the insert path
			// below.
			long? existingID = transferObj?.CurrentID;

			try
			{
				CPerson pSource = new CPerson();
				// This entry's WasSaved flag is set after a successful save, so a later call for
				// the same ID takes the early return.
				TransferObj SavedTransferObj = _subjectTransfers.XferDict[ID];

				// The early return needs a positive CurrentID and WasSaved both set; an unsaved
				// entry or one with CurrentID 0 goes through the transfer again.
				if (SavedTransferObj != null && SavedTransferObj.CurrentID > 0 && SavedTransferObj.WasSaved)
				{
					// Already transferred on the other list
					return SavedTransferObj.CurrentID;
				}

				// UIDs carried on the transfer object, merged with the source record's own UID
				// list below; stays empty when there are none.
				string subjectUIDList = string.Empty;
				if (transferObj != null)
				{
					if (!string.IsNullOrEmpty(transferObj.SubjectUIDList))
					{
						subjectUIDList = transferObj.SubjectUIDList;
					}
				}

				SUBJECT subject = null;
				// Copies from a second database of the same kind only when the file type is C2DB
				// and that service exists; any other case reads the external source.
				if (_fileType == EFileInterfaceType.C2DB && _fenvalix2DataService != null)
				{
					subject = _fenvalix2DataService.GetFenvalixEntity<SUBJECT>(ID);

					if (subject != null)
					{
						if (subject.NAMEID1 != null)
						{
							// Each ID from the source database is replaced by the ID XferInName
							// returns for the current database; the text is empty because the
							// lookup goes by ID.
							subject.NAMEID1 = XferInName((long)subject.NAMEID1, (int)ESubjectNameType.Surname, "");
						}
						if (subject.NAMEID2 != null)
						{
							subject.NAMEID2 = XferInName((long)subject.NAMEID2, (int)ESubjectNameType.Given, "");
						}
						if (subject.NAMEID3 != null)
						{
							subject.NAMEID3 = XferInName((long)subject.NAMEID3, (int)ESubjectNameType.Prefix, "");
						}
						if (subject.NAMEID4 != null)
						{
							subject.NAMEID4 = XferInName((long)subject.NAMEID4, (int)ESubjectNameType.Suffix, "");
						}
						// Administrative place-part IDs are remapped the same way, one level at a
						// time, and null levels stay null.
						if (subject.ADM0PLACEPARTID != null)
						{
							subject.ADM0PLACEPARTID = XferInPlacePart((long)subject.ADM0PLACEPARTID);
						}
						if (subject.ADM1PLACEPARTID != null)
						{
							subject.ADM1PLACEPARTID = XferInPlacePart((long)subject.ADM1PLACEPARTID);
						}
						if (subject.ADM2PLACEPARTID != null)
						{
							subject.ADM2PLACEPARTID = XferInPlacePart((long)subject.ADM2PLACEPARTID);
						}
						if (subject.ADM3PLACEPARTID != null)
						{
							subject.ADM3PLACEPARTID = XferInPlacePart((long)subject.ADM3PLACEPARTID);
						}
						if (subject.ADM4PLACEPARTID != null)
						{
							subject.ADM4PLACEPARTID = XferInPlacePart((long)subject.ADM4PLACEPARTID);
						}
						if (subject.ADM5PLACEPARTID != null)
						{
							subject.ADM5PLACEPARTID = XferInPlacePart((long)subject.ADM5PLACEPARTID);
						}
						// Only a positive entity type is remapped; 0 is kept as it is.
						if (subject.ENTITYTYPEID != null && (long)subject.ENTITYTYPEID > 0)
						{
							subject.ENTITYTYPEID = XferInListValue((long)subject.ENTITYTYPEID, 0L, "");
						}

						// Researcher IDs are remapped so the audit fields point at researchers in
						// the current database.
						if (subject.UPDATEDBYID != null)
							subject.UPDATEDBYID = XferInResearcher((long)subject.UPDATEDBYID);
						if (subject.CREATEDBYID != null)
							subject.CREATEDBYID = XferInResearcher((long)subject.CREATEDBYID);
					}

					// AFN and RefNo are blank on this path, so the external link written below
					// gets empty values for them.
					pSource.AFN = "";
					pSource.RefNo = "";
					// Dereferences subject even when GetFenvalixEntity returned null. The
					// exception goes to the catch block, which shows the restore prompt.
					pSource.FSID = subject.FSFTID;
					// The source record's UIDs are merged with those carried on the transfer
					// object.
					pSource.UID = UIDUtils.CombineUIDLists(subjectUIDList, subject.UIDLIST);
					// LinkedID and UniqueID both hold the source SUBJECTID as text.
					pSource.LinkedID = subject.SUBJECTID.ToString();
					pSource.UniqueID = subject.SUBJECTID.ToString();
				}
				else
				{
					pSource = _ExtDBAccess.GetPersonByLinkedID(ID.ToString());

					long? NAMEID1 = null;
					long? NAMEID2 = null;
					long? NAMEID3 = null;
					long? NAMEID4 = null;

					// This will insert records into the Name table and get the Unique NameIDs
					if (!string.IsNullOrEmpty(pSource.Surname))
					{
						// -1 stands for no source ID, so XferInName works from the name text, and
						// an empty name leaves its ID null.
						NAMEID1 = XferInName(-1L, (int)ESubjectNameType.Surname, pSource.Surname);
					}
					if (!string.IsNullOrEmpty(pSource.Given))
					{
						NAMEID2 = XferInName(-1L, (int)ESubjectNameType.Given, pSource.Given);
					}
					if (!string.IsNullOrEmpty(pSource.Prefix))
					{
						NAMEID3 = XferInName(-1L, (int)ESubjectNameType.Prefix, pSource.Prefix);
					}
					if (!string.IsNullOrEmpty(pSource.Suffix))
					{
						NAMEID4 = XferInName(-1L, (int)ESubjectNameType.Suffix, pSource.Suffix);
					}

					// Use Alternate ID
					string strAlternateID = "";
					// The import setting picks which source identifier becomes ALTERNATEID; any
					// other setting leaves it empty.
					EAltIDHandling ImportAltIDSelection = GetImportAltID();
					switch (ImportAltIDSelection)
					{
						case EAltIDHandling.FullID:
							strAlternateID = pSource.RefNo;
							break;
						case EAltIDHandling.AFN:
							strAlternateID = pSource.AFN;
							break;
						case EAltIDHandling.FamilySearchID:
							strAlternateID = pSource.FSID;
							break;
						default:
							break;
					}

					string BirthYear = "";
					if (!string.IsNullOrEmpty(pSource.BirthYear))
					{
						// The year is the first four characters of the sort date. A sort date
						// shorter than four characters makes Substring throw, which is handled by
						// the catch block.
						BirthYear = _dataService.GetSortDate(pSource.BirthYear).Substring(0, 4);
					}

					// Four-digit years compare in numeric order as strings. For example, "1850" is
					// below "1918" and above "0000", so the person is marked not living; "1925"
					// and "0000" leave the flag unchanged.
					if (!string.IsNullOrEmpty(pSource.BirthYear) && string.Compare(BirthYear, "1918", true) < 0 && string.Compare(BirthYear, "0000", true) > 0)
					{
						pSource.IsLiving = false;
					}
					// Any death date or death place also marks the person not living, whatever the
					// birth year.
					if (!string.IsNullOrEmpty(pSource.DeathYear) || !string.IsNullOrEmpty(pSource.DeathLoc))
					{
						pSource.IsLiving = false;
					}

					// SUBJECTID -1 is only a placeholder; it is replaced by the existing ID or set
					// to null before the add.
					subject = new SUBJECT()
					{
						ADM0PLACEPARTID = null,
						ADM1PLACEPARTID = null,
						ADM2PLACEPARTID = null,
						ADM3PLACEPARTID = null,
						ADM4PLACEPARTID = null,
						ADM5PLACEPARTID = null,
						ENTITYTYPEID = null,
						SUBJECTID = -1,
						ALIAS = pSource.Alias ?? string.Empty,
						NICKNAME = pSource.NickName ?? string.Empty,
						ALTERNATEID = strAlternateID,
						ALTFIELD1 = "",
						ALTFIELD2 = "",
						EVENT1DATE = new DateField(pSource.BirthYear, _configService, _dialogService, false).StoredFormat,
						EVENT1SORTDATE = _dataService.GetSortDate(pSource.BirthYear),
						EVENT1LOCATION = pSource.BirthLoc,
						EVENT2DATE = new DateField(pSource.MarriageYear, _configService, _dialogService, false).StoredFormat,
						EVENT2SORTDATE = _dataService.GetSortDate(pSource.MarriageYear),
						EVENT2LOCATION = pSource.MarriageLoc,
						EVENT3DATE = new DateField(pSource.DeathYear, _configService, _dialogService, false).StoredFormat,
						EVENT3SORTDATE = _dataService.GetSortDate(pSource.DeathYear),
						EVENT3LOCATION = pSource.DeathLoc,
						NAMEID1 = NAMEID1,
						NAMEID2 = NAMEID2,
						NAMEID3 = NAMEID3,
						NAMEID4 = NAMEID4,
						PLACELATITUDE = "",
						PLACELONGITUDE = "",
						CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
						UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
						CREATEDDATE = System.DateTime.Now.ToUniversalTime(),
						UPDATEDDATE = System.DateTime.Now.ToUniversalTime(),
						SUBJECTTYPE = 1,
						EXTRA1 = "",
						MARRIEDNAMES = pSource.MarriedNames,
						OTHERSURNAMES = pSource.MarriedNames,
						SEX = pSource.Sex,
						ISLIVING = pSource.IsLiving != false ? (short)1 : (short)0,
						ISCOMPOSITE = 0,
						REMARKS = pSource.Remarks,
						URL = "",
						UIDLIST = UIDUtils.CombineUIDLists(subjectUIDList, pSource.UID),
						FSFTID = pSource.FSID,
						DESCRIPTION = string.Empty,
						EXTRA2 = string.Empty,
						EXTRA3 = string.Empty
					};
				}

				// With an existing ID the record overwrites that row, and the matching entry in
				// ExternalLinkModelVM is updated instead of a new link being added.
				if (existingID != null)
				{
					subject.SUBJECTID = (long)existingID;
					_dataService.UpdateFenvalixEntity(subject);
					_dataService.UpdateExternalLinkInList(ExternalLinkModelVM, (long)existingID, ESyncType.Subject, pSource.UniqueID, ID.ToString(), pSource.RefNo, pSource.AFN, pSource.FSID, pSource.UID);
				}
				else
				{
					// The ID is cleared before the add, and the ID that AddFenvalixEntity returns
					// is used from here on.
					subject.SUBJECTID = null;
					existingID = _dataService.AddFenvalixEntity(subject);
					// The sync link and the dictionary update happen only when the add returned an
					// ID; otherwise null is returned.
					if (existingID != null)
						_subjectTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.Subject, pSource.UniqueID, ID.ToString(), pSource.RefNo, pSource.AFN, pSource.FSID, pSource.UID));
				}
				SavedTransferObj.WasSaved = true;
				return existingID;
			}
			catch (System.Exception exc)
			{
				LogUtil.LogException(exc);
				// The caller gets null and the user is offered a restore of the original database.
				_dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Subject records.", "Click Continue to restore original database.", exc.Message, true);
				return null;
			}
		}

		/// <summary>
		/// Transfer Repositories to new DB
		/// </summary>
		/// <param name="ID"></param>
		/// <param name="existingID"></param>
		/// <returns></returns>
		private long? XferInRepositories(long ID, long? existingID)
		{
			try
			{
				// Uses the same already-transferred check as XferInSubject, but against the
				// repository transfer dictionary.
				TransferObj savedTransferObj = _repositoryTransfers.XferDict[ID];

				if (savedTransferObj != null && savedTransferObj.CurrentID > 0 && savedTransferObj.WasSaved)
				{
					// Already transferred on the other list
					return savedTransferObj.CurrentID;
				}

				REPOSITORY rep;
				if (_fileType == EFileInterfaceType.C2DB && _fenvalix2DataService != null)
				{
					rep = _fenvalix2DataService.GetFenvalixEntity<REPOSITORY>(ID);
					// A positive DISPLAYONEDIT media ID is remapped through XferInMedia; null or
					// non-positive values are kept.
					if (rep.DISPLAYONEDIT != null && rep.DISPLAYONEDIT > 0)
						rep.DISPLAYONEDIT = XferInMedia((long)rep.DISPLAYONEDIT);
					if (rep.UPDATEDBYID != null)
						rep.UPDATEDBYID = XferInResearcher((long)rep.UPDATEDBYID);
					if (rep.CREATEDBYID != null)
						rep.CREATEDBYID = XferInResearcher((long)rep.CREATEDBYID);
				}
				else
				{
					CRepository rSource = _ExtDBAccess.GetRepositoryByID(ID);

					// City, state and country are saved by text as place parts, and each ID stays
					// null when its text is empty.
					long? cityId = !string.IsNullOrEmpty(rSource.City) ? _dataService.SavePlacePart(rSource.City, ESystemPlacePart.City) : null;
					long? stateId = !string.IsNullOrEmpty(rSource.State) ? _dataService.SavePlacePart(rSource.State, ESystemPlacePart.State) : null;
					long? countryId = !string.IsNullOrEmpty(rSource.Country) ? _dataService.SavePlacePart(rSource.Country, ESystemPlacePart.Country) : null;

					// REPOSITORYID takes the source IDAR here; the insert path below uses it only
					// as a positive check before clearing it.
					rep = new REPOSITORY()
					{
						ALTERNATEID = string.Empty,
						ADDRESS1 = rSource.Address1,
						ADDRESS2 = rSource.Address2,
						ADDRNOTES = rSource.AddrNotes,
						CITYID = cityId,
						STATEID = stateId,
						COUNTRYID = countryId,
						PHONE1 = rSource.Phone1,
						PHONE2 = rSource.Phone2,
						HOMEPAGEURL = rSource.HomePage,
						EMAIL = rSource.Email,
						POSTALCODE = rSource.ZipCode,
						REPOSITORYNAME = rSource.AddrName,
						DISPLAYONEDIT = null,
						CREATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
						UPDATEDBYID = _dataService.GetCurrentResearcher().RESEARCHERID,
						CREATEDDATE = System.DateTime.Now.ToUniversalTime(),
						UPDATEDDATE = System.DateTime.Now.ToUniversalTime(),
						REPOSITORYID = rSource.IDAR,
					};
				}

				if (existingID != null)
				{
					// Update an existing record in the Fenvalix 5 DB
					rep.REPOSITORYID = existingID;
					_dataService.UpdateFenvalixEntity(rep);
				}
				else
				{
					// Stays 0 when the record's REPOSITORYID is not positive; in that case nothing
					// is added, 0 is returned and the entry is still marked saved.
					existingID = 0;
					if (rep.REPOSITORYID > 0)
					{
						// The ID is cleared so the add returns the new database ID.
						rep.REPOSITORYID = null;
						existingID = _dataService.AddFenvalixEntity(rep);
						// The source ID is written as both unique and linked ID, with the other
						// identifiers blank.
						if (existingID != null)
							_repositoryTransfers.UpdateID(ID, AddNewExtSyncLink((long)existingID, ESyncType.Repository, ID.ToString(), ID.ToString(), "", "", "", ""));
					}
				}
				// Marks the entry so calls from the other list return early.
				savedTransferObj.WasSaved = true;
				return existingID;
			}
			catch (System.Exception exc)
			{
				LogUtil.LogException(exc);
				// On any exception, the error is logged, the restore prompt is shown and null is
				// returned.
				_dialogService.ShowNonCriticalExceptionMessage("An error occurred while transferring Repository records.", "Click Continue to restore original database.", exc.Message, true);
				return null;
			}
		}
	}
}
