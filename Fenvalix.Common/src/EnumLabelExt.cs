using System;
using System.Linq;

namespace Fenvalix.Common
{
    public static class EnumLabelExt
    {
        /// <summary>
        /// Gives the label from EnumLabelAttribute, or the member name when there is none. The
        /// value must be a declared member, or no field is found.
        /// Not an extension: EnumBindingExt.GetLabel is the extension (two would be ambiguous).
        /// </summary>
        public static string GetLabel(System.Enum @enum)
        {
            string descr = null;
            var field = EnumBindingExt.MemberField(@enum);
            var customAttribute = field.GetCustomAttributes(typeof(EnumLabelAttribute), false);
            if (customAttribute is EnumLabelAttribute[] attrs)
            {
                descr = 0 < attrs.Length ? attrs[0].Label : field.Name;
            }
            else
            {
                descr = field.Name;
            }

            return descr;

        }

        /// <summary>
        /// Returns the labels only, in the order of the underlying numeric values. Returns null
        /// when T is not an enum.
        /// </summary>
        public static System.Collections.Generic.List<string> GetEnumList<T>() where T : struct
        {
            Type enumType = typeof(T);
            if (enumType.IsEnum)
            {
                return System.Enum.GetValues(enumType).Cast<System.Enum>().Select((System.Enum x) => GetLabel(x)).ToList();
            }
            else
            {
                return null;
            }
        }

    }
}
