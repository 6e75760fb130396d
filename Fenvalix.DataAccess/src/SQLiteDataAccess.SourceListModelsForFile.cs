/*
 * Reads the source list for display, one SourceListItemModel per SOURCE row. Each row is joined
 * with its author, publisher, website owner and media type lookup values, its creator and updater
 * names, its template name, and its repository with that repository's city, state and country. It
 * also joins an external-sync record for one file and counts the linked documents.
 * GetSourceListModels chooses between two nearly identical queries, one filtered by source
 * template code and one unfiltered. It runs the chosen SQL on _ClzConnection through Dapper and
 * projects each dynamic row into a model. Both branches repeat the same select list, joins and
 * mapping, so a change to one usually needs the same change in the other.
 */
using Fenvalix.Common;
using Dapper;
using Fenvalix.Models;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Data access class for SQLite databse.
    /// This class is sensitive to any changes made to 
    /// table names, attribute names and parameter declarations in sql
    /// </summary>
    public partial class SQLiteDataAccess
    {
        #region Source List ItemModels

        /// <summary>
        /// Returns the sources of one template code, or all sources when sourceTemplateCode is null
        /// or equals Constants.ALL_SOURCES. primaryFileID picks which external-sync rows are
        /// joined. Each model is a top-level list entry (Level 1, no Parent) whose CHILDCOUNT holds
        /// the number of documents joined to the source.
        /// </summary>
        public IEnumerable<SourceListItemModel> GetSourceListModels(long? sourceTemplateCode, long primaryFileID)
        {
            // Build Sql string
            string sql = string.Empty;
            // Return sources of a specific type
            if (sourceTemplateCode != null && sourceTemplateCode != Constants.ALL_SOURCES)
            {
                // SY.UPDATEDDATE is aliased as ExpDate so the mapping reads the sync row's date
                // under a name apart from the UPDATEDDATE column that src.* also brings. DocCount
                // counts only non-null DOCUMENTID values, so a source with no documents yields 0.
                sql = "SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, " +
                    "lu3.VALUE as WEBSITEOWNER, pp0.PLACENAME as ReposCity, pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, lu4.VALUE as MediaType, " +
                    "rschr1.NAME as CrByName, rschr2.NAME as UpdByName, SY.*, SY.UPDATEDDATE as ExpDate, " +
                    "lu1.VALUE as AUTHORNAME, lu2.VALUE as PUBLISHERNAME, COUNT(doc.DOCUMENTID) as DocCount ";

                sql += "FROM SOURCE src ";
                // Every join is LEFT, so a source with no author, publisher, repository or other
                // link still appears. Those columns come back null, and the mapping turns most of
                // them into empty strings or 0.
                sql += "LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu3 ON src.WEBSITEOWNERID = lu3.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID ";
                sql += "LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID ";
                sql += "LEFT JOIN RESEARCHER rschr2 ON src.UPDATEDBYID = rschr2.RESEARCHERID ";
                sql += "LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE ";
                sql += "LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID ";
                // The place parts hang off the repository rather than the source. They resolve
                // only when the repository join found a row.
                sql += "LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID ";
                sql += "LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID ";
                sql += "LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID ";
                // The sync conditions sit in the ON clause rather than in WHERE. A source with no
                // matching sync record for this file is therefore still returned, with null sync
                // columns, instead of being dropped.
                sql += "LEFT JOIN EXTERNALSYNC SY ON(src.SOURCEID = SY.CLOOZID AND SY.CLOOZRECTYPE = 2 AND SY.SYNCFILEID = @PRIMEID) ";
                // This join yields one row per document, so a source with three documents gives
                // three rows before grouping.
                sql += "LEFT JOIN DOCUMENT doc ON src.SOURCEID = doc.SOURCEID ";
                // The value is bound from the SRCTYPE property of the parameter object passed to
                // Query.
                sql += "WHERE src.SOURCETEMPLATECODE = @SRCTYPE";
                // Grouping collapses the document rows back to one per source, so the three rows
                // above become one with DocCount 3. SQLite accepts the other non-aggregated
                // columns here and takes their values from a row of the group.
                sql += " GROUP BY src.SOURCEID;";
                // Dapper buffers the rows by default, while the Select runs lazily as the caller
                // enumerates. For website-template sources, the stored SOURCETITLE becomes
                // WEBSITENAME, and the displayed title comes from GetWebTitle over the title,
                // article and collection names. Other templates keep SOURCETITLE as it is. COLUMN0
                // formats SOURCEID with F0 in the invariant culture, so 42 becomes "42" with no
                // decimals or group separators. RIN, USERID, AFN and FSFT are filled from SYNCID1
                // to SYNCID4 of the sync row.
                return _ClzConnection.Query(sql, new { SRCTYPE = sourceTemplateCode, PRIMEID = primaryFileID }).Select(t => new SourceListItemModel
                {
                    ID = t.SOURCEID,
                    Parent = null,
                    Level = 1,
                    ModelType = (long)EListModelType.source,
                    SOURCEID = t.SOURCEID ?? 0,
                    ALTERNATEID = t.ALTERNATEID,
                    WEBSITENAME = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? t.SOURCETITLE : string.Empty,
                    SOURCETITLE = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
                    SOURCELABEL = t.SOURCELABEL,
                    SOURCETEMPLATECODE = t.SOURCETEMPLATECODE,
                    SOURCETEMPLATENAME = t.SOURCETEMPLATENAME,
                    SOURCEAUTHOR = t.AUTHORNAME ?? string.Empty,
                    PUBLISHER = t.PUBLISHERNAME ?? string.Empty,
                    WebsiteOwner = t.WEBSITEOWNER ?? string.Empty,
                    ARTICLETITLE = t.ARTICLETITLE ?? string.Empty,
                    COLLECTIONNAME = t.COLLECTIONNAME ?? string.Empty,
                    URL = t.URL ?? string.Empty,
                    AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    ACCESSDATE = t.ACCESSDATE,
                    USERRATING = t.USERRATING ?? 0,
                    REPOSITORYID = t.ReposID ?? 0,
                    REPOSITORYNAME = t.REPOSITORYNAME,
                    RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, string.Empty, string.Empty, string.Empty),
                    MediaType = t.MediaType,
                    SOURCELOCATION = t.SOURCELOCATION ?? string.Empty,
                    RIN = t.SYNCID1,
                    USERID = t.SYNCID2,
                    AFN = t.SYNCID3,
                    FSFT = t.SYNCID4,
                    ExportDate = t.ExpDate,
                    ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    CHILDCOUNT = t.DocCount ?? 0,
                    REMARKS = t.REMARKS ?? string.Empty,
                    COLUMN0 = (t.SOURCEID).ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
                    COLUMN2 = t.AUTHORNAME ?? string.Empty,
                    COLUMN3 = t.SOURCELABEL,
                });
            }
            // Return all sources
            else
            {
                // This select list matches the filtered branch so that the repeated mapping below
                // finds the same columns under the same names.
                sql = "SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, " +
                    "lu3.VALUE as WEBSITEOWNER, pp0.PLACENAME as ReposCity, pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, lu4.VALUE as MediaType, " +
                    "rschr1.NAME as CrByName, rschr2.NAME as UpdByName, SY.*, SY.UPDATEDDATE as ExpDate, " +
                    "lu1.VALUE as AUTHORNAME, lu2.VALUE as PUBLISHERNAME, COUNT(doc.DOCUMENTID) as DocCount ";

                sql += "FROM SOURCE src ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu3 ON src.WEBSITEOWNERID = lu3.LISTVALUEID ";
                sql += "LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID ";
                sql += "LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID ";
                sql += "LEFT JOIN RESEARCHER rschr2 ON src.UPDATEDBYID = rschr2.RESEARCHERID ";
                sql += "LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE ";
                sql += "LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID ";
                sql += "LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID ";
                sql += "LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID ";
                sql += "LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID ";
                // The same file-specific sync condition applies here, so unfiltered results also
                // carry sync data for primaryFileID only.
                sql += "LEFT JOIN EXTERNALSYNC SY ON(src.SOURCEID = SY.CLOOZID AND SY.CLOOZRECTYPE = 2 AND SY.SYNCFILEID = @PRIMEID) ";
                sql += "LEFT JOIN DOCUMENT doc ON src.SOURCEID = doc.SOURCEID ";
                // With no WHERE clause, every source in the table is grouped into one row each.
                sql += "GROUP BY src.SOURCEID;";
                // Only PRIMEID is passed because this query has no template filter. The projection
                // repeats the filtered branch field for field, so edits to either mapping should
                // be mirrored in the other.
                return _ClzConnection.Query(sql, new { PRIMEID = primaryFileID }).Select(t => new SourceListItemModel
                {
                    ID = t.SOURCEID,
                    Parent = null,
                    Level = 1,
                    ModelType = (long)EListModelType.source,
                    SOURCEID = t.SOURCEID ?? 0,
                    ALTERNATEID = t.ALTERNATEID,
                    WEBSITENAME = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? t.SOURCETITLE : string.Empty,
                    SOURCETITLE = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
                    SOURCELABEL = t.SOURCELABEL,
                    SOURCETEMPLATECODE = t.SOURCETEMPLATECODE,
                    SOURCETEMPLATENAME = t.SOURCETEMPLATENAME,
                    SOURCEAUTHOR = t.AUTHORNAME ?? string.Empty,
                    PUBLISHER = t.PUBLISHERNAME ?? string.Empty,
                    WebsiteOwner = t.WEBSITEOWNER ?? string.Empty,
                    ARTICLETITLE = t.ARTICLETITLE ?? string.Empty,
                    COLLECTIONNAME = t.COLLECTIONNAME ?? string.Empty,
                    URL = t.URL ?? string.Empty,
                    AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE),
                    ACCESSDATE = t.ACCESSDATE,
                    USERRATING = t.USERRATING ?? 0,
                    REPOSITORYID = t.ReposID ?? 0,
                    REPOSITORYNAME = t.REPOSITORYNAME,
                    RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, string.Empty, string.Empty, string.Empty),
                    MediaType = t.MediaType,
                    SOURCELOCATION = t.SOURCELOCATION ?? string.Empty,
                    RIN = t.SYNCID1,
                    USERID = t.SYNCID2,
                    AFN = t.SYNCID3,
                    FSFT = t.SYNCID4,
                    ExportDate = t.ExpDate,
                    ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                    CHILDCOUNT = t.DocCount ?? 0,
                    REMARKS = t.REMARKS ?? string.Empty,
                    COLUMN0 = (t.SOURCEID).ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
                    COLUMN2 = t.AUTHORNAME ?? string.Empty,
                    COLUMN3 = t.SOURCELABEL,
                });
            }
        }
        #endregion // Source ItemModels
    }
}
