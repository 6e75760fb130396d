/*
 * Reads and searches four name lookup tables, and reads and writes rows of the PIVOTLAYOUT table,
 * all through the shared _ClzConnection using Dapper. Each name method picks one fixed SQL string
 * by tableNo (1 to 4), returns null for any other number, and then maps the dynamic rows onto list
 * models. GetNameContentList adds a use count joined from SUBJECT and stamps every row with one
 * information type fetched before the query. SearchNameContent instead chooses a label and an
 * info-type code for each row, using GetSubjTypeIndex to index into arrays. The layout methods
 * read every layout group with its column set, and insert, update or delete user layouts keyed by
 * NavTreeModel.dbRecID.
 */
using System;
using System.Collections.Generic;
using Devart.Data.SQLite;
using System.Linq;
using System.Runtime.CompilerServices;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;

namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
	{
		/// <summary>
		/// Grouping by NAMETEXT collapses duplicate texts into one item carrying the smallest
		/// NAMEID. Only table 1 also matches SUBJECTTYPE 0; the other tables match the exact
		/// subject type. Select is deferred, so the rows are mapped only when the caller enumerates
		/// the result.
		/// </summary>
		public IEnumerable<IndexedNameListItem> GetNameList(int subjectType, int tableNo)
		{
			string sql;
			switch (tableNo)
			{
				case 1:
					{
						sql = "SELECT MIN(NAMEID) as VALUEID, NAMETEXT as VALUE FROM NAME1LOOKUP WHERE SUBJECTTYPE = @SubjType OR SUBJECTTYPE = 0 GROUP By NAMETEXT ORDER By NAMETEXT;";
						break;
					}
				case 2:
					{
						sql = "SELECT MIN(NAMEID) as VALUEID, NAMETEXT as VALUE FROM NAME2LOOKUP WHERE SUBJECTTYPE = @SubjType GROUP By NAMETEXT ORDER By NAMETEXT;";
						break;
					}
				case 3:
					{
						sql = "SELECT MIN(NAMEID) as VALUEID, NAMETEXT as VALUE FROM NAME3LOOKUP WHERE SUBJECTTYPE = @SubjType GROUP By NAMETEXT ORDER By NAMETEXT;";
						break;
					}
				case 4:
					{
						sql = "SELECT MIN(NAMEID) as VALUEID, NAMETEXT as VALUE FROM NAME4LOOKUP WHERE SUBJECTTYPE = @SubjType GROUP By NAMETEXT ORDER By NAMETEXT;";
						break;
					}
				default:
					{
						return null;
					}
			}
			return _ClzConnection.Query(sql, new
			{
				SubjType = subjectType
			}).Select((dynamic t) => new IndexedNameListItem
			{
				ID = t.VALUEID,
				Name = t.VALUE
			});
		}

		public IEnumerable<ListItemContentModel> GetNameContentList(int subjectType, int tableNo, long infoTypeCode)
		{
			// Looked up once, before the query; every returned item shares its label, reporting
			// label and priority, and a null label becomes "".
			INFORMATIONTYPE InfoType = GetInformationTypeByCode(infoTypeCode);
			string sql;
			switch (tableNo)
			{
				case 1:
					{
						// The LEFT JOIN keeps names that no subject uses, and COUNT(s.SUBJECTID)
						// gives 0 for them. Grouping by VALUEID keeps each lookup row as its own
						// item even when texts repeat. Unlike GetNameList, table 1 here does not
						// add SUBJECTTYPE 0 rows.
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, COUNT(s.SUBJECTID) AS UseCount FROM NAME1LOOKUP nm LEFT JOIN SUBJECT s ON nm.NAMEID = s.NAMEID1 WHERE nm.SUBJECTTYPE = @SubjType GROUP BY VALUEID ORDER By VALUE;";
						break;
					}
				case 2:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, COUNT(s.SUBJECTID) AS UseCount FROM NAME2LOOKUP nm LEFT JOIN SUBJECT s ON nm.NAMEID = s.NAMEID2 WHERE nm.SUBJECTTYPE = @SubjType GROUP BY VALUEID ORDER By VALUE;";
						break;
					}
				case 3:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, COUNT(s.SUBJECTID) AS UseCount FROM NAME3LOOKUP nm LEFT JOIN SUBJECT s ON nm.NAMEID = s.NAMEID3 WHERE nm.SUBJECTTYPE = @SubjType GROUP BY VALUEID ORDER By VALUE;";
						break;
					}
				case 4:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, COUNT(s.SUBJECTID) AS UseCount FROM NAME4LOOKUP nm LEFT JOIN SUBJECT s ON nm.NAMEID = s.NAMEID4 WHERE nm.SUBJECTTYPE = @SubjType GROUP BY VALUEID ORDER By VALUE;";
						break;
					}
				default:
					{
						return null;
					}
			}
			return _ClzConnection.Query(sql, new
			{
				SubjType = subjectType
			}).Select((dynamic t) => new ListItemContentModel
			{
				LookupID = t.VALUEID,
				Text = t.VALUE,
				InfoTypeCode = infoTypeCode,
				InfoTypeLabel = (InfoType.LABEL ?? ""),
				ReportingLabel = (InfoType.REPORTINGLABEL ?? ""),
				ReportingPriority = InfoType.REPORTINGPRIORITY,
				SubjectType = (ESubjectType)subjectType,
				IsLookupTableType = true,
				TableType = (EContentListTable)tableNo,
				UseCount = t.UseCount
			});
		}

		/// <summary>
		/// Maps a subject type to a position (0 to 5) in the label and infoTypeCode arrays of
		/// SearchNameContent. Any value not listed falls back to 0, which holds an empty label and
		/// code 0.
		/// </summary>
		private int GetSubjTypeIndex(int subjType)
		{
			ESubjectType subjectType = (ESubjectType)subjType;
			switch (subjectType)
			{
				case ESubjectType.ALL:
					{
						return 0;
					}
				case ESubjectType.Person:
					{
						return 1;
					}
				case ESubjectType.Business:
					{
						return 2;
					}
				case ESubjectType.Building:
					{
						return 3;
					}
				case ESubjectType.Ship:
					{
						return 4;
					}
				case ESubjectType.Artifact:
					{
						return 5;
					}
				default:
					{
						return 0;
					}
			}
		}

		/// <summary>
		/// searchText is bound unchanged as the LIKE pattern, so any wildcards must come from the
		/// caller; for example, "Smi%" matches "Smith". It searches every subject type, returns a
		/// built list rather than a deferred sequence, and leaves UseCount null because nothing is
		/// joined.
		/// </summary>
		public List<ListItemContentModel> SearchNameContent(string searchText, int tableNo)
		{
			string[] label;
			long[] infoTypeCode;
			string sql;
			switch (tableNo)
			{
				case 1:
					{
						sql = "SELECT NAMEID as VALUEID, NAMETEXT as VALUE, SUBJECTTYPE FROM NAME1LOOKUP WHERE NAMETEXT LIKE @stxt;";
						// Both arrays are read at the row's GetSubjTypeIndex. For example, a
						// Business row gets index 2, giving "Business Name" and
						// SUBJ_DOC_BUSINESSNAME_INFOTYPECODE.
						label = new string[] { "", "Surname", "Business Name", "Building Name", "Ship Name", "Artifact Name" };
						infoTypeCode = new long[] { 0, Constants.SUBJ_SURNAME_INFOTYPECODE, Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE, Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE, Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE, Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE };
						break;
					}
				case 2:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, nm.SUBJECTTYPE FROM NAME2LOOKUP nm WHERE nm.NAMETEXT LIKE @stxt;";
						label = new string[] { "", "Given Name", "Owner Name", "Street Number", "Country of Registration", "Artifact Maker" };
						infoTypeCode = new long[] { 0, Constants.SUBJ_GIVENNAME_INFOTYPECODE, Constants.SUBJ_OWNERNAME_INFOTYPECODE, Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE, Constants.SUBJ_SHIPREGISTRATION_INFOTYPECODE, Constants.SUBJ_ARTIFACTMAKER_INFOTYPECODE };
						break;
					}
				case 3:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, nm.SUBJECTTYPE FROM NAME3LOOKUP nm WHERE nm.NAMETEXT LIKE @stxt;";
						// In tables 3 and 4, the Business slot is empty with code 0, so business
						// rows from those tables get no label.
						label = new string[] { "", "Prefix (name)", "", "Street Name", "Ship Call Sign", "Artifact Orginal Owner" };
						infoTypeCode = new long[] { 0, Constants.SUBJ_PREFIXNAME_INFOTYPECODE, 0, Constants.SUBJ_CURRENTSTREET_INFOTYPECODE, Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE, Constants.SUBJ_ARTIFACT_ORIG_OWNER_INFOTYPECODE };
						break;
					}
				case 4:
					{
						sql = "SELECT nm.NAMEID as VALUEID, nm.NAMETEXT as VALUE, nm.SUBJECTTYPE FROM NAME4LOOKUP nm WHERE nm.NAMETEXT LIKE @stxt;";
						label = new string[] { "", "Suffix (name)", "", "Former Street Name", "Ship Owner/Line", "Artifact Current Owner" };
						infoTypeCode = new long[] { 0, Constants.SUBJ_SUFFIXNAME_INFOTYPECODE, 0, Constants.SUBJ_FORMERSTREET_INFOTYPECODE, Constants.SUBJ_SHIPOWNER_INFOTYPECODE, Constants.SUBJ_ARTIFACT_CURRENT_OWNER_INFOTYPECODE };
						break;
					}
				default:
					{
						return null;
					}
			}
			return _ClzConnection.Query(sql, new
			{
				stxt = searchText
			}).Select((dynamic t) => new ListItemContentModel
			{
				LookupID = t.VALUEID,
				Text = t.VALUE,
				InfoTypeCode = infoTypeCode[GetSubjTypeIndex((int)t.SUBJECTTYPE)],
				InfoTypeLabel = label[GetSubjTypeIndex((int)t.SUBJECTTYPE)],
				SubjectType = (ESubjectType)t.SUBJECTTYPE,
				IsLookupTableType = true,
				TableType = (EContentListTable)tableNo,
				UseCount = null
			}).ToList();
		}

		public IEnumerable<TemplateGroupNavItem> GetLayoutTreeItemGroups()
		{
			// The LEFT JOIN attaches the column set whose COLUMNSETCODE equals the group code and
			// leaves GRIDCOLUMNS null otherwise. Rows with smaller USERDEFINED come first, so
			// layouts saved with 1 follow any with 0; after that, rows are ordered by level and
			// then sort order.
			string sql = "SELECT tg.ID, tg.TEMPLATEGROUPCODE, tg.GROUPTITLE, tg.SHOW, tg.SORTORDER, tg.PARENTGROUPCODE, tg.DEFAULTCOLUMNS,  tg.NAVIGATIONCLASS, tg.GROUPCLASS, tg.IMAGENAME, tg.LEVEL, tg.UPDATEDDATE, tg.HELPTEXT, tg.USERDEFINED, ccs.GRIDCOLUMNS, ccs.COMPOSITECOLUMNS FROM PIVOTLAYOUT tg LEFT JOIN CUSTOMCOLUMNSET ccs on tg.TEMPLATEGROUPCODE = ccs.COLUMNSETCODE Order by tg.USERDEFINED, tg.LEVEL, tg.SORTORDER";
			return _ClzConnection.Query<TemplateGroupNavItem>(sql, null, null, true, null, null);
		}

		/// <summary>
		/// A null dbRecID means a new layout, which is inserted with a fresh TEMPLATEGROUPCODE.
		/// Otherwise the stored row is loaded and only its title, help text, sort order, default
		/// columns and timestamp change; parent, level and classes stay as they were.
		/// </summary>
		public void SaveUserLayout(NavTreeModel item)
		{
			if (!item.dbRecID.HasValue)
			{
				PIVOTLAYOUT layout = new PIVOTLAYOUT();
				layout.ID = null;
				layout.TEMPLATEGROUPCODE = UniqueID.NewID();
				layout.PARENTGROUPCODE = new long?(item.ParentItemID);
				layout.LEVEL = item.Level;
				layout.GROUPCLASS = (int)item.GroupClass;
				layout.NAVIGATIONCLASS = (int)item.NavClass;
				layout.GROUPTITLE = item.Caption;
				layout.SHORTLABEL = "User Defined";
				layout.HELPTEXT = item.HintText;
				layout.USERDEFINED = 1;
				layout.SHOW = 1;
				layout.IMAGEINDEX = null;
				layout.IMAGENAME = string.Empty;
				layout.SORTORDER = item.SortOrder;
				layout.DEFAULTCOLUMNS = item.DefaultGridColumns;
				// Timestamps are stored in UTC, both here and on update.
				layout.UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime());
				int? newId = this._ClzConnection.Insert(layout, null, null);
				// The new key is written back to item, so the next save of the same item takes the
				// update branch instead of inserting again.
				item.dbRecID = (newId.HasValue ? new long?((long)newId.GetValueOrDefault()) : default(long?));
				return;
			}
			PIVOTLAYOUT existing = GetRecord<PIVOTLAYOUT>(item.dbRecID.Value);
			existing.GROUPTITLE = item.Caption;
			existing.HELPTEXT = item.HintText;
			existing.SORTORDER = item.SortOrder;
			existing.DEFAULTCOLUMNS = item.DefaultGridColumns;
			existing.UPDATEDDATE = new DateTime?(DateTime.Now.ToUniversalTime());
			this._ClzConnection.Update(existing, null, null);
		}

		public void DeleteUserLayout(NavTreeModel item)
		{
			// Deletes by dbRecID and leaves item, including its dbRecID, unchanged.
			this._ClzConnection.Delete<PIVOTLAYOUT>(item.dbRecID, null, null);
		}
	}
}
