/*
 * Declares a private enumeration, nested in the partial DataContentLib class, listing three
 * identifier kinds.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using System.Windows;
using DevExpress.Data.Filtering;
using System.Dynamic;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {

        enum IDtype
        {
            Document,
            Target,
            Subject,
        }
    }
}
