/*
 * Holds one settable, process-wide IModelLookupService in a static property; nothing here
 * initializes it.
 */
using Fenvalix.Common;

namespace Fenvalix.DataService.Wrappers
{
    public static class PeopleGridModelService
    {
        public static IModelLookupService LookupService { get; set; }
    }
}
