/*
 * Bundles a navigation class with two untyped objects that readers must cast to their real types.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Newtonsoft.Json;

namespace Fenvalix.DataService
{
    public class MergeWizardDataModel
    {
        public ENavigation_Class NavClass { get; set; }
        public object DataModel1 { get; set; }
        public object DataModel2 { get; set; }
    }

}
