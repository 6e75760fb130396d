using System.Windows.Media;

namespace Fenvalix.Common
{
    //
    // Summary:
    //     Used for information in a display message display
    public class MsgBoxUrl
    {
        //
        // Summary:
        //     The URL to launch if the user clicks the DisplayName below.
        public System.Uri URL { get; set; }

        //
        // Summary:
        //     A short name/descripton that can be displayed as subtext on the Message Box
        public string DisplayName { get; set; }

        //
        // Summary:
        //     Sets the foreground color for the URL.
        public Color Foreground { get; set; }

        //
        // Summary:
        //     Constructor - defaults to ClzMessageBox.DefaultUrlForegroundColor
        public MsgBoxUrl()
        {
            // Every new instance starts with the shared default colour; Color is a struct, so
            // later changes to that default leave existing instances unchanged.
            Foreground = ClzMessageBox.DefaultUrlForegroundColor;
        }
    }
}
