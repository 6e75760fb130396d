/*
 * Maps subject-type and research-target-type values to 16-pixel icons loaded from pack URIs in the
 * Fenvalix assembly. Each call creates a new BitmapImage. Null input, the ALL and Unspecified
 * members and any other value return null, which shows no image.
 */
using System;
using System.Windows.Data;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Fenvalix.AccessSupport;
using DevExpress.Xpf.Grid;
using System.Windows;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Chooses a subject icon from a numeric type code.
  /// </summary>
  public class NewSubjTypeToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value != null)
      {
        // The value must be boxed as a long, because unboxing to any other type throws before the
        // enum cast.
        Common.ESubjectType rt = (Common.ESubjectType)(long)value;
        switch (rt)
        {
          case Common.ESubjectType.Person:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/document_user@16px.png"));
          case Common.ESubjectType.Business:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/factory@16px.png"));
          case Common.ESubjectType.Building:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/home@16px.png"));
          case Common.ESubjectType.Ship:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/vehicle_boat_cargo@16px.png"));
          case Common.ESubjectType.Artifact:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/artifact@16px.png"));
          // ALL has no icon of its own.
          case Common.ESubjectType.ALL:
            return null;
          default:
            return null;
        }
      }
      return null;
    }

    public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Chooses a research-target icon, using the same factory and home images as subjects for the
  /// business and building types.
  /// </summary>
  public class ResearchTypeToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value != null)
      {
        // Unboxing here expects the boxed enum, or its underlying integer type.
        Common.EResearchTargetType rt = (Common.EResearchTargetType)value;
        switch (rt)
        {
          case Common.EResearchTargetType.Person:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/people_customers@16px.png"));
          case Common.EResearchTargetType.Business:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/factory@16px.png"));
          case Common.EResearchTargetType.Building:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/home@16px.png"));
          // Unspecified targets show no icon.
          case Common.EResearchTargetType.Unspecified:
            return null;
          default:
            return null;
        }
      }
      return null;
    }

    public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotImplementedException();
    }
  }
}
