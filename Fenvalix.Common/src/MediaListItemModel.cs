/*
 * Describes one media list entry: file fields, title, tags, a thumbnail with its size, and audit
 * data.
 */
using System;

namespace Fenvalix.Common;

public class MediaListItemModel
{
    /// <summary>Report template group of media reports.</summary>
    public const long MEDIA_TEMPLATE_GROUP = 223459395275022184L;
    public long MEDIAID { get; set; }
    public string FILENAME { get; set; }
    public string FILEPATH { get; set; }
    public string FILETYPE { get; set; }
    public string TITLE { get; set; }
    public string TAGS { get; set; }
    public string MADEBY { get; set; }
    public string FILINGREF { get; set; }
    /// <summary>
    /// Holds raw thumbnail bytes; nothing here checks that THUMBHEIGHT and THUMBWIDTH match the
    /// image.
    /// </summary>
    public byte[] THUMBNAIL { get; set; }
    public int THUMBHEIGHT { get; set; }
    public int THUMBWIDTH { get; set; }

    /// <summary>
    /// The nullable audit IDs and dates sit next to display strings that are set on their own and
    /// are not derived here.
    /// </summary>
    public long? CREATEDBYID { get; set; }
    public DateTime? CREATEDDATE { get; set; }
    public long? UPDATEDBYID { get; set; }
    public DateTime? UPDATEDDATE { get; set; }
    public string CreatedBy { get; set; }
    public string CreatedDateStr { get; set; }
    public string UpdatedBy { get; set; }
    public string UpdatedDateStr { get; set; }
    public int DisplayLevel { get; set; }
}
