/*
 * Describes one overlay screen: its type, record id, view control, full title and short title.
 */
using System.Windows.Controls;

namespace Fenvalix.Common
{
    public class OverlayScreenLayer
    {
        public EOverlayScreenType ScreenType { get; set; }
        public long RecordID { get; set; }

        public UserControl OverlayScreenView { get; set; }
        public string Title { get; set; }
        public string ShortTitle { get; set; }

    }
}
