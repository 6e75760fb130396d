/*
 * Converts between a subject-type bit mask stored as a long and the list of subject-type entries
 * that a checkbox dropdown binds to. Convert fetches the subject types from SQLiteDataService and
 * picks one entry per set bit among the five lowest bits. ConvertBack ORs the IntValue of each
 * checked entry back into one mask.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;
using Fenvalix.DataService;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Converter class for the Subject Pages checkbox dropdown list.
    /// </summary>
    public class SelectedSubjTypesConverter : MarkupExtension, IValueConverter
    {
        /// <summary>
        /// Returning the instance lets XAML use the converter inline as a markup extension, with no
        /// resource declaration.
        /// </summary>
        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return this;
        }

        /// <summary>
        /// Convert subj type long value to checkbox choices.
        /// </summary>
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value != null)
            {
                return GetSubjTypeList(value);
            }

            return null;
        }

        /// <summary>
        /// Convert set of subj type checkboxes to a long value.
        /// </summary>
        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            long result = 0;
            // The value must be a List<object> or null. Null or an empty list gives 0.
            List<object> subjList = (List<object>)value;
            if (subjList != null)
            {
                result = GetSubjectType(subjList);
            }

            return result;
        }

        private List<object> GetSubjTypeList(object value)
        {
            List<object> result = new List<object>();
            List<EnumLabelBinder> subjTypes = SQLiteDataService.Instance.GetSubjectTypes(true);
            if (value != null)
            {
                // The value must be a boxed long. Zero or a negative value gives an empty list.
                long longValue = (long)value;
                if (longValue > 0)
                {
                    // An empty Desc on the first entry sets offset 0, so bit 1 maps to index 1 and
                    // the blank entry is skipped. Otherwise offset -1 maps bit 1 to index 0. For
                    // example, mask 5 with a blank first entry adds indices 1 and 3.
                    int offset = -1;
                    if (string.IsNullOrEmpty(subjTypes[0].Desc))
                    {
                        offset = 0;
                    }

                    if ((longValue & 1L) == 1L)
                    {
                        result.Add(subjTypes[offset + 1]);
                    }

                    if ((longValue & 2L) == 2L)
                    {
                        result.Add(subjTypes[offset + 2]);
                    }

                    if ((longValue & 4L) == 4L)
                    {
                        result.Add(subjTypes[offset + 3]);
                    }

                    if ((longValue & 8L) == 8L)
                    {
                        result.Add(subjTypes[offset + 4]);
                    }

                    // Bits above 16 are ignored.
                    if ((longValue & 16L) == 16L)
                    {
                        result.Add(subjTypes[offset + 5]);
                    }
                }
            }
            return result;
        }

        private long GetSubjectType(List<object> subjTypeList)
        {
            long result = 0;
            if (subjTypeList != null)
            {
                foreach (var subjType in subjTypeList)
                {
                    // For example, checked entries with IntValue 1 and 4 give 5, and a duplicate
                    // entry leaves the mask unchanged.
                    result |= ((EnumLabelBinder)subjType).IntValue;
                }
            }

            return result;
        }
    }
}
