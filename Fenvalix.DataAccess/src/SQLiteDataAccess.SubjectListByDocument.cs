/*
 * Reads every subject linked to one document, together with that subject's details, lookup names,
 * place names, role descriptions and sync data, and turns each row into a SubjListItemModel. The
 * query is built in one string and run through Dapper on the shared _ClzConnection. The resulting
 * dynamic rows are mapped one by one in a projection that also calls NameByStrID and the
 * StringBuilderHelpers formatters. The list is materialized before it is returned.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{
		public IEnumerable<SubjListItemModel> GetSubjectListByDocument(BaseListItemModel document, long? primaryFileID)
		{
			// Every join is a LEFT JOIN, so a link row survives even when its subject, role, name,
			// place or sync row is missing; those columns are then simply null. GROUP BY
			// SD.SUBJECTDOCUMENTID collapses any duplicates the joins produce into one row per
			// link, and COUNT(doc.DOCUMENTID) counts the DOCUMENT rows matched inside that group,
			// giving 0 when the document row does not exist. ROLEDESC uses the descriptor for
			// ROLECODE and falls back to the one for ROLECODE2 when the first is null. SY.*
			// supplies the SYNCID columns read below, and rows come back ordered by DETAILLINEID.
			string sel = "SELECT "
				+ "SD.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID, "
				+ "SD.DOCUMENTID as DOCUMENTID, "
				+ "SD.SUBJECTID as SUBJECTID, "
				+ "SD.ACTUALNAME1 as ACTUALNAME1, "
				+ "SD.ACTUALNAME2 as ACTUALNAME2, "
				+ "SD.ACTUALNAME3 as ACTUALNAME3, "
				+ "SD.ACTUALNAME4 as ACTUALNAME4, "
				+ "SD.ISPRINCIPALSUBJECT as ISPRINCIPALSUBJECT, "
				+ "SD.ROLECODE as ROLECODE, "
				+ "SD.ROLECODE2 as ROLECODE2, "
				+ "SD.DETAILLINEID as DETAILLINEID, "
				+ "SD.PAGE as PAGE, "
				+ "SD.LINE as LINE, "
				+ "SD.COLNUMBER as COLNUMBER, "
				+ "SD.CREATEDBYID as LINKCREATEDBYID, "
				+ "SD.CREATEDDATE as LINKCREATEDDATE, "
				+ "SD.UPDATEDBYID as LINKUPDATEDBYID, "
				+ "SD.UPDATEDDATE as LINKUPDATEDDATE, "
				 + "S.SUBJECTID as SSUBJECTID, " //copy of subject.subjectid for SynFusion's need to differentiate subjectid in subjectdocumentlink (select distinct sd.SUBJECTID,...) junk but whatever
				+ "S.SUBJECTTYPE as SUBJECTTYPE, "
				+ "S.ISCOMPOSITE as ISCOMPOSITE, "
				+ "S.NAMEID1 as NAMEID1, "
				+ "S.NAMEID2 as NAMEID2, "
				+ "S.NAMEID3 as NAMEID3, "
				+ "S.NAMEID4 as NAMEID4, "
				+ "S.ALTERNATEID as ALTERNATEID, "
				+ "S.ALTFIELD1 as ALTFIELD1, "
				+ "S.ALTFIELD2 as ALTFIELD2, "
				+ "S.ALIAS as ALIAS, "
				+ "S.EVENT1DATE as EVENT1DATE, "
				+ "S.EVENT1LOCATION as EVENT1LOCATION, "
				+ "S.EVENT1SORTDATE as EVENT1SORTDATE, "
				+ "S.SEX as SEX, "
				+ "S.ISLIVING as ISLIVING, "
				+ "S.EVENT2DATE as EVENT2DATE, "
				+ "S.EVENT2LOCATION as EVENT2LOCATION, "
				+ "S.EVENT2SORTDATE as EVENT2SORTDATE, "
				+ "S.NICKNAME as NICKNAME, "
				+ "S.EVENT3DATE as EVENT3DATE, "
				+ "S.EVENT3LOCATION as EVENT3LOCATION, "
				+ "S.EVENT3SORTDATE as EVENT3SORTDATE, "
				+ "S.ADM0PLACEPARTID as ADM0PLACEPARTID, "
				+ "S.ADM1PLACEPARTID as ADM1PLACEPARTID, "
				+ "S.ADM2PLACEPARTID as ADM2PLACEPARTID, "
				+ "S.ADM3PLACEPARTID as ADM3PLACEPARTID, "
				+ "S.ADM4PLACEPARTID as ADM4PLACEPARTID, "
				+ "S.ADM5PLACEPARTID as ADM5PLACEPARTID, "
				+ "S.PLACELATITUDE as PLACELATITUDE, "
				+ "S.PLACELONGITUDE as PLACELONGITUDE, "
				+ "SY.UPDATEDDATE as ExpDate, "
				+ "S.OTHERSURNAMES as OTHERSURNAMES, "
				+ "S.MARRIEDNAMES as MARRIEDNAMES, "
				+ "S.REMARKS as REMARKS, "
				+ "S.EXTRA1 as EXTRA1, "
				+ "S.ENTITYTYPEID as ENTITYTYPEID, "
				+ "LV.VALUE as ENTITYTYPE, "
				+ "S.CREATEDBYID as SCREATEDBYID, "
				+ "S.CREATEDDATE as SCREATEDDATE, "
				+ "S.UPDATEDBYID as SUPDATEDBYID, "
				+ "S.UPDATEDDATE as SUPDATEDDATE, "
				+ "pp0.PLACENAME AS PName0, "
				+ "pp1.PLACENAME AS PName1, "
				+ "pp2.PLACENAME as PName2, "
				+ "pp3.PLACENAME AS PName3, "
				+ "pp4.PLACENAME AS PName4, "
				+ "pp5.PLACENAME as PName5, "
				+ "N1.NAMETEXT AS Name1, "
				+ "N2.NAMETEXT AS Name2, "
				+ "N3.NAMETEXT AS Name3, "
				+ "N4.NAMETEXT AS Name4, "
				+ "IIF(rl.ROLEDESCRIPTOR IS NULL, rrl.ROLEDESCRIPTOR, rl.ROLEDESCRIPTOR) as ROLEDESC, "
				+ "SY.*, "
				 + "COUNT(doc.DOCUMENTID) as SDCount "
				+ "FROM SUBJECTDOCUMENTLINK SD "
				+ "LEFT JOIN SUBJECT S on SD.SUBJECTID = S.SUBJECTID "
				+ "LEFT JOIN ROLELOOKUP rl ON SD.ROLECODE = rl.ROLECODE "
				+ "LEFT JOIN ROLELOOKUP rrl ON SD.ROLECODE2 = rrl.ROLECODE "
				+ "LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) "
				+ "LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) "
				+ "LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) "
				+ "LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) "
				+ "LEFT JOIN LISTVALUELOOKUP LV ON(S.ENTITYTYPEID = LV.LISTVALUEID) "
				+ "LEFT JOIN EXTERNALSYNC SY ON(S.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @PRIMEID) "
				 + "LEFT JOIN DOCUMENT doc ON SD.DOCUMENTID = doc.DOCUMENTID "
				+ "LEFT JOIN PLACEPART pp0 ON S.ADM0PLACEPARTID = pp0.PLACEPARTID "
				+ "LEFT JOIN PLACEPART pp1 ON S.ADM1PLACEPARTID = pp1.PLACEPARTID "
				+ "LEFT JOIN PLACEPART pp2 ON S.ADM2PLACEPARTID = pp2.PLACEPARTID "
				+ "LEFT JOIN PLACEPART pp3 ON S.ADM3PLACEPARTID = pp3.PLACEPARTID "
				+ "LEFT JOIN PLACEPART pp4 ON S.ADM4PLACEPARTID = pp4.PLACEPARTID "
				+ "LEFT JOIN PLACEPART pp5 ON S.ADM5PLACEPARTID = pp5.PLACEPARTID "
				+ "WHERE SD.DOCUMENTID = @DocId AND SD.SUBJECTID > 0 "
				+ "GROUP BY SD.SUBJECTDOCUMENTID "
				+ "ORDER BY SD.DETAILLINEID; ";


			// Dapper's non-generic Query returns dynamic rows whose member names are the column
			// aliases above, so each subj.X below must match an alias or a column from SY.*. The
			// anonymous object supplies the @DocId and @PRIMEID parameters.
			return _ClzConnection.Query(sel, new { DocId = document.ID, PRIMEID = primaryFileID }).Select(subj =>
			{
				// Nullable text columns are coalesced to "", and numeric IDs to 0. Name1 to Name4
				// take the lookup text only when the matching NAMEID is set, and ENTITYTYPE does
				// the same with ENTITYTYPEID. ISLIVING is true for any nonzero stored value, so 1
				// gives true while null or 0 gives false. For a Person, ACTUALNAME1 to ACTUALNAME4
				// are kept as stored. For any other subject type, each one is passed to
				// NameByStrID with its slot number (1 to 4) and the subject type. RIN, USERID, AFN
				// and FSFT come from SYNCID1 to SYNCID4 of the matched sync row. COLUMN0 formats
				// SUBJECTID with "F0" and the invariant culture, so 42 becomes "42" with no
				// decimals or group separators. Level sits one below the parent document's level.
				// COLUMN1 to COLUMN3 and VitalDatesSort are built from the raw row values rather
				// than the coalesced ones, using the subject type (0 when null).
				var subjListItemModel = new SubjListItemModel()
				{
					//EntityType (Subject table) done below
					ID = subj.SUBJECTID ?? 0,
					Parent = document, //document and not subjectdocumentlink
					Level = document.Level + 1, //subject is one more level down than document (folder->document->subject) - does not apply to document grid?
					SUBJECTID = subj.SUBJECTID ?? 0,
					SUBJECTTYPE = subj.SUBJECTTYPE ?? 0,
					ModelType = (long)EListModelType.subject,
					Name1 = subj.NAMEID1 != null ? subj.Name1 : "",
					Name2 = subj.NAMEID2 != null ? subj.Name2 : "",
					Name3 = subj.NAMEID3 != null ? subj.Name3 : "",
					Name4 = subj.NAMEID4 != null ? subj.Name4 : "",
					ALIAS = subj.ALIAS ?? "",
					NICKNAME = subj.NICKNAME ?? "",
					ALTERNATEID = subj.ALTERNATEID ?? "",
					ALTFIELD1 = subj.ALTFIELD1 ?? "",
					ALTFIELD2 = subj.ALTFIELD2 ?? "",
					EVENT1DATE = subj.EVENT1DATE ?? "",
					EVENT1LOCATION = subj.EVENT1LOCATION ?? "",
					EVENT1SORTDATE = subj.EVENT1SORTDATE ?? "",
					EVENT2DATE = subj.EVENT2DATE ?? "",
					EVENT2LOCATION = subj.EVENT2LOCATION ?? "",
					EVENT2SORTDATE = subj.EVENT2SORTDATE ?? "",
					EVENT3DATE = subj.EVENT3DATE ?? "",
					EVENT3LOCATION = subj.EVENT3LOCATION ?? "",
					EVENT3SORTDATE = subj.EVENT3SORTDATE ?? "",
					ADM0PLACEPARTID = subj.ADM0PLACEPARTID,
					ADM1PLACEPARTID = subj.ADM1PLACEPARTID,
					ADM2PLACEPARTID = subj.ADM2PLACEPARTID,
					ADM3PLACEPARTID = subj.ADM3PLACEPARTID,
					ADM4PLACEPARTID = subj.ADM4PLACEPARTID,
					ADM5PLACEPARTID = subj.ADM5PLACEPARTID,
					PLACELATITUDE = subj.PLACELATITUDE ?? "",
					PLACELONGITUDE = subj.PLACELONGITUDE ?? "",
					ADM0PLACE = subj.PName0 ?? "",
					ADM1PLACE = subj.PName1 ?? "",
					ADM2PLACE = subj.PName2 ?? "",
					ADM3PLACE = subj.PName3 ?? "",
					ADM4PLACE = subj.PName4 ?? "",
					ADM5PLACE = subj.PName5 ?? "",
					OTHERSURNAMES = subj.OTHERSURNAMES ?? "",
					MARRIEDNAMES = subj.MARRIEDNAMES ?? "",

					SEX = subj.SEX ?? "",
					ISLIVING = (short)(subj.ISLIVING ?? 0) != 0,
					EXTRA1 = subj.EXTRA1 ?? "",
					EXTRA2 = subj.EXTRA2 ?? "",
					EXTRA3 = subj.EXTRA3 ?? "",

					DESCRIPTION = subj.DESCRIPTION ?? "",
					ENTITYTYPE = subj.ENTITYTYPEID != null ? subj.ENTITYTYPE : String.Empty,
					ENTITYTYPEID = subj.ENTITYTYPEID,
					REMARKS = subj.REMARKS ?? "",
					UIDLIST = subj.UIDLIST ?? "",
					FSFTID = subj.FSFTID ?? "",
					URL = subj.URL ?? "",
					RIN = subj.SYNCID1 ?? "",
					USERID = subj.SYNCID2 ?? "",
					AFN = subj.SYNCID3 ?? "",
					FSFT = subj.SYNCID4 ?? "",
					ExportDate = subj.ExpDate,
					ExportDateStr = DateTimeUtils.DateTimeString(subj.ExpDate),
					CreatedBy = subj.CrByName ?? "",
					CreatedDateStr = DateTimeUtils.DateTimeString(subj.SCREATEDDATE),
					UpdatedBy = subj.UpdByName ?? "",
					UpdatedDateStr = DateTimeUtils.DateTimeString(subj.SUPDATEDDATE),
					CREATEDDATE = subj.SCREATEDDATE,
					UPDATEDDATE = subj.SUPDATEDDATE,
					ACTUALNAME1 = (subj.SUBJECTTYPE == (int)ESubjectType.Person ? subj.ACTUALNAME1 ?? "" : NameByStrID(subj.ACTUALNAME1 ?? "", 1, (long)(subj.SUBJECTTYPE ?? 0))),
					ACTUALNAME2 = (subj.SUBJECTTYPE == (int)ESubjectType.Person ? subj.ACTUALNAME2 ?? "" : NameByStrID(subj.ACTUALNAME2 ?? "", 2, (long)(subj.SUBJECTTYPE ?? 0))),
					ACTUALNAME3 = (subj.SUBJECTTYPE == (int)ESubjectType.Person ? subj.ACTUALNAME3 ?? "" : NameByStrID(subj.ACTUALNAME3 ?? "", 3, (long)(subj.SUBJECTTYPE ?? 0))),
					ACTUALNAME4 = (subj.SUBJECTTYPE == (int)ESubjectType.Person ? subj.ACTUALNAME4 ?? "" : NameByStrID(subj.ACTUALNAME4 ?? "", 4, (long)(subj.SUBJECTTYPE ?? 0))),
					ROLEDESC = subj.ROLEDESC ?? "",
					PAGE = subj.PAGE ?? "",
					LINE = subj.LINE ?? "",
					AGE = "",

					SUBJECTDOCUMENTID = subj.SUBJECTDOCUMENTID ?? 0, //linkdoclistmodel? - yah for FullSourceText.GetSourceText
					CHILDCOUNT = subj.SDCount ?? 0,

					COLUMN0 = subj.SUBJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
					COLUMN1 = StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SUBJECTTYPE ?? 0),
					COLUMN2 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE ?? 0),
					COLUMN3 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)(subj.SUBJECTTYPE ?? 0)),
					VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)(subj.SUBJECTTYPE ?? 0))
				};

				// Each row yields exactly one model. The ToList after the projection runs the
				// query and all the mapping inside this call, so the connection is not touched
				// later when the caller enumerates the result.
				return subjListItemModel;

			}).ToList();
		}
	}
}
