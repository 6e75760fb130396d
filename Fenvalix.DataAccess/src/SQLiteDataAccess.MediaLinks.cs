/*
 * Reads the media links attached to one owner, given by an ID and an owner type, from SQLite and
 * pairs each link with its media record. One joined query returns dynamic Dapper rows, and each
 * row is split into a link model and a media model inside a MediaLinkModel.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        // <summary>
        // Get list of MediaLinkModel by attachment
        // </summary>
        // <param name="attachID"></param>
        // <param name="attachType"></param>
        // <returns></returns>
        public List<MediaLinkModel> GetMediaLinks(long attachID, EMediaOwnerType attachType)
        {
            // If no rows match, this list is returned empty rather than null.
            List<MediaLinkModel> lstMediaLink = new List<MediaLinkModel>();

            // Media columns whose names clash with link columns get an M prefix, so both values
            // can be read separately from the dynamic row. SEQUENCENO sets the order of the
            // returned list, and the inner join drops links that have no media row.
            string sql = @"SELECT oml.LINKID, oml.ATTACHID, oml.ATTACHTYPE, oml.MEDIAID, oml.DESCRIPTION, oml.USEEXTERNALVIEWER, oml.SEQUENCENO, 
                      oml.CREATEDBYID, oml.CREATEDDATE, oml.UPDATEDBYID, oml.UPDATEDDATE, 
                      m.MEDIAID as MMEDIAID, m.MEDIATYPE, m.FILEPATH, m.TITLE, m.TAGS, m.MADEBY, m.FILINGREF, 
                      m.VIEWSETTINGS, m.THUMBNAIL, m.THUMBHEIGHT, m.THUMBWIDTH, 
                      m.CREATEDBYID as MCREATEDBYID, m.CREATEDDATE as MCREATEDDATE, 
                      m.UPDATEDBYID as MUPDATEDBYID, m.UPDATEDDATE as MUPDATEDDATE
                FROM OWNERMEDIALINK oml
                JOIN MEDIA m
                ON oml.MEDIAID = m.MEDIAID
                WHERE oml.ATTACHID = @AttachID and oml.ATTACHTYPE = @AttachType
                ORDER BY oml.SEQUENCENO; ";

            // The enum is cast to int to match the stored ATTACHTYPE value, and the final true
            // makes Dapper buffer every row before the loop runs.
            var result = _ClzConnection.Query(sql, new { AttachID = attachID, AttachType = (int)attachType }, null, true);

            foreach (var row in result)
            {
                // USESYSTEMVIEWER is true when either flag holds, so USEEXTERNALVIEWER 0 with
                // MEDIATYPE 1 still gives true. Null text columns become empty strings, null
                // thumbnail sizes become 0, a null link MEDIAID becomes -1, and IsPrimary is
                // always false here.
                MediaLinkModel link1 = new MediaLinkModel
                {
                    MediaLink = new Fenvalix.Models.OWNERMEDIALINK
                    {
                        LINKID = (long)row.LINKID,
                        ATTACHID = (long?)row.ATTACHID,
                        ATTACHTYPE = (long)row.ATTACHTYPE,
                        MEDIAID = (long?)row.MEDIAID ?? -1,
                        DESCRIPTION = (string)row.DESCRIPTION ?? "",
                        USESYSTEMVIEWER = ((short)row.USEEXTERNALVIEWER == 1 || (int)row.MEDIATYPE == 1) ? true : false,
                        CREATEDBYID = (long?)row.CREATEDBYID,
                        CREATEDDATE = (DateTime?)row.CREATEDDATE,
                        UPDATEDBYID = (long?)row.UPDATEDBYID,
                        UPDATEDDATE = (DateTime?)row.UPDATEDDATE
                    },
                    Media = new Fenvalix.Models.MEDIA
                    {
                        MEDIAID = (long)row.MMEDIAID,
                        FILEPATH = (string)row.FILEPATH ?? "",
                        MEDIATYPE = (int)row.MEDIATYPE,
                        TITLE = (string)row.TITLE ?? "",
                        TAGS = (string)row.TAGS ?? "",
                        MADEBY = (string)row.MADEBY ?? "",
                        FILINGREF = (string)row.FILINGREF ?? "",
                        VIEWSETTINGS = (string)row.VIEWSETTINGS ?? "",
                        THUMBNAIL = (byte[])row.THUMBNAIL,
                        THUMBHEIGHT = (int)(row.THUMBHEIGHT ?? 0),
                        THUMBWIDTH = (int)(row.THUMBWIDTH ?? 0),
                        CREATEDBYID = (long?)row.MCREATEDBYID,
                        CREATEDDATE = (DateTime?)row.MCREATEDDATE,
                        UPDATEDBYID = (long?)row.MUPDATEDBYID,
                        UPDATEDDATE = (DateTime?)row.MUPDATEDDATE,
                    },
                    IsPrimary = false
                };

                lstMediaLink.Add(link1);
            }

            return lstMediaLink;
        }
    }
}
