/*
 * Records a child tab change as new and old EChildListTabType values, plus the previous list type.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class SubjScreenChangeMessage
    {
        public EChildListTabType NewValue { get; set; }
        public EChildListTabType OldValue { get; set; }

        public EListControlTypes OldListType { get; set; }
    }
}
