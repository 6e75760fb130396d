/*
 * Loads every media item linked to one document and turns each into a gallery item for display. A
 * single SQL query, run through Dapper on the class's `_ClzConnection`, joins the document to its
 * media links, media rows and lookup tables. Each dynamic row is then mapped to a
 * `GalleryItemModel`, with null-safe defaults and a caption built from the media's title and file
 * name.
 */
using Dapper;
using Devart.Data.SQLite;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;
using System.Windows;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Controls;
using System.Security.Policy;
using Fenvalix.Common;
using System.Diagnostics.CodeAnalysis;
using static System.Runtime.CompilerServices.RuntimeHelpers;
using System.ComponentModel;
using System.Windows.Documents;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        // Gets the images linked to a document record as gallery items
        public List<GalleryItemModel> GetInfoRecMedia(long infoRecID)
        {
            // Only links with ATTACHTYPE 1 are matched, and the INNER JOIN on MEDIA drops any
            // document without linked media, so such a document returns an empty list. GROUP BY
            // MEDIAID keeps one row per media item even if it is linked more than once.
            string strSQL = "SELECT d.DOCUMENTID, t.TITLE as TemplateTitle, m.THUMBNAIL, m.THUMBWIDTH, m.THUMBHEIGHT, m.TITLE AS MediaTitle, m.FILEPATH, oml.DESCRIPTION, m.MEDIAID, tg.GROUPTITLE, d.PLACESUMMARY, d.SOURCEID, d.REPOSITORYID, lvlu.VALUE as SubEvent, et.EVENTTYPENAME as EventType, d.SUBJECT as SubjText,d.YEAR, d.MONTH, d.DAY, d.USERFILEID, src.SOURCELABEL, repos.REPOSITORYNAME, m.TITLE as MediaTitle " +
                            "FROM DOCUMENT d " +
                            "LEFT JOIN OWNERMEDIALINK oml ON d.DOCUMENTID = oml.ATTACHID AND oml.ATTACHTYPE = 1 " +
                            "INNER JOIN MEDIA m ON m.MEDIAID = oml.MEDIAID " +
                            "LEFT JOIN EVENTTYPELOOKUP et ON d.EVENTTYPECODE = et.EVENTTYPECODE " +
                            "LEFT JOIN LISTVALUELOOKUP lvlu ON d.SUBEVENTID = lvlu.LISTVALUEID " +
                            "LEFT JOIN TEMPLATE t ON d.TEMPLATECODE = t.TEMPLATECODE " +
                            "LEFT JOIN TEMPLATEGROUP tg on t.TEMPLATEGROUPCODE = tg.TEMPLATEGROUPCODE " +
                            "LEFT JOIN SOURCE src ON d.SOURCEID = src.SOURCEID " +
                            "LEFT JOIN REPOSITORY repos ON d.REPOSITORYID = repos.REPOSITORYID " +
                            "WHERE d.DOCUMENTID = @DocID " +
                            "GROUP BY m.MEDIAID;";

            // The caption shows the title with the file name in brackets, but only when the title
            // is non-empty and differs from the file name, ignoring case. For example, "Census"
            // with path "C:\a\scan.jpg" gives "Census\r\n (scan.jpg)", while "SCAN.JPG" gives just
            // "scan.jpg". Null thumbnail sizes become 0 and null source or repository IDs become
            // 0.
            var output = _ClzConnection.Query(strSQL, new { DocID = infoRecID }).Select(m =>
                new GalleryItemModel()
                {
                    Caption = string.Compare(m.MediaTitle, Path.GetFileName(m.FILEPATH), true) != 0 && !string.IsNullOrEmpty(m.MediaTitle) ? m.MediaTitle + "\r\n (" + Path.GetFileName(m.FILEPATH) + ")" : Path.GetFileName(m.FILEPATH),
                    Description = m.TemplateTitle + " [" + m.DOCUMENTID + "]",
                    FilePath = m.FILEPATH,
                    GroupName = m.GROUPTITLE,
                    Source = m.THUMBNAIL == null ? null : ConvertToImageSource(m.THUMBNAIL),
                    RecordID = m.MEDIAID,
                    ThumbHeight = (double)(m.THUMBHEIGHT ?? (double) 0),
                    ThumbWidth = (double)(m.THUMBWIDTH ?? (double) 0),
                    RecLinkType = EDataRecordTypes.Document,
                    SourceID = m.SOURCEID ?? 0,
                    ReposID = m.REPOSITORYID ?? 0,
                    SubEvent = m.SubEvent,
                    MainEvent = m.EventType,
                    MediaTitle = m.MediaTitle,
                    Subject = m.SubjText,
                    PlaceSummary = m.PLACESUMMARY,
                    MainHintStr = "",
                    DateStr = TextUtils.BuildDateStr(m.YEAR, m.MONTH, m.DAY),
                    MediaDesc = m.DESCRIPTION,
                    AltID = m.USERFILEID,
                    SourceLabel = m.SOURCELABEL,
                    ReposName = m.REPOSITORYNAME,
                    ViewSize = new Size((double)(m.THUMBWIDTH ?? (double) 0), (double)(m.THUMBHEIGHT ?? (double) 0))
                });

            // The Select is deferred, so ToList runs the row mapping, including the thumbnail
            // conversion, before returning.
            return output.ToList();

        }

    }

}
