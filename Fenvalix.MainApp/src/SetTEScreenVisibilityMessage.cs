namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using System.Collections.Generic;

    /// <summary>
    /// A boxing message class that is used to show or hide TE Screens (EditTreeGrid)
    /// </summary>
    public class SetTEScreenVisibilityMessage
    {
        /// <summary>
        /// A list of TE Screen Types that are to be displayed
        /// </summary>
        public IList<TEScreenTypes> Show { get; set; }

        /// <summary>
        /// A list of TE Screen Types that are to be hidden
        /// </summary>
        public IList<TEScreenTypes> Hide { get; set; }

        /// <summary>
        /// Initializes the default object
        /// </summary>
        public SetTEScreenVisibilityMessage()
        {
            // Both lists start empty rather than null, so receivers can iterate them without null
            // checks. A type in neither list keeps its current visibility.
            Show = new List<TEScreenTypes>();
            Hide = new List<TEScreenTypes>();
        }

    }
}
