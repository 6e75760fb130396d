/*
 * Reads link rows from OWNERMEDIALINK for one media item, attachment and owner type through Dapper
 * on the class's shared connection, and turns each dynamic row into a MediaOwnerListModel with
 * null defaults and formatted date strings.
 */
using Dapper;
using Fenvalix.Common;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        public List<MediaOwnerListModel> GetOwnersByAttachMedia(long mediaID, long attachID, EMediaOwnerType ownerType)
        {
            switch (ownerType)
            {
                // Credentials, Asset and Medical fall through to one query; the enum value itself
                // is bound as ATTACHTYPE, so rows are filtered by its numeric value.
                case EMediaOwnerType.Credentials:
                case EMediaOwnerType.Asset:
                case EMediaOwnerType.Medical:

                    string ssql = "SELECT * FROM OWNERMEDIALINK WHERE MEDIAID = @MediaID AND ATTACHID = @AttachID AND ATTACHTYPE = @aType; ";

                    //connect to db and return a list of result.
                    var result = _ClzConnection.Query(ssql, new { MediaID = mediaID, AttachID = attachID, aType = ownerType })
                    .Select(t => new MediaOwnerListModel
                    {
                        LINKID = (long)t.LINKID,
                        ATTACHID = (long?)t.ATTACHID,
                        SEQUENCENO = (long)t.SEQUENCENO,
                        ATTACHTYPE = (long)t.ATTACHTYPE,
                        DESCRIPTION = (string)t.DESCRIPTION ?? "",
                        USEEXTERNALVIEWER = (short)(t.USEEXTERNALVIEWER ?? 0),
                        CREATEDBYID = (long?)t.CREATEDBYID,
                        CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                        CREATEDDATE = t.CREATEDDATE,
                        UPDATEDBYID = (long?)t.UPDATEDBYID,
                        UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                        UPDATEDDATE = t.UPDATEDDATE
                    }).ToList();

                    // An empty list, not null, comes back when no rows match.
                    return result;

                default:
                    // Any other owner type returns null, so callers must check for null as well as
                    // for an empty list.
                    return null;

            }

        }
    }
}
