/*
 * Loads one flat analysis row per document for source analysis: a single SQL query joins each
 * DOCUMENT row to its source, repository, place parts, event and template lookups. The dynamic
 * rows Dapper returns are then mapped into SourceAnalysisDataModel objects. Absent values are
 * replaced with empty strings, zeros or -1.
 */
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using Microsoft.CSharp.RuntimeBinder;

using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region GetSourceModelData
        /// <summary>
        /// Load a list of Source-related information from the database.
        /// </summary>
        public IEnumerable<SourceAnalysisDataModel> GetSourceModelData()
        {
            // Every join is a LEFT JOIN, so a document with no matching source, repository, place
            // part, lookup value or template still yields a row, with NULL in those columns.
            // PName0 falls back to 'Unspecified' but PName1 to PName5 fall back to an empty
            // string. SortDate keeps only the first eight characters of SORTDATE, so a longer
            // value is cut to eight and a NULL becomes '00000000'. Several columns are aliased so
            // their names match the member names read in the mapping below.
            string commandText = "SELECT d.DOCUMENTID as InfoRecID, " +
                " d.SOURCEID, d.REPOSITORYID, IFNULL(lvlu.VALUE, '') as SUBEVENTTYPE," +
                " d.PLACESUMMARY, d.SUBJECT as IRSubject," +
                " d.TEMPLATECODE as TemplateCode," +
                " IFNULL(pp0.PLACENAME, 'Unspecified') as PName0, IFNULL(pp1.PLACENAME, '') as PName1, IFNULL(pp2.PLACENAME, '') as PName2, IFNULL(pp3.PLACENAME, '') as PName3, IFNULL(pp4.PLACENAME, '') as PName4, IFNULL(pp5.PLACENAME, '') as PName5," +
                " IFNULL(et.EVENTTYPENAME, '') as MainEventType, et.NUMPRINCIPALS, t.TITLE as TemplateTitle, t.SHORTLABEL as ShortLabel, d.YEAR, d.MONTH, d.DAY, IFNULL(SUBSTR(d.SORTDATE,1,8), '00000000') as SortDate, d.USERRATING as IRUserRating, d.USERFIELD1, d.USERFIELD2, src.SOURCETITLE," +
                " src.SOURCELABEL, src.ARTICLETITLE, st.SOURCETEMPLATENAME as SOURCETYPE, d.USERFILEID as UserFileID, src.ALTERNATEID as ALTERNATEID," +
                " src.COLLECTIONNAME, src.USERRATING as UserRating, r.REPOSITORYNAME, IFNULL(lvlu2.VALUE, '') as SOURCEAUTHOR" +
        " FROM DOCUMENT d" +
        " LEFT JOIN SOURCE src ON d.SOURCEID = src.SOURCEID" + 
        " LEFT JOIN REPOSITORY r on src.REPOSITORYID = r.REPOSITORYID" +
        " LEFT JOIN PLACEPART pp0 ON d.ADM0PLACEPARTID = pp0.PLACEPARTID" +
        " LEFT JOIN PLACEPART pp1 ON d.ADM1PLACEPARTID = pp1.PLACEPARTID" +
        " LEFT JOIN PLACEPART pp2 ON d.ADM2PLACEPARTID = pp2.PLACEPARTID" +
        " LEFT JOIN PLACEPART pp3 ON d.ADM3PLACEPARTID = pp3.PLACEPARTID" +
        " LEFT JOIN PLACEPART pp4 ON d.ADM4PLACEPARTID = pp4.PLACEPARTID" +
        " LEFT JOIN PLACEPART pp5 ON d.ADM5PLACEPARTID = pp5.PLACEPARTID" +
        " LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE" +
        " LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID" +
        " LEFT JOIN LISTVALUELOOKUP lvlu2 ON src.SOURCEAUTHORID = lvlu2.LISTVALUEID" +
        " LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE" +
        " LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE;";
            // The rows come back as dynamic objects whose member names follow the column names and
            // aliases in the query. Renaming a column alias without changing the matching t.Name
            // read below breaks that read at runtime, not at compile time.
            IEnumerable<dynamic> output = _ClzConnection.Query(commandText);

            // Each ?? replaces a NULL column with a default. Text gets string.Empty, while
            // TemplateCode, Month and NUMPRINCIPALS get 0. SOURCEID and REPOSITORYID get -1, so a
            // document with no source reads as -1. The two ratings default to 0 and are cast to
            // int. InfoRecLabel, ALTFIELD1 and ALTFIELD2 are not read from the query and are
            // always set to empty. Select is deferred, so this mapping runs again each time the
            // result is enumerated.
            return output.Select(t => new SourceAnalysisDataModel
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
                SOURCEID = t.SOURCEID ?? -1,
                REPOSITORYID = t.REPOSITORYID ?? -1,
                SOURCETITLE = t.SOURCETITLE ?? string.Empty,
                SOURCEAUTHOR = t.SOURCEAUTHOR ?? string.Empty,
                ARTICLETITLE = t.ARTICLETITLE ?? string.Empty,
                SOURCELABEL = t.SOURCELABEL ?? string.Empty,
                SOURCETYPE = t.SOURCETYPE ?? string.Empty,
                COLLECTIONNAME = t.COLLECTIONNAME ?? string.Empty,
                SrcInfoRating = (int)(t.UserRating ?? 0),
                IRUserRating = (int)(t.IRUserRating ?? 0),
                REPOSITORYNAME = t.REPOSITORYNAME ?? string.Empty,
                UserFileID = t.UserFileID ?? string.Empty,
                USERFIELD1 = t.USERFIELD1 ?? string.Empty,
                USERFIELD2 = t.USERFIELD2 ?? string.Empty,
                ALTERNATEID = t.ALTERNATEID ?? string.Empty,
                InfoRecLabel = string.Empty,
                ALTFIELD1 = string.Empty,
                ALTFIELD2 = string.Empty,
            });
        }
        #endregion
    }
}
