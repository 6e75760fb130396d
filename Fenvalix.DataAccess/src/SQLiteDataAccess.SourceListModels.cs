/*
 * Builds the list rows for the source view by running one SQLite query through Dapper that joins
 * each source to its lookup values, researchers, template, repository places, documents and export
 * sync record. Rows are grouped per source, so document rows collapse into a count. Each dynamic
 * row is then projected into a top-level SourceListItemModel. An optional template code chooses
 * between a filtered and an unfiltered copy of the same query, and the two copies must be kept in
 * step.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Fenvalix.Common;
using System.Collections;

namespace Fenvalix.DataAccess
{
	public partial class SQLiteDataAccess
    {
		#region Source
		/// <summary>
		/// Returns a lazily projected sequence. Dapper's Query buffers the rows by default, but the
		/// Select runs again on each enumeration. That means GetWebTitle and the date formatting
		/// are repeated every time the caller enumerates the result.
		/// </summary>
		public IEnumerable<SourceListItemModel> GetSourceListModels(long? sourceTemplateCode)
		{
			// Both branches assign this and the result below, so the method never returns null.
			string sql = string.Empty;
			IEnumerable<SourceListItemModel> sourceListModels = null;

			// Feeds @PRIMEID for the export-sync join. When there is no primary external ID, 0 is
			// used, so only sync rows whose SYNCFILEID is 0 can supply ExpDate; otherwise ExpDate
			// comes back null.
			long externID = GetPrimaryExternalID() ?? 0;

			// A null code or Constants.ALL_SOURCES both take the unfiltered branch, which
			// lists sources of every template.
			if (sourceTemplateCode.HasValue && sourceTemplateCode != Constants.ALL_SOURCES)
			{
				// Filtered query, identical to the unfiltered one except for the WHERE on
				// SOURCETEMPLATECODE. COUNT(doc.DOCUMENTID) counts only matched documents, so a
				// source with no documents still appears, with DocCount 0. SQLite allows the other
				// selected columns alongside GROUP BY src.SOURCEID and takes them from a row of
				// each group.
				sql = @"SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, " +
					"lu3.VALUE as WEBSITEOWNER, " +
					"lu1.VALUE as AUTHORNAME, lu2.VALUE as PUBLISHERNAME, lu4.VALUE as MediaType, " +
					"SY.UPDATEDDATE as ExpDate, " +
					"pp0.PLACENAME as ReposCity, pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, " +
					"rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(doc.DOCUMENTID) as DocCount " +

					"FROM SOURCE src " +

					"LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu3 ON src.WEBSITEOWNERID = lu3.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID " +
					"LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID " +
					"LEFT JOIN RESEARCHER rschr2 ON src.UPDATEDBYID = rschr2.RESEARCHERID " +

					"LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE " +
					"LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +
					"LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID " +
					"LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID " +
					"LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID " +
					"LEFT JOIN DOCUMENT doc ON src.SOURCEID = doc.SOURCEID " +
					"LEFT JOIN EXTERNALSYNC SY ON(src.SOURCEID = SY.CLOOZID AND 2 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +

					"WHERE src.SOURCETEMPLATECODE = @SRCTYPE " +
					"GROUP BY src.SOURCEID;";

				// The anonymous object binds @SRCTYPE to the template code and @PRIMEID to the
				// external ID. Columns arrive as dynamic members named after the SQL aliases, such
				// as ReposID, ExpDate and DocCount.
				sourceListModels = _ClzConnection.Query(sql, new { SRCTYPE = sourceTemplateCode, PRIMEID = externID, }).Select(t =>
				{
					// Level 1 with no Parent makes every source a root item. ID takes SOURCEID as
					// read, while the SOURCEID property falls back to 0 on null. For the website
					// template, WEBSITENAME keeps the raw title while SOURCETITLE and COLUMN1 take
					// GetWebTitle's result; other templates get an empty WEBSITENAME. COLUMN0
					// formats the ID with "F0" and invariant culture, so 42 becomes "42" with no
					// decimals or grouping.
					SourceListItemModel model = new SourceListItemModel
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
						RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, "", "", ""),
						MediaType = t.MediaType,
						SOURCELOCATION = t.SOURCELOCATION ?? string.Empty,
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
						COLUMN0 = t.SOURCEID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
						COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
						COLUMN2 = (t.AUTHORNAME ?? string.Empty),
						COLUMN3 = t.SOURCELABEL,
					};

					// Text fields that may be null in the database are coalesced to empty strings,
					// numeric counts and ratings to 0. Title, label, template name, repository
					// name and media type pass through unchanged and may be null.
					return model;
				});
			}
			else
			{
				// Unfiltered copy used for a null code or ALL_SOURCES. Any column, join or alias
				// change here must also be made in the filtered query above, or the two views will
				// return different shapes.
				sql = @"SELECT src.*, repos.REPOSITORYNAME, repos.REPOSITORYID as ReposID, st.SOURCETEMPLATENAME, " +
					"lu3.VALUE as WEBSITEOWNER, " +
					"lu1.VALUE as AUTHORNAME, lu2.VALUE as PUBLISHERNAME, lu4.VALUE as MediaType, " +
					"SY.UPDATEDDATE as ExpDate, " +
					"pp0.PLACENAME as ReposCity, pp1.PLACENAME as ReposState, pp2.PLACENAME as ReposCountry, " +
					"rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(doc.DOCUMENTID) as DocCount " +

					"FROM SOURCE src " +

					"LEFT JOIN LISTVALUELOOKUP lu1 ON src.SOURCEAUTHORID = lu1.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu2 ON src.PUBLISHERID = lu2.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu3 ON src.WEBSITEOWNERID = lu3.LISTVALUEID " +
					"LEFT JOIN LISTVALUELOOKUP lu4 ON src.MEDIATYPEID = lu4.LISTVALUEID " +
					"LEFT JOIN RESEARCHER rschr1 ON src.CREATEDBYID = rschr1.RESEARCHERID " +
					"LEFT JOIN RESEARCHER rschr2 ON src.UPDATEDBYID = rschr2.RESEARCHERID " +

					"LEFT JOIN SOURCETEMPLATE st ON src.SOURCETEMPLATECODE = st.SOURCETEMPLATECODE " +
					"LEFT JOIN REPOSITORY repos ON src.REPOSITORYID = repos.REPOSITORYID " +
					"LEFT JOIN PLACEPART pp0 ON repos.CITYID = pp0.PLACEPARTID " +
					"LEFT JOIN PLACEPART pp1 ON repos.STATEID = pp1.PLACEPARTID " +
					"LEFT JOIN PLACEPART pp2 ON repos.COUNTRYID = pp2.PLACEPARTID " +
					"LEFT JOIN DOCUMENT doc ON src.SOURCEID = doc.SOURCEID " +
					"LEFT JOIN EXTERNALSYNC SY ON(src.SOURCEID = SY.CLOOZID AND 2 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) " +
					"GROUP BY src.SOURCEID;";

				// Only @PRIMEID is bound because this query has no @SRCTYPE placeholder.
				sourceListModels = _ClzConnection.Query(sql, new { PRIMEID = externID, }).Select(t =>
				{
					// Mirrors the mapping in the filtered branch field for field. The view gets
					// identical models regardless of which query produced them, as long as both
					// copies are edited together.
					SourceListItemModel model = new SourceListItemModel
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
						RepositoryLocation = TextUtils.BuildPlaceName(t.ReposCity, t.ReposState, t.ReposCountry, "", "", ""),
						MediaType = t.MediaType,
						SOURCELOCATION = t.SOURCELOCATION ?? string.Empty,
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
						COLUMN0 = t.SOURCEID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
						COLUMN1 = t.SOURCETEMPLATECODE == Constants.SOURCE_TEMPLATE_WEBSITE ? GetWebTitle(t.SOURCETITLE, t.ARTICLETITLE, t.COLLECTIONNAME) : t.SOURCETITLE,
						COLUMN2 = (t.AUTHORNAME ?? string.Empty),
						COLUMN3 = t.SOURCELABEL,
					};

					// RepositoryLocation is built from city, state and country only, with the
					// three remaining place parts passed as empty strings.
					return model;
				});
			}

			// Holds the projection from whichever branch ran. Callers that need a stable snapshot
			// should materialize it once, for example with ToList.
			return sourceListModels;
		}
		#endregion
	}
}
