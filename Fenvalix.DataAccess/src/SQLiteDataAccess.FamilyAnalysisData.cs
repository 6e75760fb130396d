/*
 * Reads family group rows from SQLite and turns each into a FamilyAnalysisDataModel for analysis
 * views. The query starts from FAMILYGROUP and LEFT JOINs the linked document and its six
 * place-part levels, event type, sub-event list value, source and template. A family group with no
 * match in any joined table is therefore still returned, with nulls in those columns. The caller's
 * whereStr is placed as-is after the last join and before the semicolon. With the default empty
 * string, every family group row is returned. All reads go through the class's shared
 * _ClzConnection, which must already be open.
 */
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using Dapper;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Get list of Family Data from filter criteria (all row if no filter)
        /// </summary>
        /// <param name="whereStr">string: SQLite Where clause of IR Rating and Search Query</param>
        /// <returns>IEnumerable of FamilyAnalysisDataModel</returns>
        public IEnumerable<FamilyAnalysisDataModel> GetFamilyModelData(string whereStr = "")
        {
            //create query string with where clause from view filter
            string query = string.Format(@"SELECT " +
                "fg.DOCUMENTID as InfoRecID, " +
                "d.SOURCEID, " +
                "src.REPOSITORYID, " +
                "IFNULL(lvlu.VALUE, '') as SUBEVENTTYPE, " +
                "d.SUBJECT as IRSubject, " +
                "d.TEMPLATECODE as TemplateCode, " +
                "IFNULL(pp0.PLACENAME, 'Unspecified') as PName0, " +
                "IFNULL(pp1.PLACENAME, '') as PName1, " +
                "IFNULL(pp2.PLACENAME, '') as PName2, " +
                "IFNULL(pp3.PLACENAME, '') as PName3, " +
                "IFNULL(pp4.PLACENAME, '') as PName4, " +
                "IFNULL(pp5.PLACENAME, '') as PName5, " +
                "IFNULL(et.EVENTTYPENAME, '') as MainEventType, " +
                "et.NUMPRINCIPALS, " +
                "d.USERFILEID as UserFileID, " +
                "t.TITLE as TemplateTitle, " +
                "t.SHORTLABEL as ShortLabel, " +
                "d.YEAR, " +
                "d.MONTH, " +
                "d.DAY, " +
                "IFNULL(SUBSTR(d.SORTDATE,1,8), '00000000') as SortDate, " +
                "d.USERRATING as IRUserRating, " +
                "d.PLACESUMMARY, " +
                "d.USERFIELD1, " +
                "d.USERFIELD2, " +
                "fg.FAMILYGROUPID, " +
                "fg.TITLE, " +
                "fg.INFORATING as InfoRating " +
                "FROM FAMILYGROUP fg " +
                "LEFT JOIN DOCUMENT d ON fg.DOCUMENTID = d.DOCUMENTID " +
                "LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID " +
                "LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE " +
                "LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID " +
                "LEFT JOIN SOURCE src ON d.SOURCEID = src.SOURCEID " +
                "LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE {0};",
                whereStr);

            // Dapper's non-generic Query returns dynamic rows whose members carry the SQL column
            // aliases, so each member name here must match an alias in the query text. Columns not
            // wrapped in IFNULL can be null whenever a LEFT JOIN finds no document, so ?? supplies
            // defaults: empty strings for text, 0 for numbers. SortDate needs no default because
            // the SQL already falls back to '00000000' and keeps only the first eight characters.
            // For example, a stored 12-character value is cut to its leading 8. The ratings are
            // cast to int because SQLite returns integer columns as 64-bit values. ALTERNATEID,
            // ALTFIELD1 and ALTFIELD2 are always empty, since the query selects no columns for
            // them.
            return _ClzConnection.Query(query).Select(t => new FamilyAnalysisDataModel
            {
                InfoRecID = t.InfoRecID,
                PName0 = t.PName0 ?? string.Empty,
                PName1 = t.PName1 ?? string.Empty,
                PName2 = t.PName2 ?? string.Empty,
                PName3 = t.PName3 ?? string.Empty,
                PName4 = t.PName4 ?? string.Empty,
                PName5 = t.PName5 ?? string.Empty,
                PlaceSummary = t.PLACESUMMARY ?? string.Empty,
                IRSubject = t.IRSubject ?? string.Empty,
                TemplateCode = t.TemplateCode ?? 0,
                Year = t.YEAR ?? string.Empty,
                Month = t.MONTH ?? 0,
                Day = t.DAY ?? string.Empty,
                SortDate = t.SortDate,
                InfoRecTitle = t.TemplateTitle ?? string.Empty,
                ShortLabel = t.ShortLabel ?? string.Empty,
                MainEventType = t.MainEventType ?? string.Empty,
                SubEventType = t.SUBEVENTTYPE ?? string.Empty,
                NUMPRINCIPALS = t.NUMPRINCIPALS ?? 0,
                SOURCEID = t.SOURCEID ?? 0,
                REPOSITORYID = t.REPOSITORYID ?? 0,
                FAMILYID = t.FAMILYGROUPID ?? 0,
                FamilyInfoRating = (int)(t.InfoRating ?? 0),
                IRUserRating = (int)(t.IRUserRating ?? 0),
                UserFileID = t.UserFileID ?? string.Empty,
                USERFIELD1 = t.USERFIELD1 ?? string.Empty,
                USERFIELD2 = t.USERFIELD2 ?? string.Empty,
                ALTERNATEID = string.Empty,
                ALTFIELD1 = string.Empty,
                ALTFIELD2 = string.Empty,
                FAMILYTITLE = t.TITLE ?? string.Empty
            });
        }
    }
}
