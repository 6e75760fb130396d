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
            var field = MemberField(@enum);
            var customAttribute = field.GetCustomAttributes(typeof(EnumLabelAttribute), false);
            // Only the first attribute is used.
            if (customAttribute is EnumLabelAttribute[] attrs)
            {
                descr = attrs.Length > 0 ? attrs[0].Label : field.Name;
            }
            else
            {
                descr = field.Name;
            }

            return descr;

        }
        /// <summary>
        /// Members marked [Browsable(false)] are names other parts switch on, not values a user
        /// picks, so the pick lists below leave them out.
        /// </summary>
        private static bool IsListed(Enum value)
        {
            var field = MemberField(value);
            return field == null || !field.IsDefined(typeof(System.ComponentModel.BrowsableAttribute), false);
        }

        /// <summary>
        /// The field of the member a value stands for. A name other parts use for an existing
        /// member is an alias (Name = Existing), and ToString may give either name, so the member
        /// with a label is taken, else the first declared. Null when no member has the value.
        /// </summary>
        internal static System.Reflection.FieldInfo MemberField(Enum value)
        {
            var fields = value.GetType().GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static)
                .Where((f) => value.Equals(f.GetValue(null))).ToList();
            return fields.FirstOrDefault((f) => f.IsDefined(typeof(EnumLabelAttribute), false)) ?? fields.FirstOrDefault();
        }

        /// <summary>
        /// The name of the member a value stands for (see MemberField), where ToString may give an
        /// alias; ToString's digits for a value no member has.
        /// </summary>
        public static string MemberName(this Enum value)
        {
            return MemberField(value)?.Name ?? value.ToString();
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
                // listed once, under the member the value stands for.
                return System.Enum.GetValues(enumType).Cast<System.Enum>().Distinct().Where(IsListed).Select((value) => new EnumLabelBinder()
                {
                    IntValue = Convert.ToInt64(value),
                    Desc = GetLabel(value),
                    Name = MemberField(value).Name
                }).OrderBy((item) => item.Desc).ToList();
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
                return System.Enum.GetValues(enumType).Cast<System.Enum>().Distinct().Where(IsListed).Select((value) => new EnumLabelBinder()
                {
                    IntValue = Convert.ToInt64(value),
                    Desc = GetLabel(value),
                    Name = MemberField(value).Name
                }).OrderBy((item) => item.IntValue).ToList();
            }
            else
            {
                return null;
            }
        }


    }
}
