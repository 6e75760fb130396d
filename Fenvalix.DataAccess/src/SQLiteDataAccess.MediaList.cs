/*
 * Builds the media list by reading every MEDIA row with its creator and updater names and a count
 * of its owner links. It maps each row into a MediaListItemModel. The query runs on the shared
 * _ClzConnection through Dapper's dynamic Query, and LINQ projects the rows into a list ordered by
 * media id.
 */
using Fenvalix.Common;
using Fenvalix.Models;

using Dapper;

using Devart.Data.SQLite;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public List<MediaListItemModel> GetMediaList()
        {
            // LEFT JOINs keep media that have no links or no matching researcher, and Count skips
            // null ATTACHID so an unlinked media gets 0.
            const String sqlCmd = @"SELECT MEDIA.*,
	            rschr1.NAME AS CrName, rschr2.NAME As UpdName,
	            Count(OWNERMEDIALINK.ATTACHID) AS NumLinks
            FROM MEDIA
	            LEFT JOIN OWNERMEDIALINK ON OWNERMEDIALINK.MEDIAID = MEDIA.MEDIAID
	            LEFT JOIN RESEARCHER rschr1 ON MEDIA.CREATEDBYID = rschr1.RESEARCHERID
	            LEFT JOIN RESEARCHER rschr2 ON MEDIA.UPDATEDBYID = rschr2.RESEARCHERID
            GROUP BY MEDIA.MEDIAID
            ORDER BY MEDIA.MEDIAID;";

            var medlist = _ClzConnection.Query(sqlCmd);

            return (from M in medlist
                    select new MediaListItemModel()
                    {
                        MEDIAID = M.MEDIAID,
                        FILEPATH = (string) M.FILEPATH ?? "",
                        FILENAME = String.IsNullOrEmpty(M.FILEPATH) ? "" : Path.GetFileName(M.FILEPATH),
                        TITLE = (string) M.TITLE ?? "",
                        FILETYPE = ((EMediaType) M.MEDIATYPE).ToString(),
                        TAGS = (string) M.TAGS ?? "",
                        MADEBY = (string) M.MADEBY ?? "",
                        FILINGREF = (string)M.FILINGREF ?? "",
                        THUMBHEIGHT = (int) (M.THUMBHEIGHT ?? 0),
                        THUMBWIDTH = (int) (M.THUMBWIDTH ?? 0),
                        THUMBNAIL = (byte[]) M.THUMBNAIL,
                        CreatedBy = M.CrName ?? string.Empty,
                        CreatedDateStr = DateTimeUtils.DateTimeString(M.CREATEDDATE),
                        UpdatedBy = M.UpdName  ?? string.Empty,
                        UpdatedDateStr = DateTimeUtils.DateTimeString(M.UPDATEDDATE),
                        CREATEDDATE = M.CREATEDDATE,
                        UPDATEDDATE = M.UPDATEDDATE
                    }).ToList<MediaListItemModel>();
        }
    }
}
