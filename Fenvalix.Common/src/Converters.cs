/*
 * Provides two WPF binding converters. One turns raw image bytes into a bitmap. The other passes a
 * value through only when it is exactly a NavTreeModel, in both directions.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using System.Globalization;
using System.IO;



namespace Fenvalix.Common
{
    public class ByteArrayToImageConverter : IValueConverter
    { 
        public object Convert(object value, Type targetType,
            object parameter, CultureInfo culture)
        {
            object result = null;
            byte[] imageBytes = value as byte[];
            // A null value, a non-byte-array value, or an empty array all produce null, so the
            // bound image shows nothing.
            if ((imageBytes != null) && (imageBytes.Length > 0))
                {
                using (MemoryStream memStream = new MemoryStream(imageBytes))
                {
                    BitmapImage bmpImgSrc = new BitmapImage();
                    bmpImgSrc.BeginInit();
                    // With OnLoad, the image is decoded fully during EndInit, so the bitmap stays
                    // usable after the using block disposes the memory stream.
                    bmpImgSrc.CacheOption = BitmapCacheOption.OnLoad;
                    bmpImgSrc.StreamSource = memStream;
                    bmpImgSrc.EndInit();

                    result = bmpImgSrc;
                }
            }
            else
                return null;

            return result;
        }

        public object ConvertBack(object value, Type targetType,
            object parameter, CultureInfo culture)
        {

            // This converter is one-way, so a binding that writes back through it throws.
            throw new NotSupportedException();

        }
    }


    public class NavTreeItemConverter : System.Windows.Data.IValueConverter
    {

        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The type test is an exact match, so an instance of a subclass of NavTreeModel yields
            // null rather than the object.
            if ((value != null) && (value.GetType() == typeof(NavTreeModel)))
                return (NavTreeModel)value;
            else
                return null;

        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if ((value != null) && (value.GetType() == typeof(NavTreeModel)))
                return (NavTreeModel)value;
            else
                return null;
        }
        #endregion
    }   


}
