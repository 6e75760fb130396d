/*
 * Value converters that WPF bindings use to reshape data between view-model properties and
 * controls. They cover digit-string dates, letter case of typed text, grid row header captions,
 * column widths stored as text, icons for subject types, reduced widths and radio-button enum
 * selection. The converters share no state. Convert runs on the way from source to target and
 * ConvertBack on the way back, and several ConvertBack methods throw because their bindings only
 * read.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Xpf.Grid;
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Converts between a string of digits packed as year*10000 + month*100 + day and a DateTime.
    /// </summary>
    class DynDateTimeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            int iDT = 0;
            // The value must be a string or null, since the cast runs before parsing; text that is
            // empty or not an integer yields null.
            if (!string.IsNullOrEmpty((string)value) && int.TryParse((string)value, out iDT))
            {
                // Integer division splits the packed number: everything above the last four digits
                // is the year, the next two digits are the month and the last two are the day.
                int iTempDT = iDT / 10000;
                int iTempDT2 = (iDT - iTempDT * 10000) / 100;
                int iTempDT3 = iDT - iTempDT * 10000 - iTempDT2 * 100;
                // Any zero part, for example from "0" or a number below 10000, gives null instead
                // of a date.
                if (iTempDT > 0 && iTempDT2 > 0 && iTempDT3 > 0)
                    return new DateTime(iTempDT, iTempDT2, iTempDT3);
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            string strResult = "";
            if (value != null)
            {
                DateTime dt = (DateTime)value;
                // Packs the date back into the same digit layout and drops the time of day; a null
                // value gives an empty string.
                strResult = (dt.Year * 10000 + dt.Month * 100 + dt.Day).ToString();
                return strResult;
            }
            return strResult;
        }
    }

    /// <summary>
    /// Leaves displayed text untouched and adjusts letter case only in ConvertBack, so the case
    /// rule applies to what the user types into the source.
    /// </summary>
    public class NumCapsConverter : IValueConverter
    {
        public object Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return value;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value == null || parameter == null)
                return value;
            // The parameter selects the mode: "0" keeps the text, "1" capitalises the first
            // character, and any other integer uppercases everything; a non-integer parameter
            // makes int.Parse throw.
            if (parameter.ToString() == "0")
                return value;

            int iCase = int.Parse(parameter.ToString());
            bool bChanged = false;

            switch (iCase)
            {
                case 0:     //NO CHANGE
                    return value;
                case 1:     //UPPER CASE FIRST ONLY
                    StringBuilder sb = new StringBuilder((string)value);
                    // Only a lowercase letter at position 0 is changed; digits, symbols and empty
                    // strings pass through.
                    if (sb.Length > 0 && char.IsLetter(sb[0]) && !char.IsUpper(sb[0]))
                    {
                        sb[0] = char.ToUpper(sb[0]);
                        bChanged = true;
                    }
                    // Returns the original object when nothing changed, so no new string is
                    // produced.
                    if (bChanged)
                        return sb.ToString();
                    else
                        return value;
                default:    //UPPER CASE ALL
                    // ToUpper uses the current culture's casing rules.
                    return value.ToString().ToUpper();
            }
        }
    }


    /// <summary>
    /// As a MarkupExtension it can be written inline in XAML; ProvideValue returns the instance
    /// itself as the converter.
    /// </summary>
    public class RowHeaderConverter : MarkupExtension, IMultiValueConverter
    {
        public RowHeaderConverter() { }
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }

        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // Expects the GridControl at index 0 and the row handle at index 1; if either is null,
            // UnsetValue lets the binding fall back.
            if (values == null || values[0] == null || values[1] == null)
                return DependencyProperty.UnsetValue;

            GridControl theGrid = (GridControl)values[0];
            int iRowHandle = (int)values[1];

            theGrid.GetListIndexByRowHandle(iRowHandle);
            // Only ExpandoVM rows are handled; dynamic lets the "ROWHEADER" member be read by name
            // at run time.
            dynamic eR = theGrid.GetRow(iRowHandle) as ExpandoVM;
            if (eR != null)
            {
                // Rows with negative handles get an empty header; other rows show their ROWHEADER
                // text.
                if (iRowHandle >= 0)
                    return eR["ROWHEADER"].ToString();
                else
                    return "";
            }
            return DependencyProperty.UnsetValue;
        }

        public object[] ConvertBack(object value, Type[] targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    /// <summary>
    /// Reads widths stored as "Value;Type", so "2;Star" becomes GridLength(2, Star) and "150"
    /// becomes 150 pixels.
    /// </summary>
    class StringToGridLengthConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            double? dDefialt = 100;
            // The parameter, if present, must be a boxed double; it replaces the default width of
            // 100.
            if (parameter != null)
                dDefialt = (double)parameter;
            // Null, empty text or text beginning with "0" all count as unset and get the default
            // width in pixels.
            if (value == null || string.IsNullOrEmpty(value.ToString()) || value.ToString().StartsWith("0"))
                return new GridLength((double)dDefialt);
            string[] strWidths = value.ToString().Split(';');      //format Value;Type
            double dVal =1;
            GridUnitType gu = GridUnitType.Pixel;
            // A number that does not parse falls back to 100; a missing or unknown unit falls back
            // to Pixel.
            if (!double.TryParse(strWidths[0], out dVal))
                dVal = 100;
            if (strWidths.Length > 1)
            {
                switch (strWidths[1])
                {
                    case "Auto":
                        gu = GridUnitType.Auto;
                        break;
                    case "Pixel":
                        gu = GridUnitType.Pixel;
                        break;
                    case "Star":
                        gu = GridUnitType.Star;
                        break;
                    default:
                        gu = GridUnitType.Pixel;
                        break;
                }
            }
            return new GridLength(dVal, gu);            
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            GridLength gl = (GridLength)value;
            string strRetVal = gl.Value.ToString();
            // Produces the text form that Convert reads back, so a 150-pixel width becomes
            // "150;Pixel". Auto always writes "1.0;Auto" whatever its value.
            switch (gl.GridUnitType)
            {
                case GridUnitType.Auto:
                    strRetVal = "1.0;Auto";
                    break;
                case GridUnitType.Pixel:
                    strRetVal += ";Pixel";
                    break;
                case GridUnitType.Star:
                    strRetVal += ";Star";
                    break;
                default:
                    break;
            }
            return strRetVal;
        }
    }

    public class SubjectTypeToImageConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value != null)
            {
                // The value must be an ESubjectType; None, unlisted members and null all return
                // null, so no image is shown.
                ESubjectType enumVal = (ESubjectType)value;
                switch (enumVal)
                {
                    case ESubjectType.None:
                        return null;
                    case ESubjectType.Person:
                        // Pack URIs point to resources compiled into the Fenvalix assembly. A
                        // renamed image must be updated here as well.
                        return new System.Uri("pack://application:,,,/Fenvalix;component/Resources/people_customers@16px.png");
                    case ESubjectType.Organization:
                        return new System.Uri("pack://application:,,,/Fenvalix;component/Resources/factory@16px.png");
                    case ESubjectType.Location:
                        return new System.Uri("pack://application:,,,/Fenvalix;component/Resources/home@16px.png");
                    case ESubjectType.Ship:
                        return new System.Uri("pack://application:,,,/Fenvalix;component/Resources/vehicle_boat_cargo@16px.png");
                    case ESubjectType.Artifact:
                        return new System.Uri("pack://application:,,,/Fenvalix;component/Resources/artifact@16px.png");
                    default:
                        return null;
                }
            }
            else
                return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// The parameter "subtract|bonus" decides the result. With "20|100", a width of 300 is not
    /// below 120, so the result is 100, while a width of 110 gives 90. With only "20", every width
    /// has 20 taken off, so 300 gives 280.
    /// </summary>
    public class WidthReductionConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null || parameter == null)
                return value;

            double dWidthToSubtract = 0.0;
            double dBonus = 0.0;
            bool bNoBonus = false;
            // The value must be a boxed double. A width of 0 is returned as it is, so an
            // unmeasured element stays at zero.
            double dCurrentValue = (double)value;
            if (dCurrentValue == 0)
                return value;

            if (parameter is string s && !string.IsNullOrEmpty(s))
            {
                string[] parts = s.Split('|');
                // double.Parse uses the current culture and throws on text that is not a number.
                dWidthToSubtract = double.Parse(parts[0]);
                if (parts.Count() > 1)
                    dBonus = double.Parse(parts[1]);
                else
                    bNoBonus = true;
            }

            if (bNoBonus || dCurrentValue < (dWidthToSubtract + dBonus))
                return dCurrentValue - dWidthToSubtract;
            else
                return dBonus;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    /// <summary>
    /// Checks the radio button whose parameter names the bound enum value; checking it sets that
    /// value, and the button the group clears sets nothing.
    /// </summary>
    public class EnumToBoolConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The parameter must name a member of the value's own enum type, so the comparison
            // matches the exact member.
            return value.Equals(Enum.Parse(value.GetType(), (string)parameter));
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Parses against targetType, the type of the bound source property.
            return (bool)value ? Enum.Parse(targetType, (string)parameter) : Binding.DoNothing;
        }
    }
}
