/*
 * Lists the sources held in one repository as child items of that repository. A single SQL query
 * gathers each source row with its author, publisher, website owner and media type lookup values,
 * creator and updater names, template name, repository name and place parts, and its document
 * count. Dapper returns the rows as dynamic objects, which are then copied into
 * SourceListItemModel instances linked back to the given repository.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Source

#region GetSourceListForRepository

/// <summary>
/// Returns an empty list when the repository has no sources.
/// </summary>
public List<SourceListItemModel> GetSourceListForRepository(BaseListItemModel repository)
{
string query = string.Empty;

// The LEFT JOIN to DOCUMENT yields one row per document, and GROUP BY src.SOURCEID folds them back
// to one row per source; COUNT(doc.DOCUMENTID) skips the nulls, so a source without documents
// still appears with a count of 0.
query = @"SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, lu3.VALUE as WEBSITEOWNER, pp0.PLACENAME as ReposCity,
pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, lu4.VALUE as MediaType, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, lu1.VALUE as AUTHORNAME,
lu2.VALUE as PUBLISHERNAME, COUNT(doc.DOCUMENTID) as DocCount FROM SOURCE src LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu3
ON src.WEBSITEOWNERID = lu3.LISTVALUEID LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID LEFT JOIN RESEARCHER rschr2 ON
src.UPDATEDBYID = rschr2.RESEARCHERID LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID LEFT JOIN PLACEPART pp0 ON
repos.CITYID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID LEFT JOIN DOCUMENT doc ON src.SOURCEID =
doc.SOURCEID WHERE src.REPOSITORYID = @REPOS GROUP BY src.SOURCEID;";

// Only repository.ID is sent to the query, as the @REPOS parameter.
return _ClzConnection.Query(query, new { REPOS = repository.ID }).Select(t =>
{
SourceListItemModel
 item = new SourceListItemModel();
item.ID = t.SOURCEID;
// Parent and Level place each source one step below the repository, so a repository at Level 1
// gives sources at Level 2.
item.Parent = repository;
item.Level = repository.Level + 1;
item.ModelType = (long)EListModelType.source;
item.SOURCEID = t.SOURCEID ?? 0;
item.ALTERNATEID = t.ALTERNATEID;
// For website sources the stored SOURCETITLE becomes the website name, and the displayed title is
// built by GetWebTitle from the title, article title and collection name.
item.WEBSITENAME = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? t.SOURCETITLE : string.Empty;
item.SOURCETITLE = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE;
item.SOURCELABEL = t.SOURCELABEL;
item.SOURCETEMPLATECODE = t.SOURCETEMPLATECODE;
item.SOURCETEMPLATENAME = t.SOURCETEMPLATENAME;
item.SOURCEAUTHOR = t.AUTHORNAME ?? string.Empty;
item.PUBLISHER = t.PUBLISHERNAME ?? string.Empty;
item.WebsiteOwner = t.WEBSITEOWNER ?? string.Empty;
item.ARTICLETITLE = t.ARTICLETITLE ?? string.Empty;
item.COLLECTIONNAME = t.COLLECTIONNAME ?? string.Empty;
item.URL = t.URL ?? string.Empty;
item.AccessDateStr = DateTimeUtils.DateStringFromLong(t.ACCESSDATE);
item.ACCESSDATE = t.ACCESSDATE;
item.USERRATING = t.USERRATING ?? 0;
item.REPOSITORYID = t.ReposID ?? 0;
item.REPOSITORYNAME = t.REPOSITORYNAME;
item.RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, "", "", "");
item.MediaType = t.MediaType;
item.SOURCELOCATION = t.SOURCELOCATION ?? string.Empty;
item.CreatedBy = t.CrByName ?? string.Empty;
item.CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE);
item.CREATEDDATE = t.CREATEDDATE;
item.UpdatedBy = t.UpdByName ?? string.Empty;
item.UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE);
item.UPDATEDDATE = t.UPDATEDDATE;
// The grouped document count becomes the item's child count.
item.CHILDCOUNT = t.DocCount ?? 0;
// These fields have no column in this query, so they get empty values.
item.DESCRIPTION = "";
item.FILENAME = "";
item.RIN = "";
item.USERID = "";
item.AFN = "";
item.FSFT = "";
item.ExportDate = null;
item.ExportDateStr = String.Empty;
// "F0" with the invariant culture writes the ID with no decimals or group separators, so 1234
// becomes "1234".
item.COLUMN0 = t.SOURCEID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture);
item.COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE;
item.COLUMN2 = t.AUTHORNAME ?? string.Empty;
item.COLUMN3 = t.SOURCELABEL;
return item;
}).ToList();
}

#endregion GetSourceListForRepository

        #endregion Source
    }
}
