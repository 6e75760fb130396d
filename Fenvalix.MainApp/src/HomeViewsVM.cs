/*
 * Adds column settings to ViewVM: custom and default column strings plus a MainGridSettings set.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class HomeViewsVM : ViewVM
    {
        public string CustomColumns { get; set; }
        public MainGridSettings CustomColumnSet { get; set; }
        public string DefaultColumns { get; set; }

        public HomeViewsVM()
        {
        }
    }
}
