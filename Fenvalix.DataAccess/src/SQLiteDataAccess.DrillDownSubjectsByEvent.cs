/*
 * Returns every subject that takes part in one event as a child list item under that event. A
 * single SQL query starts from the event's assertion rows, ordered by sequence number. It joins in
 * the subject, role, name lookups, document, subject-document link and optional external sync
 * record. Dapper returns each result row as a dynamic object, and the method maps each row into a
 * BaseListItemModel whose Parent is the given event. For subject type 1 the actual-name columns
 * come straight from the link table; for other types they are resolved through the NAME1LOOKUP and
 * NAME2LOOKUP tables, and an unmatched name becomes an empty string.
 */
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using Fenvalix.Common;
using Devart.Data.SQLite;
using System.Data.SqlClient;
using System.Windows;
using Microsoft.Win32;
using System.Dynamic;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Defines methods for accessing the Fenvalix database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
		/// <summary>
		/// Retrieves subject details for the given Event Object.
		/// </summary>
		public IEnumerable<BaseListItemModel> GetDrillDownSubjectsByEvent(BaseListItemModel evt, long? extFileID = null)
		{
			//need the check for ISMAINEVENT for the documents that don't have all events identified
			string commandString = @"SELECT eva.DOCUMENTID, eva.SUBJECTTYPE as SubjTypeCode, eva.SUBJECTID, eva.ISPRINCIPAL, evt.DATE, eva.RATIONALE, eva.INFORMANT,				
					eva.INFORATING, eva.EVIDENCEASSESSMENT, SD.SUBJECTDOCUMENTID, doc.USERRATING, doc.TEMPLATECODE,				
					(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1,				
					(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2,				
					SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, S.NAMEID1 as NAMEID1, S.NAMEID2 as NAMEID2, 				
					S.NAMEID3 as NAMEID3, S.NAMEID4 as NAMEID4, S.ALTERNATEID as ALTERNATEID, S.ALTFIELD1 as ALTFIELD1,				
					S.ALTFIELD2 as ALTFIELD2, S.SUBJECTTYPE as SUBJECTTYPE, doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2, 				
					S.EVENT1DATE as EVENT1DATE, S.EVENT1LOCATION as EVENT1LOCATION, S.EVENT1SORTDATE as EVENT1SORTDATE, S.SEX as SEX, 
					S.ISLIVING as ISLIVING, S.EVENT2DATE as EVENT2DATE, S.EVENT2LOCATION as EVENT2LOCATION, S.EVENT2SORTDATE as EVENT2SORTDATE, 
					S.NICKNAME as NICKNAME, S.EVENT3DATE as EVENT3DATE, S.EVENT3LOCATION as EVENT3LOCATION, S.EVENT3SORTDATE as EVENT3SORTDATE, 
					SY.UPDATEDDATE as ExpDate, S.OTHERSURNAMES as OTHERSURNAMES, S.MARRIEDNAMES as MARRIEDNAMES, S.EXTRA1 as EXTRA1, 
					S.ENTITYTYPEID as ENTITYTYPEID, LV.VALUE as ENTITYTYPE, rl.ROLEDESCRIPTOR as ROLEDESC, evt.ISMAINEVENT, N1.NAMETEXT AS Name1, 
					N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, SY.* 
					FROM EVENTASSERTION eva 
					INNER JOIN EVENT evt ON evt.EVENTID = eva.EVENTID 
					LEFT JOIN SUBJECT S on eva.SUBJECTID = S.SUBJECTID 
					LEFT JOIN ROLELOOKUP rl ON eva.ROLECODE = rl.ROLECODE
					LEFT JOIN NAME1LOOKUP N1 ON (S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) 
					LEFT JOIN NAME2LOOKUP N2 ON (S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) 
					LEFT JOIN NAME3LOOKUP N3 ON (S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) 
					LEFT JOIN NAME4LOOKUP N4 ON (S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) 
					LEFT JOIN LISTVALUELOOKUP LV ON (S.ENTITYTYPEID = LV.LISTVALUEID) 
					LEFT JOIN EXTERNALSYNC SY ON (S.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @PRIMEID)
	
					LEFT JOIN DOCUMENT doc ON eva.DOCUMENTID = doc.DOCUMENTID AND evt.DOCUMENTID = doc.DOCUMENTID
					LEFT JOIN SUBJECTDOCUMENTLINK SD ON eva.DOCUMENTID = SD.DOCUMENTID AND eva.SUBJECTID = SD.SUBJECTID
					LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID 
					LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID 
					LEFT JOIN TEMPLATE ON doc.TEMPLATECODE = TEMPLATE.TEMPLATECODE 
					WHERE eva.EVENTID = @EventId ORDER BY eva.SEQUENCENO;";

			// The untyped Query yields one dynamic row per assertion, so each column is read by
			// its alias. When extFileID is null, the condition SY.SYNCFILEID = NULL is never true
			// in SQL, so no sync row joins and the SYNCID fields arrive as null. ToList runs the
			// query and mapping right away, before the method returns, rather than deferring it to
			// the caller's enumeration.
			return _ClzConnection.Query(commandString, new { EventId = evt.ID, PRIMEID = extFileID }).Select(subj =>
			{
				#region Map subjects
				// Because SUBJECT, DOCUMENT and the other tables are left-joined, any column may
				// be null; each null is turned into 0 or an empty string instead of failing the
				// cast. For example, an assertion with no SUBJECTID gives ID 0 and SUBJECTID 0.
				// Level is one deeper than the event (event Level 2 gives 3), and CHILDCOUNT 0
				// with an empty CHILDNODES collection starts the item as a leaf. BirthDate is
				// filled only for person subjects, while the vital-date strings receive the
				// subject type and all three event dates. COLUMN3 is built from the Name2 lookup
				// text and OTHERSURNAMES.
				return new BaseListItemModel { ID = (long)(subj.SUBJECTID ?? 0),
				Parent = evt,
				Level = evt.Level + 1,
				SUBJECTID = (long)(subj.SUBJECTID ?? 0),
				DocID = (long)(subj.DOCUMENTID ?? 0),
				SOURCEID = -1,	// used in sorting DrillDown Selection Screen
				ModelType = (long)EListModelType.analysisSubject,
				USERRATING = (long?)(subj.USERRATING ?? 0),
				ItemInfoRating = (long)(subj.INFORATING ?? 0),
				RATIONALE = subj.RATIONALE,
				INFORMANT = subj.INFORMANT,
				EVIDENCEASSESSMENT = subj.EVIDENCEASSESSMENT,
				ALTERNATEID = (subj.ALTERNATEID ?? ""),
				ALTFIELD1 = (subj.ALTFIELD1 ?? ""),
				ALTFIELD2 = (subj.ALTFIELD2 ?? ""),
				USERFIELD1 = (subj.USERFIELD1 ?? ""),
				USERFIELD2 = (subj.USERFIELD2 ??""),
				USERFILEID = (subj.USERFILEID ?? ""),
				RIN = (subj.SYNCID1 ?? ""),
				USERID = (subj.SYNCID2 ?? ""),
				AFN = (subj.SYNCID3 ?? ""),
				FSFT = (subj.SYNCID4 ?? ""),
				PAGE = (subj.PAGE ?? ""),
				LINE = (subj.LINE ?? ""),
				SUBJECTTYPE = (long)(subj.SUBJECTTYPE ?? 0),
				TEMPLATECODE = (long)(subj.TEMPLATECODE ?? 0),
				SUBJECTDOCUMENTID = (long)(subj.SUBJECTDOCUMENTID ?? 0),
				BirthDate = (subj.SUBJECTTYPE == (int)ESubjectType.Person)?(subj.EVENT1DATE ?? ""):"",
				EvtDate = (subj.DATE ?? string.Empty),
				IsMainEvent = subj.ISMAINEVENT != 0,
				CHILDCOUNT = 0,
				CHILDNODES = new ObservableCollection<BaseListItemModel>(),
				//COLUMN0 is the Description, key (name) used in DrillDown Left side Tree View
				COLUMN0 = StringBuilderHelpers.BuildExtdNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, "", "", "", subj.SUBJECTID ?? 0, subj.SUBJECTTYPE ?? 0),
				//COLUMN1 is the vital dates (used in Subject Block, bottom middle column)			
				COLUMN1 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)(long)(subj.SUBJECTTYPE ?? 0)),
				//COLUMN2 is ActualName plus Role Name (used in Subject Block, top middle column)
				COLUMN2 = StringBuilderHelpers.BuildActualNameStr(subj.ACTUALNAME1, subj.ACTUALNAME2, 
					subj.ACTUALNAME3, subj.ACTUALNAME4, subj.ROLEDESC, ""),
				//COLUMN3 is the Subject ID name list for the subjects Name Change list
				COLUMN3 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE ?? 0),
				//Sort Date for Vital Dates
				VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)(long)(subj.SUBJECTTYPE ?? 0)),
				};
				#endregion

			}).ToList();
		}

	}
}
