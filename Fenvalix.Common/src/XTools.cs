/*
 * Converts between WPF GridLength values and the strings or numbers kept in settings.
 * ConvertGLToSettingsStr saves a grid length as "value;Unit", and ConvertSettingsStrToGL reads it
 * back, falling back to default heights when the stored text is missing, unreadable or zero. Plain
 * doubles have their own pair of converters, with a fallback of 100.
 */
using System;
using System.Windows;
using DevExpress.Xpf.Editors;

namespace Fenvalix.Common {
    public static class XTools {
        /// <summary>
        ///  unify grid length strings
        /// </summary>
        /// <param name="hgtValue"></param>
        /// <param name="IsStar"></param>
        /// <returns></returns>
        public static GridLength GetGridLength(double hgtValue, bool IsStar = false) {
            // The GridLength constructor rejects negative values, so negatives are clamped to zero
            // first.
            if (hgtValue < 0)
                hgtValue = 0;
            var unitType = GridUnitType.Pixel;
            if (IsStar) unitType = GridUnitType.Star;
            return new GridLength(hgtValue, unitType);
        }

        #region "Conversion Helpers for Settings"
        /// <summary>
        /// converts girdslittter from Settings to GridLength
        /// </summary>
        /// <param name="value"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public static GridLength ConvertSettingsStrToGL(object value, object parameter = null) {
            double x = 100;
            if (parameter != null) {
                // The parameter must be a boxed double. Any other type makes the cast throw.
                x = (double)parameter;
            }
            // Missing text gives a pixel length equal to the fallback, which is 100 unless the
            // parameter overrides it.
            if (value == null || string.IsNullOrEmpty(value.ToString()))
                return new GridLength(x);

            string[] targets = value.ToString().Split(new char[] { ';' });
            double height = 1;
            GridUnitType gType = GridUnitType.Pixel;
            // A failed parse uses 100, not the parameter, and a zero height becomes 300.
            // "250;Star" gives 250 star, "abc" gives 100 pixel, and "0;Pixel" gives 300 pixel.
            if (!double.TryParse(targets[0], out height)) {
                height = 100;
            }
            if (height == 0) {
                height = 300;
            }
            if (targets.Length > 1) {
                switch (targets[1]) {
                    case "Auto":
                        gType = GridUnitType.Auto;
                        break;
                    case "Pixel":
                        gType = GridUnitType.Pixel;
                        break;
                    case "Star":
                        gType = GridUnitType.Star;
                        break;
                    default:
                        gType = GridUnitType.Pixel;
                        break;
                }
            }
            return new GridLength(height, gType);
        }
        /// <summary>
        /// Used for storing Gridlength Settings
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string ConvertGLToSettingsStr(GridLength value) {
            string valueStr = value.Value.ToString();
            switch (value.GridUnitType) {
                case GridUnitType.Auto:
                    // Auto is stored as "1.0;Auto", which ConvertSettingsStrToGL reads back as an
                    // Auto length.
                    valueStr = "1.0" + ";Auto";
                    break;
                case GridUnitType.Pixel:
                    valueStr += ";Pixel";
                    break;
                case GridUnitType.Star:
                    valueStr += ";Star";
                    break;
            }
            return valueStr;
        }

        /// <summary>
        /// Get pixel value from grid length for pane height weirdness
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static double GetPixelsInGL(GridLength value) {
            GridLength lgh = value;
            switch (lgh.GridUnitType) {
                default:
                    return 0;
            }
        }

        public static double ConvertSettingsStrToDbl(object value) {
            double target;
            // The value must be non-null, since ToString is called on it. Text that does not parse
            // gives 100.
            if (double.TryParse(value.ToString(), out target))
                return target;
            else
                return 100;
        }
        public static string ConvertDblToSettingsStr(double value) {
            // Uses the current culture's number format, which is also what double.TryParse in
            // ConvertSettingsStrToDbl reads by default.
            return value.ToString();
        }
        #endregion
    }
}
