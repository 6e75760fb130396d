/*
 * Loads the media attached to a subject's document links and turns each into a gallery item.
 * GetSubjectMedia runs one SQL query that joins the link, document, lookup, source and repository
 * tables to the media rows. It then maps each returned row to a GalleryItemModel, calling helpers
 * for the group title, the thumbnail image, the name hint and the date text.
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
        public List<GalleryItemModel> GetSubjectMedia(long subjectID)
        {
            // The INNER JOIN on MEDIA drops any link whose document has no matching OWNERMEDIALINK
            // row, because the LEFT JOIN leaves oml.MEDIAID null. GROUP BY m.MEDIAID keeps one row
            // per media item even when several of the subject's documents share it, and SQLite
            // then takes the other columns from any one of those rows. When SUBJECTTYPE is 1 the
            // raw name columns are returned; otherwise the lookup text is used, or an empty string
            // if no lookup row exists.
            string query = "SELECT sdl.DOCUMENTID, sdl.SUBJECTID, t.TITLE as TemplateTitle, m.THUMBNAIL, m.THUMBWIDTH, m.THUMBHEIGHT, m.TITLE AS MediaTitle, m.FILEPATH, oml.DESCRIPTION, m.MEDIAID, t.TEMPLATEGROUPCODE as TEMPLATEGROUPCODE, (CASE s.SUBJECTTYPE WHEN 1 THEN sdl.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ActualSurname, (CASE s.SUBJECTTYPE WHEN 1 THEN sdl.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ActualGivenName, sdl.ACTUALNAME3 as ActualPrefix, sdl.ACTUALNAME4 as ActualSuffix, sdl.PAGE, sdl.LINE, m.TITLE as MediaTitle, IFNULL(r.ROLEDESCRIPTOR, '') as RoleDesc, d.PLACESUMMARY, d.SOURCEID, d.REPOSITORYID, lvlu.VALUE as SubEvent, et.EVENTTYPENAME as EventType, d.SUBJECT as SubjText,d.YEAR, d.MONTH, d.DAY, d.USERFILEID, src.SOURCELABEL, repos.REPOSITORYNAME " +
                "FROM SUBJECTDOCUMENTLINK sdl " +
                  "LEFT JOIN SUBJECT s on sdl.SUBJECTID = s.SUBJECTID " +
                  "LEFT JOIN DOCUMENT d ON sdl.DOCUMENTID = d.DOCUMENTID " +
                  "LEFT JOIN NAME1LOOKUP NP1 ON sdl.ACTUALNAME1 = NP1.NAMEID " +
                  "LEFT JOIN NAME2LOOKUP NP2 ON sdl.ACTUALNAME2 = NP2.NAMEID " +
                  "LEFT JOIN ROLELOOKUP r ON sdl.ROLECODE = r.ROLECODE " +
                  "LEFT JOIN OWNERMEDIALINK oml ON sdl.DOCUMENTID = oml.ATTACHID AND oml.ATTACHTYPE = 1 " +
                  "LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE " +
                  "LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID " +
                  "INNER JOIN MEDIA m ON m.MEDIAID = oml.MEDIAID " +
                  "LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE " +
                  "LEFT JOIN SOURCE src ON d.SOURCEID = src.SOURCEID " +
                  "LEFT JOIN REPOSITORY repos ON d.REPOSITORYID = repos.REPOSITORYID " +
                "WHERE sdl.SUBJECTID = @SubjID " +
                 "GROUP BY m.MEDIAID;";

            // The Caption keeps the title only when it is non-empty and differs from the file
            // name, ignoring case. For example, "Census" with "C:\a\img1.jpg" gives "Census\r\n
            // (img1.jpg)", while "IMG1.JPG" gives just "img1.jpg". Null thumbnail sizes become 0,
            // and null source and repository IDs become 0.
            var mediaItems = _ClzConnection.Query(query, new { SubjID = subjectID }, null, true)
                .Select(m => new GalleryItemModel
                {
                    Caption = ((String.Compare(m.MediaTitle, Path.GetFileName(m.FILEPATH), true) != 0) && !String.IsNullOrEmpty(m.MediaTitle)) ? m.MediaTitle + "\r\n (" + Path.GetFileName(m.FILEPATH) + ")" : Path.GetFileName(m.FILEPATH),
                    Description = m.TemplateTitle + " [" + m.DOCUMENTID + "]",
                    FilePath = m.FILEPATH,
                    GroupName = GetTopLevelTemplateGroupTitle(m.TEMPLATEGROUPCODE),
                    Source = ((m.THUMBNAIL != null) ? ConvertToImageSource(m.THUMBNAIL) : null),
                    RecordID = m.MEDIAID,
                    ThumbHeight = (double)(m.THUMBHEIGHT ?? 0d),
                    ThumbWidth = (double)(m.THUMBWIDTH ?? 0d),
                    RecLinkType = EDataRecordTypes.Media,
                    SourceID = m.SOURCEID ?? 0,
                    ReposID = m.REPOSITORYID ?? 0,
                    SubEvent = m.SubEvent,
                    MainEvent = m.EventType,
                    Subject = m.SubjText,
                    MainHintStr = StringBuilderHelpers.BuildActualNameHintStr(m.ActualSurname, m.ActualGivenName, m.ActualPrefix, m.ActualSuffix, m.RoleDesc, m.EventType, m.SubEvent),
                    PlaceSummary = m.PLACESUMMARY,
                    DateStr = TextUtils.BuildDateStr(m.YEAR, m.MONTH, m.DAY),
                    AltID = m.USERFILEID,
                    SourceLabel = m.SOURCELABEL,
                    ReposName = m.REPOSITORYNAME,
                    MediaTitle = m.MediaTitle,
                    MediaDesc = m.DESCRIPTION,
                    ViewSize = new System.Windows.Size((double)(m.THUMBWIDTH ?? 0d), (double)(m.THUMBHEIGHT ?? 0d))
                });

            // ToList runs the deferred Select, so the helper calls happen here. It returns an
            // empty list when no rows match.
            return mediaItems.ToList();
        }
    }
}
