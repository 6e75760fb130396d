/*
 * Builds the repository list: one SQL query joins each repository with its creator and updater
 * names, its city, state and country place names, a count of its sources and an export date from
 * the sync table for the primary external ID, then projects each Dapper row into a top-level list
 * item with display strings and grid columns.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess;

public partial class SQLiteDataAccess
{
   #region RepositoryList
   public IEnumerable<ReposListItemModel> GetRepositoryListModels()
   {
      string sql = string.Empty;

      // A missing primary external ID becomes 0 rather than null, because comparing a null
      // parameter in the join would match no sync row at all.
      long primeID = GetPrimaryExternalID() ?? 0;

      // Every join is LEFT, so repositories without sources, places, researchers or sync rows
      // still appear; grouping by REPOSITORYID folds the one-row-per-source join back into one
      // row, and COUNT skips the null SOURCEID of an unmatched join, giving 0. The sync conditions
      // sit in ON, so a missing match leaves ExpDate null instead of dropping the repository.
      sql = "SELECT repos.*, rschr1.NAME as CrByName, rschr2.NAME as UpdByName, " +
         "SY.UPDATEDDATE as ExpDate, pp0.PLACENAME as CityName, pp1.PLACENAME as StateName, " +
         "pp2.PLACENAME as CountryName, COUNT(src.SOURCEID) as SrcCount FROM REPOSITORY repos " +
         "LEFT JOIN RESEARCHER rschr1 ON repos.CREATEDBYID = rschr1.RESEARCHERID " +
         "LEFT JOIN RESEARCHER rschr2 ON repos.UPDATEDBYID = rschr2.RESEARCHERID " +
         "LEFT JOIN SOURCE src ON repos.REPOSITORYID = src.REPOSITORYID " +
         "LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID " +
         "LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID " +
         "LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID " +
         "LEFT JOIN EXTERNALSYNC SY ON(repos.REPOSITORYID = SY.CLOOZID " +
         "AND 5 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +
         "GROUP BY repos.REPOSITORYID;";

      // Each row becomes a level-1 item with no parent, and missing researcher names become empty
      // strings. RepositoryPlace and RepositoryPlaceRev pass the place names in opposite orders.
      // COLUMN0 formats the ID with F0 under invariant culture, so ID 42 becomes "42".
      return _ClzConnection.Query(sql, new { PRIMEID = primeID }).Select(t => new ReposListItemModel()
      {
         ID = t.REPOSITORYID,
         Parent = null,
         Level = 1,
         ModelType = (long)EListModelType.repos,
         REPOSITORYID = t.REPOSITORYID,
         REPOSITORYNAME = t.REPOSITORYNAME,
         ALTERNATEID = t.ALTERNATEID,
         ADDRESS1 = t.ADDRESS1,
         ADDRESS2 = t.ADDRESS2,
         CITY = t.CityName,
         STATEPROVINCEUKCOUNTY = t.StateName,
         POSTALCODE = t.POSTALCODE,
         COUNTRY = t.CountryName,
         RepositoryPlace = TextUtils.BuildPlaceName(t.CountryName, t.StateName, t.CityName, "", "", ""),
         RepositoryPlaceRev = TextUtils.BuildPlaceName(t.CityName, t.StateName, t.CountryName, "", "", ""),
         PHONE1 = t.PHONE1,
         PHONE2 = t.PHONE2,
         EMAIL = t.EMAIL,
         HOMEPAGEURL = t.HOMEPAGEURL,
         ADDRNOTES = t.ADDRNOTES,
         ExportDate = t.ExpDate,
         ExportDateStr = DateTimeUtils.DateTimeString(t.ExpDate),
         CreatedBy = t.CrByName ?? string.Empty,
         CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
         UpdatedBy = t.UpdByName ?? string.Empty,
         UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
         CREATEDDATE = t.CREATEDDATE,
         UPDATEDDATE = t.UPDATEDDATE,
         CHILDCOUNT = t.SrcCount ?? 0,
         COLUMN0 = t.REPOSITORYID.ToString("F0", CultureInfo.InvariantCulture),
         COLUMN1 = t.REPOSITORYNAME,
         COLUMN2 = t.ADDRESS1,
         COLUMN3 = StringBuilderHelpers.BuildLocationStr(t.CityName, t.StateName, t.CountryName),
         FILENAME = t.HOMEPAGEURL,
      });
   }

   #endregion RepositoryList
}
