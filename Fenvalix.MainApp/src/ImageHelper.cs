using System;
using System.Windows.Media;
using System.Windows.Media.Imaging;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Loads the program's named icons (Images/&lt;name&gt;.png in this assembly; the shipped files are
    /// blank placeholders).
    /// </summary>
    public static class ImageHelper
    {
        public static ImageSource GetSvgImage(string name)
        {
            var image = new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Images/" + name + ".png"));
            image.Freeze();
            return image;
        }
    }
}
