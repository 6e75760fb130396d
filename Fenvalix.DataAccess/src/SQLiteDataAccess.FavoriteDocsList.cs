/*
 * Collects documents for every favorite navigation item by querying each item's template code and
 * concatenating the results in favorite order.
 */
using Dapper;

using System.Collections.Generic;

using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        private IEnumerable<DocListItemModel> GetFavoriteDocsList()
        {
            Favorites favorites = GetFavorites();
            List<DocListItemModel> list = new List<DocListItemModel>();
            foreach (FavNavItem fnvItem in favorites.FavNavItems)
            {
                var docs = GetDocumentsList(0, fnvItem.TemplateCode);
                // Nothing removes duplicates, so two favorites sharing a template code add the
                // same documents twice.
                list.AddRange(docs);
            }
            return list;
        }
    }
}
