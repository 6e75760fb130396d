namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    /// <summary>
    /// The boxing message of the "Select Tree Node" Event.  This is used by many classes
    /// to Select an individual node on the MainWindow left navigation tree display.
    /// </summary>
    public class SelectNavTreeItemMessage
    {
        /// <summary>
        /// Selects the type of screen whose Treeview node shall be selected
        /// </summary>
        public EClzScreenTypes ScreenType { get; set; }

        /// <summary>
        /// The object that denotes the actual item in the tree display which is to be 
        /// selected.
        /// </summary>
        public object SelectItem { get; set; }

        /// <summary>
        /// Link to the currently selected contact or source (instead of just navigating)
        /// </summary>
        public bool LinkSubject { get; set; }
    }
}
