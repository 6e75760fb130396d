using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.Common
{
    public static class EnumBindingExt
    {
        /// <summary>
        /// The value must be a single declared member, since its name is used to find the field.
        /// Without an EnumLabelAttribute it falls back to the member name.
        /// </summary>
        public static String GetLabel(this Enum @enum)
        {
            string descr = null;
            var field = @enum.GetType().GetField(@enum.ToString());
            var customAttribute = field.GetCustomAttributes(typeof(EnumLabelAttribute), false);
            // Only the first attribute is used.
            if (customAttribute is EnumLabelAttribute[] attrs)
            {
                descr = attrs.Length > 0 ? attrs[0].Label : @enum.ToString();
            }
            else
            {
                descr = @enum.ToString();
            }

            return descr;

        }
        /// <summary>
        /// Members marked [Browsable(false)] are names other parts switch on, not values a user
        /// picks, so the pick lists below leave them out.
        /// </summary>
        private static bool IsListed(Enum value)
        {
            var field = value.GetType().GetField(value.ToString());
            return field == null || !field.IsDefined(typeof(System.ComponentModel.BrowsableAttribute), false);
        }

        /// <summary>
        /// Returns the enum's members sorted by label for display, or null when T is a struct but
        /// not an enum.
        /// </summary>
        public static System.Collections.Generic.List<EnumLabelBinder> GetEnumListByDesc<T>() where T : struct
        {
            Type enumType = typeof(T);
            if (enumType.IsEnum)
            {
                // Convert.ToInt64 widens any underlying type to long. Members sharing a value are
                // listed once for each value.
                return System.Enum.GetValues(enumType).Cast<System.Enum>().Where(IsListed).Select((value) => new EnumLabelBinder()
                {
                    IntValue = Convert.ToInt64(value),
                    Desc = GetLabel(value),
                    Name = value.ToString()
                }).OrderBy((Func<EnumLabelBinder, string>)((item) => item.Desc)).ToList();
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Same list as GetEnumListByDesc but in numeric order, so declaration order only matters
        /// when values tie.
        /// </summary>
        public static System.Collections.Generic.List<EnumLabelBinder> GetEnumList<T>() where T : struct
        {
            Type enumType = typeof(T);
            if (enumType.IsEnum)
            {
                return System.Enum.GetValues(enumType).Cast<System.Enum>().Where(IsListed).Select((value) => new EnumLabelBinder()
                {
                    IntValue = Convert.ToInt64(value),
                    Desc = GetLabel(value),
                    Name = value.ToString()
                }).OrderBy((Func<EnumLabelBinder, long>)((item) => item.IntValue)).ToList();
            }
            else
            {
                return null;
            }
        }


    }
}
