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
  /// Maps a subject type to its 16px resource icon. eNone and unknown values give no image.
  /// </summary>
  public class NewSubjTypeToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value != null)
      {
        // The bound value must be a boxed long. Unboxing any other numeric type throws before the
        // enum conversion.
        Common.ESubjectType rt = (Common.ESubjectType)(long)value;
        switch (rt)
        {
          case Common.ESubjectType.ePerson:
            // Each call builds a new BitmapImage from the pack URI; the image is not cached.
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/document_user@16px.png"));
          case Common.ESubjectType.eOrg:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/factory@16px.png"));
          case Common.ESubjectType.ePlace:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/home@16px.png"));
          case Common.ESubjectType.eVehicle:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/vehicle_boat_cargo@16px.png"));
          case Common.ESubjectType.eArtifact:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/artifact@16px.png"));
          case Common.ESubjectType.eNone:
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
  /// Maps a research target type to an icon, reusing the factory and home images also used for
  /// subject types.
  /// </summary>
  public class ResearchTypeToImageConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
      if (value != null)
      {
        // Expects the boxed enum itself. Unlike the subject converter, it does not accept a long.
        Common.EResearchTargetType rt = (Common.EResearchTargetType)value;
        switch (rt)
        {
          case Common.EResearchTargetType.ePeopleWithSubjectType:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/people_customers@16px.png"));
          case Common.EResearchTargetType.eCommoditiesWithSubjectType:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/factory@16px.png"));
          case Common.EResearchTargetType.eRelocationsWithSubjectType:
            return new BitmapImage(new Uri("pack://application:,,,/Fenvalix;component/Resources/home@16px.png"));
          // eNone and unlisted targets show no icon.
          case Common.EResearchTargetType.eNone:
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
