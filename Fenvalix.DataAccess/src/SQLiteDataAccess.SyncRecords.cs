/*
 * Reads rows of sync records through GetList on _ClzConnection, each query filtered by record type
 * (the enum's integer value) and sync file id. Each row is copied field by field into a new
 * EXTERNALSYNC model, and a null SYNCID becomes 0. Two methods return only the first match, or
 * null when nothing matches. The third returns every match as a list.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Matches on the local record id, the record type and the file together. If several rows
        /// match, only the first one in the order GetList yields is returned.
        /// </summary>
        public Fenvalix.Models.EXTERNALSYNC GetSyncsByIDandFile(ESyncType syncType, long fenvalixID, long extSyncFile)
        {
            // The enum is cast to int so the parameter compares against the stored integer type
            // code.
            return _ClzConnection.GetList<EXTERNALSYNC>("where CLOOZID = @CID and CLOOZRECTYPE = @CRT and SYNCFILEID = @SFID", new { CID = fenvalixID, CRT = (int)syncType, SFID = extSyncFile })
                .Select(L => new Fenvalix.Models.EXTERNALSYNC
                {
                    SYNCID = L.SYNCID.GetValueOrDefault(),
                    SYNCFILEID = L.SYNCFILEID,
                    SYNCUNIQUEID = L.SYNCUNIQUEID,
                    SYNCID1 = L.SYNCID1,
                    SYNCID2 = L.SYNCID2,
                    SYNCID3 = L.SYNCID3,
                    SYNCID4 = L.SYNCID4,
                    UIDLIST = L.UIDLIST,
                    CLOOZID = L.CLOOZID,
                    CLOOZRECTYPE = L.CLOOZRECTYPE,
                    CREATEDBYID = L.CREATEDBYID,
                    CREATEDDATE = L.CREATEDDATE,
                    UPDATEDBYID = L.UPDATEDBYID,
                    UPDATEDDATE = L.UPDATEDDATE
                }).FirstOrDefault();
        }

        /// <summary>
        /// Looks up a sync record by an external link value held in the column named by linkField,
        /// which defaults to SYNCID1.
        /// </summary>
        public Fenvalix.Models.EXTERNALSYNC GetSyncRecByLinkedID(ESyncType syncType, string linkedID, long extSyncFile, string linkField = "SYNCID1")
        {
            // A column name cannot be passed as a parameter, so it is placed into the SQL text.
            // Only identifier-shaped names pass: "SYNCID2" is accepted, while "SYNCID1; x" returns
            // null without running a query.
            if (string.IsNullOrEmpty(linkField) || !Regex.IsMatch(linkField, "^[A-Za-z_][A-Za-z0-9_]*$"))
                return null;
            // linkField is the only text placed into the clause. The link value, type and file are
            // bound as parameters.
            string whereTxt = string.Format("where {0} = @LKID and CLOOZRECTYPE = @CRT and SYNCFILEID = @SFID", linkField);
            return _ClzConnection.GetList<EXTERNALSYNC>(whereTxt, new { LKID = linkedID, CRT = (int)syncType, SFID = extSyncFile })
                .Select(L => new Fenvalix.Models.EXTERNALSYNC
                {
                    SYNCID = L.SYNCID.GetValueOrDefault(),
                    SYNCFILEID = L.SYNCFILEID,
                    SYNCUNIQUEID = L.SYNCUNIQUEID,
                    SYNCID1 = L.SYNCID1,
                    SYNCID2 = L.SYNCID2,
                    SYNCID3 = L.SYNCID3,
                    SYNCID4 = L.SYNCID4,
                    UIDLIST = L.UIDLIST,
                    CLOOZID = L.CLOOZID,
                    CLOOZRECTYPE = L.CLOOZRECTYPE,
                    CREATEDBYID = L.CREATEDBYID,
                    CREATEDDATE = L.CREATEDDATE,
                    UPDATEDBYID = L.UPDATEDBYID,
                    UPDATEDDATE = L.UPDATEDDATE
                }).FirstOrDefault();
        }

        /// <summary>
        /// With no matching rows, ToList gives an empty list rather than null.
        /// </summary>
        public List<Fenvalix.Models.EXTERNALSYNC> GetSyncsByTypeandFile(ESyncType syncType, long extSyncFile)
        {
            return _ClzConnection.GetList<EXTERNALSYNC>("where CLOOZRECTYPE = @CRT and SYNCFILEID = @SFID", new { CRT = (int)syncType, SFID = extSyncFile })
                .Select(L => new Fenvalix.Models.EXTERNALSYNC
                {
                    SYNCID = L.SYNCID.GetValueOrDefault(),
                    SYNCFILEID = L.SYNCFILEID,
                    SYNCUNIQUEID = L.SYNCUNIQUEID,
                    SYNCID1 = L.SYNCID1,
                    SYNCID2 = L.SYNCID2,
                    SYNCID3 = L.SYNCID3,
                    SYNCID4 = L.SYNCID4,
                    UIDLIST = L.UIDLIST,
                    CLOOZID = L.CLOOZID,
                    CLOOZRECTYPE = L.CLOOZRECTYPE,
                    CREATEDBYID = L.CREATEDBYID,
                    CREATEDDATE = L.CREATEDDATE,
                    UPDATEDBYID = L.UPDATEDBYID,
                    UPDATEDDATE = L.UPDATEDDATE
                }).ToList();

        }
    }
}
