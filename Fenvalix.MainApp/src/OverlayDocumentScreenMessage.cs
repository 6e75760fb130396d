/*
 * Carries a WPF UserControl with title, tooltip and short-title strings and an InitialDisplay
 * flag. The strings start null.
 */
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    public class OverlayDocumentScreenMessage
    {
        public UserControl UserControl { get; set; }
        public string Title { get; set; }
        public string TitleToolTip { get; set; }
        public string ShortTitle { get; set; }
        public bool InitialDisplay { get; set; }
    }
}
