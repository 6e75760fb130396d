/*
 * A data-only carrier with the same four properties as BestFitColumnsMessage. BestFitAllColumns is
 * false unless the sender sets it.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class AddNewsItemCommand
    {
        public EListControlTypes ListType { get; set; }
        public EClzScreenTypes ScreenType { get; set; }
        public EChildListTabType ChildListType { get; set; }
        public bool BestFitAllColumns { get; set; }
    }
}
