/*
 * An observable collection that reports itself valid only when every item reports valid.
 */
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.Common
{
    public class ValidatingObservableCollection<T> 
        : ObservableCollection<T>, IValidityReportingObject
        where T : class, IValidityReportingObject
    {
        public bool IsValid
        {
            get
            {
                // An empty collection counts as valid.
                return !this.Any(t => !t.IsValid);
            }
        }

    }
}
