
/*
 * Reports whether a screen's side panel for one asserted target class is editable.
 */
namespace Fenvalix.Common
{   
    public class SidePanelEditStatusMessage
    {
        public EClzScreenTypes ScreenType { get; set; }
        public EAssertedTargetClass AssertedTargetClass { get; set; }
        public bool InEditableState { get; set; }
    }
}
