/*
 * Loads the media items attached to one repository and turns each database row into a gallery item
 * for display. A single SQL query joins the repository, its media links, the media records and up
 * to three place parts. Dapper runs the query and returns dynamic rows, and each row is projected
 * into a GalleryItemModel under the "Repositories" group.
 */
using Fenvalix.Common;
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
        /// <summary>
        /// Returns an empty list when the repository has no linked media, because the inner join on
        /// MEDIA drops any repository row whose left-joined link found nothing.
        /// </summary>
        public List<GalleryItemModel> GetRepositoryMedia(long reposID)
        {
            // Only links with ATTACHTYPE 3 are read, and GROUP BY m.MEDIAID collapses duplicate
            // links so each media item appears once.
            string sql = "SELECT r.REPOSITORYID, m.THUMBNAIL, m.THUMBWIDTH, m.THUMBHEIGHT, r.REPOSITORYNAME, m.TITLE AS MediaTitle, m.FILEPATH, oml.DESCRIPTION, m.MEDIAID, m.TITLE as MediaTitle," +
                "pp0.PLACENAME as CityName, pp1.PLACENAME as StateName, pp2.PLACENAME as CountryName, r.HOMEPAGEURL FROM REPOSITORY r LEFT JOIN OWNERMEDIALINK oml ON r.REPOSITORYID = oml.ATTACHID AND oml.ATTACHTYPE = 3 " +
                "INNER JOIN MEDIA m ON m.MEDIAID = oml.MEDIAID LEFT JOIN PLACEPART pp0 ON r.CITYID = pp0.PLACEPARTID LEFT JOIN PLACEPART pp1 ON r.STATEID = pp1.PLACEPARTID LEFT JOIN PLACEPART pp2 ON r.COUNTRYID = pp2.PLACEPARTID " +
                "WHERE r.REPOSITORYID = @ReposID GROUP BY m.MEDIAID;";
            // The buffered argument (true) makes Dapper load every row before the projection runs.
            var output2 = _ClzConnection.Query(sql, new { ReposID = reposID }, null, true, null);
            return output2.Select(m =>
            {
                // A non-empty title that differs from the file name, ignoring case, is shown with
                // the name beneath it: "Front" with "C:\a\front.jpg" gives "Front\r\n
                // (front.jpg)", while "FRONT.JPG" gives just "front.jpg".
                return new GalleryItemModel
                { Caption = String.Compare(m.MediaTitle, Path.GetFileName(m.FILEPATH), true) != 0 && !String.IsNullOrEmpty(m.MediaTitle) ? m.MediaTitle + "\r\n (" + Path.GetFileName(m.FILEPATH) + ")" : Path.GetFileName(m.FILEPATH),
                  Description = m.REPOSITORYNAME + " [" + m.REPOSITORYID + "]" + "\r\n" + m.REPOSITORYNAME,
                  FilePath = m.FILEPATH,
                  GroupName = "Repositories",
                  Source = m.THUMBNAIL != null ? ConvertToImageSource(m.THUMBNAIL) : null,
                  RecordID = m.MEDIAID,
                  ThumbHeight = (double)(m.THUMBHEIGHT ?? 0d),
                  ThumbWidth = (double)(m.THUMBWIDTH ?? 0d),
                  RecLinkType = EDataRecordTypes.MediaTrans,
                  SourceID = 0,
                  ReposID = m.REPOSITORYID ?? 0,
                  SubEvent = String.Empty,
                  MainEvent = String.Empty,
                  Subject = String.Empty,
                  PlaceSummary = TextUtils.BuildPlaceName(m.CountryName, m.StateName, m.CityName, string.Empty, string.Empty, string.Empty),
                  MainHintStr = m.HOMEPAGEURL,
                  DateStr = String.Empty,
                  MediaTitle = m.MediaTitle,
                  MediaDesc = m.DESCRIPTION,
                  ReposName = m.REPOSITORYNAME,
                  AltID = m.ALTERNATEID,
                  ViewSize = new System.Windows.Size(m.THUMBWIDTH == null ? 0: (double)m.THUMBWIDTH, m.THUMBHEIGHT == null ? 0: (double)m.THUMBHEIGHT),
                };
            }).ToList();
        }
    }
}
