namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    /// <summary>
    /// Carries the old and new screens and the list type the user left.
    /// </summary>
    public class ScreenChangeMessage
    {
        public EClzScreenTypes NewValue { get; set; }
        public EClzScreenTypes OldValue { get; set; }

        public EListControlTypes OldListType { get; set; }

        // This setting is set to true from the main search box if the
        // the system is NOT showing the Find tab.  It toggles the DisplayHelp
        // option on the FindTabView
        public bool ShowHelp { get; set; }

        // This setting is set to manually show a specified tab
        // Values that match EClzScreenTypes are tab indices
        public int ForceView { get; set; } = -1;
    }
}
