/*
 * Reads the whole REPOSITORY table through the shared SQLite connection and turns each row into a
 * REPOSITORY model, copying columns across by name.
 */
using Dapper;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.AccessSupport;
using Fenvalix.Models;
using DevExpress.Mvvm.Xpf;
using Devart.Data.SQLite;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Returns one model per table row, with no filter and no ORDER BY, so order is whatever
        /// SQLite yields; an empty table gives an empty list.
        /// </summary>
        public List<REPOSITORY> GetAllRepositories96()
        {
            string sqlQuery = "SELECT * FROM REPOSITORY;";
            // Untyped Dapper Query yields dynamic rows, so each column-to-property conversion is
            // bound at run time. STATE is the one property filled from a differently named column,
            // STATEPROVINCEUKCOUNTY.
            return _SQLiteDataAccess.GetSQLiteConnection()
                .Query(sqlQuery)
                .Select(t => new REPOSITORY
                {
                    REPOSITORYID = t.REPOSITORYID,
                    REPOSITORYNAME = t.REPOSITORYNAME,
                    ADDRESS1 = t.ADDRESS1,
                    ADDRESS2 = t.ADDRESS2,
                    CITY = t.CITY,
                    STATE = t.STATEPROVINCEUKCOUNTY,
                    COUNTRY = t.COUNTRY,
                    POSTALCODE = t.POSTALCODE,
                    PHONE1 = t.PHONE1,
                    PHONE2 = t.PHONE2,
                    EMAIL = t.EMAIL,
                    HOMEPAGEURL = t.HOMEPAGEURL,
                    ADDRNOTES = t.ADDRNOTES,
                    DISPLAYONEDIT = t.DISPLAYONEDIT,
                    CREATEDBYID = t.CREATEDBYID,
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDBYID = t.UPDATEDBYID,
                    UPDATEDDATE = t.UPDATEDDATE
                })
                .ToList();
        }
    }
}
