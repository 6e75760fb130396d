/*
 * Fetches one source record by the id held in a planning search result and returns it as a list
 * item that sits one tree level below that result. A single SQL query pulls the source row
 * together with display names from lookup, researcher, template, repository and place tables, plus
 * a count of its documents. Dapper returns loosely typed rows, which are then mapped field by
 * field into the list model.
 */
using System;
using System.Collections.Generic;
using System.Data;

using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns a list holding one item when a source with srchResult.SOURCEID exists, and an
        /// empty list otherwise. The new item keeps srchResult as its Parent.
        /// </summary>
        public List<SourceListItemModel> GetSourcesBySearchResult(PlanningListItemModel srchResult)
        {
            string searchSQL = string.Empty;


            // Every join is a LEFT JOIN, so a source with no author, publisher, template or
            // repository is still returned, with those names as null. Grouping by SOURCEID makes
            // the document join count rows instead of repeating the source once per document.
            // COUNT(doc.DOCUMENTID) skips the nulls produced when no document matches, so a source
            // without documents gets DocCount 0, while one with three documents gets 3.
            searchSQL = @"SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, lu3.VALUE as WEBSITEOWNER, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, lu1.VALUE as AUTHORNAME, lu2.VALUE as PUBLISHERNAME, lu4.VALUE as MediaType, pp0.PLACENAME as ReposCity, pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, COUNT(doc.DOCUMENTID) as DocCount FROM SOURCE src LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu3 ON src.WEBSITEOWNERID = lu3.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON src.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID LEFT JOIN DOCUMENT doc ON src.SOURCEID = doc.SOURCEID WHERE src.SOURCEID = @SRC GROUP BY src.SOURCEID;";

            // Nulls from the left joins become empty strings or 0 here, and the Level is one
            // deeper than the parent, so a parent at level 2 yields an item at level 3. For
            // website sources, the stored SOURCETITLE moves into WEBSITENAME, and the displayed
            // title is built by GetWebTitle from the source title, article title and collection
            // name. COLUMN0 to COLUMN3 hold the values shown in the list's columns: the id as a
            // whole number in invariant culture, the title, the author and the label.
            return _ClzConnection.Query(searchSQL, new { SRC = srchResult.SOURCEID }).Select(t => new SourceListItemModel
            {
                ID = t.SOURCEID,
                Parent = srchResult,
                Level = srchResult.Level + 1,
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
                USERRATING = t.USERRATING == null ? 0 : t.USERRATING,
                REPOSITORYID = t.ReposID ?? 0,
                REPOSITORYNAME = t.REPOSITORYNAME,
                RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, "", "", ""),
                MediaType = t.MediaType,
                SOURCELOCATION = t.SOURCELOCATION ?? string.Empty,
                CreatedBy = t.CrByName ?? string.Empty,
                CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                UpdatedBy = t.UpdByName ?? string.Empty,
                UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                CREATEDDATE = t.CREATEDDATE,
                UPDATEDDATE = t.UPDATEDDATE,
                CHILDCOUNT = t.DocCount ?? 0,

                COLUMN0 = t.SOURCEID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
                COLUMN2 = t.AUTHORNAME ?? string.Empty,
                COLUMN3 = t.SOURCELABEL,

                DESCRIPTION = "",
                FILENAME = "",
                RIN = "",
                USERID = "",
                AFN = "",
                FSFT = "",

                ExportDate = null,
                ExportDateStr = String.Empty
            }).ToList();

        }
    }
}
