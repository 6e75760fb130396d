/*
 * Shows a fixed, non-resizable tool window that lists the image viewer's mouse and key commands as
 * one block of text, sized to fit that text.
 */
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    /// <summary>
    /// Lists the mouse and key actions of the image viewer; the viewer places and shows it.
    /// </summary>
    public class HelpTextWindow : Window
    {
        public HelpTextWindow()
        {
            Title = "Image Viewer Commands";
            // Sizing to the content lets the window grow with the text, so a new command line
            // needs no size change here.
            SizeToContent = SizeToContent.WidthAndHeight;
            ResizeMode = ResizeMode.NoResize;
            ShowInTaskbar = false;
            // With Manual, the window opens at its Left and Top values, so the caller must set
            // them before showing it.
            WindowStartupLocation = WindowStartupLocation.Manual;
            // Each command is one line of a single TextBlock, separated by the newline characters.
            Content = new TextBlock
            {
                Margin = new Thickness(12),
                Text = "Drag: move the image\n" +
                       "Wheel: scroll up / down\n" +
                       "Shift + Wheel: scroll left / right\n" +
                       "Ctrl + Wheel: zoom in / out\n" +
                       "Shift + Click: zoom in (right button: zoom out)\n" +
                       "Shift + Drag: zoom to the rectangle dragged out\n" +
                       "Double click: centre the image on that point\n" +
                       "With the magnifier: move the mouse to move it, Wheel to change the magnification, double click to close it\n" +
                       "+ / -: zoom in / out\n" +
                       "Alt + arrow keys: move the image\n" +
                       "[ / ]: shrink / enlarge the magnifier\n" +
                       "Ctrl + [ / ]: decrease / increase the magnification\n" +
                       "R: show / hide the row guide\n" +
                       "Alt + Page Up / Page Down: move the row guide up / down"
            };
        }
    }
}
