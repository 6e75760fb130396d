/*
 * Names a list, a screen and a child tab, plus a BestFitAllColumns flag that stays false unless
 * set.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class BestFitColumnsMessage
    {
        public EListControlTypes ListType { get; set; }
        public EClzScreenTypes ScreenType { get; set; }
        public EChildListTabType ChildListType { get; set; }
        public bool BestFitAllColumns { get; set; }
    }
}
