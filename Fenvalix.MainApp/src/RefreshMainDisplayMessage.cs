/*
 * Carries list and screen types with two flags, ShowMatchesRowStyle and RefreshDataNeeded, both of
 * which are false unless set.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class RefreshMainDisplayMessage
    {
        public bool ShowMatchesRowStyle { get; set; }
        public EListControlTypes ListType { get; set; }
        public EClzScreenTypes ScreenType { get; set; }
        public bool RefreshDataNeeded { get; set; }
    }
}
