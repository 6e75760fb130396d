/*
 * Lists every owner link that points at one media item, joined to that media row and ordered by
 * sequence number. Each dynamic Dapper row is split into a MediaLinkModel that pairs an
 * OWNERMEDIALINK with its MEDIA, with nulls in text columns replaced by empty strings.
 */
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;


namespace Fenvalix.DataAccess {
    public partial class SQLiteDataAccess {
        /// <summary>
        /// Returns one entry per link row for the given media ID, or an empty list when nothing
        /// matches.
        /// </summary>
        public List<MediaLinkModel> GetMediaInUse(long mediaID) {
            // Media columns that share names with link columns are aliased with an M prefix, so
            // the flat dynamic row keeps both the link's and the media's IDs and audit fields
            // apart.
            string sql = "SELECT oml.LINKID, oml.ATTACHID, oml.ATTACHTYPE, oml.MEDIAID, " +
                "oml.DESCRIPTION, oml.USEEXTERNALVIEWER, oml.SEQUENCENO, oml.CREATEDBYID, " +
                "oml.CREATEDDATE, oml.UPDATEDBYID, oml.UPDATEDDATE, m.MEDIAID as MMEDIAID, " +
                "m.MEDIATYPE, m.FILEPATH, m.TITLE, m.TAGS, m.MADEBY, m.FILINGREF, m.VIEWSETTINGS, " +
                "m.THUMBNAIL, m.THUMBHEIGHT, m.THUMBWIDTH, m.CREATEDBYID as MCREATEDBYID, " +
                "m.CREATEDDATE as MCREATEDDATE, m.UPDATEDBYID as MUPDATEDBYID, " +
                "m.UPDATEDDATE as MUPDATEDDATE FROM OWNERMEDIALINK oml JOIN " +
                "MEDIA m ON oml.MEDIAID = m.MEDIAID WHERE oml.MEDIAID = @MediaID ORDER BY " +
                "oml.SEQUENCENO; ";


            // The untyped Query yields dynamic rows whose members are the selected column names,
            // with @MediaID bound from the anonymous object.
            var mediaLinks = _ClzConnection.Query(sql, new { MediaID = mediaID });

            var mediaLinkList = new List<MediaLinkModel>();

            if (mediaLinks != null) {

                foreach (var mediaLink in mediaLinks) {

                    // USESYSTEMVIEWER is true when the link's USEEXTERNALVIEWER equals 1 or the
                    // media's MEDIATYPE equals 1. A null MEDIAID becomes -1. A null thumbnail
                    // height or width becomes 0, then 0.0. IsPrimary is always false from this
                    // query.
                    var ml = new MediaLinkModel {
                        MediaLink = new Fenvalix.Models.OWNERMEDIALINK {
                            LINKID = (long)mediaLink.LINKID,
                            ATTACHID = (long?)mediaLink.ATTACHID,
                            ATTACHTYPE = (long)mediaLink.ATTACHTYPE,
                            MEDIAID = (long?)mediaLink.MEDIAID ?? -1,
                            DESCRIPTION = (string)mediaLink.DESCRIPTION ?? "",
                            USESYSTEMVIEWER = ((short)mediaLink.USEEXTERNALVIEWER == 1 || (int)mediaLink.MEDIATYPE == 1),
                            CREATEDBYID = (long?)mediaLink.CREATEDBYID,
                            CREATEDDATE = (DateTime?)mediaLink.CREATEDDATE,
                            UPDATEDBYID = (long?)mediaLink.UPDATEDBYID,
                            UPDATEDDATE = (DateTime?)mediaLink.UPDATEDDATE,
                        },

                        Media = new Fenvalix.Models.MEDIA {
                            MEDIAID = (long)mediaLink.MMEDIAID,
                            FILEPATH = (string)mediaLink.FILEPATH ?? "",
                            MEDIATYPE = (int)mediaLink.MEDIATYPE,
                            TITLE = (string)mediaLink.TITLE ?? "",
                            TAGS = (string)mediaLink.TAGS ?? "",
                            MADEBY = (string)mediaLink.MADEBY ?? "",
                            FILINGREF = (string)mediaLink.FILINGREF ?? "",
                            VIEWSETTINGS = (string)mediaLink.VIEWSETTINGS ?? "",
                            THUMBNAIL = (byte[])mediaLink.THUMBNAIL,
                            THUMBHEIGHT = (double)(int)(mediaLink.THUMBHEIGHT ?? 0),
                            THUMBWIDTH = (double)(int)(mediaLink.THUMBWIDTH ?? 0),
                            CREATEDBYID = (long?)mediaLink.MCREATEDBYID,
                            CREATEDDATE = (DateTime?)mediaLink.MCREATEDDATE,
                            UPDATEDBYID = (long?)mediaLink.MUPDATEDBYID,
                            UPDATEDDATE = (DateTime?)mediaLink.MUPDATEDDATE
                        },

                        IsPrimary = false
                    };

                    
                    mediaLinkList.Add(ml);
                }
            }

            // The list keeps the SEQUENCENO order of the query.
            return mediaLinkList;
        }

    }
}
