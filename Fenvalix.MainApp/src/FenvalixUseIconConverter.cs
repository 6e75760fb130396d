/*
 * Converts a numeric value into a flag icon for binding: null or zero gives no image, and any
 * other value gives the first of three SVG flags loaded once in the static constructor.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public class FenvalixUseIconConverter : IValueConverter
    {
        static List<ImageSource> FlagImages;

        static FenvalixUseIconConverter()
        {
            FlagImages = new List<ImageSource>();
            FlagImages.Add(ImageHelper.GetSvgImage("Flag_Green"));
            FlagImages.Add(ImageHelper.GetSvgImage("Flag_Yellow"));
            FlagImages.Add(ImageHelper.GetSvgImage("Flag_Red"));
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The value is unboxed as long, so it must arrive as a boxed long; every nonzero value
            // maps to index 0, the Flag_Green image.
            int colorIndex = (value == null || (long)value == 0 ? -1 : 0);

            if (colorIndex < 0)
                return null;
            else
                return FlagImages[colorIndex] as ImageSource;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
