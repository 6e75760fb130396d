using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Shows a link icon in the data transfer grids for a record that is linked to the other file
  /// (value: the row's IsLinked flag; parameter: the other file's type, unused by the icon).
  /// </summary>
  public class LinkedToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value is bool isLinked && isLinked)
        return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/link@16px.png"));
      return null;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Shows the external file icon in the data transfer grids for a record that has a sync file
  /// (value: the row's SYNCFILEID; a missing or zero id shows no icon).
  /// </summary>
  public class FileTypeToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value != null && TextUtils.ObjectToLong(value) > 0)
        return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/external_file@16px.png"));
      return null;
    }

    public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }
}
