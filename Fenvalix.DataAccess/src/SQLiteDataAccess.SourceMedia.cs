/*
 * Loads the media items attached to one source record and turns each into a gallery item. A single
 * SQL query links the source to its type name, its media links, the media rows and its repository.
 * Dapper returns dynamic rows, and each row is mapped to a GalleryItemModel with a caption, a
 * thumbnail image, sizes and hint text.
 */
using Fenvalix.Common;
using Dapper;
using Microsoft.CSharp.RuntimeBinder;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns an empty list when the source does not exist or has no linked media.
        /// </summary>
        public List<GalleryItemModel> GetSourceMedia(long sourceID)
        {
            // Media links are filtered to ATTACHTYPE 2. The INNER JOIN on MEDIA drops any source
            // row with no matching link. GROUP BY m.MEDIAID keeps one row per media item.
            string query = @"SELECT s.SOURCEID, s.SOURCELABEL as TITLE, st.SOURCETYPENAME as SourceTypeTitle, 
m.THUMBNAIL, m.THUMBWIDTH, m.THUMBHEIGHT, m.TITLE AS MediaTitle, m.FILEPATH, oml.DESCRIPTION, m.MEDIAID, s.ALTERNATEID, s.SOURCETITLE, s.ARTICLETITLE, m.TITLE as MediaTitle, 
s.SOURCELABEL, repos.REPOSITORYID, repos.REPOSITORYNAME FROM SOURCE s 
LEFT JOIN SOURCETEMPLATE stemp ON s.SOURCETEMPLATECODE = stemp.SOURCETEMPLATECODE 
LEFT JOIN SOURCETYPELOOKUP st ON stemp.SOURCETYPECODE = st.SOURCETYPECODE 
LEFT JOIN OWNERMEDIALINK oml on s.SOURCEID = oml.ATTACHID and oml.ATTACHTYPE = 2
INNER JOIN MEDIA m ON m.MEDIAID = oml.MEDIAID 
LEFT join REPOSITORY repos on s.REPOSITORYID = repos.REPOSITORYID 
WHERE s.SOURCEID = @SrcID GROUP BY m.MEDIAID;";
            // Caption example: MediaTitle "Census page" with path "C:\x\scan1.jpg" gives "Census
            // page\r\n (scan1.jpg)". An empty title, or one equal to the file name ignoring case,
            // gives just "scan1.jpg". Description from label "Census 1881" and ID 12 is "Census
            // 1881 [12]". Null thumbnail sizes become 0.
            return _ClzConnection.Query(query, new { SrcID = sourceID }).Select(m => new GalleryItemModel()
            {
                Caption = String.Compare(m.MediaTitle, Path.GetFileName(m.FILEPATH), true) != 0 && !String.IsNullOrEmpty(m.MediaTitle) ? m.MediaTitle + "\r\n (" + Path.GetFileName(m.FILEPATH) + ")" : Path.GetFileName(m.FILEPATH),
                Description = m.TITLE + " [" + m.SOURCEID + "]",
                FilePath = m.FILEPATH,
                GroupName = m.SourceTypeTitle,
                Source = m.THUMBNAIL == null ? null: ConvertToImageSource(m.THUMBNAIL),
                RecordID = m.MEDIAID,
                ThumbHeight = (double)(m.THUMBHEIGHT ?? 0.0),
                ThumbWidth = (double)(m.THUMBWIDTH ?? 0.0),
                RecLinkType = EDataRecordTypes.MediaLinks,
                SourceID = m.SOURCEID ?? 0,
                ReposID = m.REPOSITORYID ?? 0,
                SubEvent = "",
                MainEvent = "",
                Subject = "",
                MainHintStr = String.IsNullOrEmpty(m.ARTICLETITLE) ? m.SOURCETITLE : m.SOURCETITLE + ": " + m.ARTICLETITLE,
                PlaceSummary = "",
                DateStr = "",
                MediaTitle = m.MediaTitle,
                MediaDesc = m.DESCRIPTION,
                AltID = m.ALTERNATEID,
                SourceLabel = m.SOURCELABEL,
                ReposName = m.REPOSITORYNAME,
                ViewSize = new Size((double)(m.THUMBWIDTH ?? 0.0), (double)(m.THUMBHEIGHT ?? 0.0)),
            }).ToList();
        }
    }
}
