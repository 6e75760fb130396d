/*
 * Declares an empty model class whose only member is a parameterless constructor.
 */
using Fenvalix;


namespace Fenvalix.Common.Models
{
    class ReportsLookupListModel
    {
        #region Ctor

        public ReportsLookupListModel()
        {
        }

        #endregion
    }
}
