/*
 * Declares, inside the SQLite data service, a private enumeration of reference kinds with explicit
 * integer values.
 */
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Devart.Data.SQLite;

namespace Fenvalix.DataService;

public partial class SQLiteDataService : IDataService
{
    private enum ERefType
    {
        /// <summary>
        /// Zero, so a default or unassigned ERefType equals None.
        /// </summary>
        None = 0,
        Document = 1,
        Source = 2,
        Repository = 3,
    }
}
