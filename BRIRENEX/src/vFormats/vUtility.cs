/*
 * Helpers shared by the property classes: folding of content lines, escaping of TEXT values, and
 * mapping of flag enums such as vAddressType and vPhoneTypes to and from TYPE and PREF parameters.
 * Reading collects type names both from the comma list of TYPE and from bare vCard 2.1 parameters,
 * so one path serves every version. Writing picks the parameter form by version.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// Line folding, text escaping and the TYPE/PREF parameters of vCard values.
    /// </summary>
    internal static class vUtility
    {
        /// <summary>
        /// Writes one content line, folded so no physical line passes 75 characters; a "\r " that
        /// vPropertyBase put between parameters is kept as a fold.
        /// </summary>
        public static void AppendFolded(StringBuilder sb, string line)
        {
            // Stays true only for the very first chunk of the whole line, so every later chunk,
            // including those after a "\r " break, starts on a new folded line.
            bool first = true;
            foreach (string segment in line.Split(new[] { "\r " }, StringSplitOptions.None))
                for (int i = 0; first || i < segment.Length; first = false)
                {
                    // A fold is CRLF plus one space; the space is why later chunks take 74
                    // characters, keeping each physical line at 75. A 160-character line becomes
                    // 75, then " "+74, then " "+11.
                    if (!first) sb.Append("\r\n ");
                    // On an empty line the first pass appends nothing, so the result is just the
                    // closing CRLF.
                    int n = Math.Min(first ? 75 : 74, segment.Length - i);
                    sb.Append(segment, i, n);
                    i += n;
                }
            sb.Append("\r\n");
        }

        public static string EscapeText(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;
            // Backslashes are doubled first so the escapes added afterwards are not doubled again.
            // CRLF is replaced before the lone CR and LF so it becomes a single \n: "a,b\r\nc"
            // becomes "a\,b\nc".
            return value.Replace("\\", "\\\\").Replace(";", "\\;").Replace(",", "\\,")
                .Replace("\r\n", "\\n").Replace("\n", "\\n").Replace("\r", "\\n");
        }

        public static string UnescapeText(string value)
        {
            // Text with no backslash, null included, is returned as given.
            if (string.IsNullOrEmpty(value) || value.IndexOf('\\') < 0) return value;
            var sb = new StringBuilder();
            for (int i = 0; i < value.Length; i++)
            {
                // A trailing lone backslash has no following character and is kept literally.
                if (value[i] == '\\' && i < value.Length - 1)
                {
                    char c = value[++i];
                    // \n and \N become a line break; any other escaped character (\\, \; or \,) is
                    // kept without its backslash.
                    sb.Append(c == 'n' || c == 'N' ? "\n" : c.ToString());
                }
                else sb.Append(value[i]);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Type names of a value: the items of TYPE parameters and, as vCard 2.1 writes them, bare
        /// parameter names.
        /// </summary>
        private static IEnumerable<string> TypeNames(vParamCollection @params)
        {
            foreach (vParam p in @params)
            {
                // "TYPE=work,voice" yields "work" and "voice"; in vCard 2.1 "TEL;WORK;PREF" yields
                // "WORK" and "PREF" through the branch below.
                if (string.Equals(p.Name, "TYPE", StringComparison.OrdinalIgnoreCase) && p.Value != null)
                    foreach (string name in p.Value.Split(',')) yield return name.Trim();
                else if (string.IsNullOrEmpty(p.Value) || string.Equals(p.Name, "PREF", StringComparison.OrdinalIgnoreCase))
                    yield return p.Name;
            }
        }

        private static TEnum TypesFromParams<TEnum>(vParamCollection @params) where TEnum : struct
        {
            long result = 0;
            foreach (string name in TypeNames(@params))
            {
                TEnum flag;
                // Names are matched case-insensitively and unknown ones are skipped; with no match
                // at all the result is the enum's zero value.
                if (Enum.TryParse(name, true, out flag)) result |= Convert.ToInt64(flag);
            }
            return (TEnum)Enum.ToObject(typeof(TEnum), result);
        }

        private static void AddTypesToParams(Enum types, vParamCollection @params, vCardVersion version)
        {
            foreach (Enum flag in Enum.GetValues(types.GetType()))
            {
                long bits = Convert.ToInt64(flag);
                // Zero is skipped because HasFlag of zero is always true; each named value whose
                // bits are all set in types is added.
                if (bits != 0 && types.HasFlag(flag)) AddType(flag.ToString(), @params, version);
            }
        }

        private static void AddType(string name, vParamCollection @params, vCardVersion version)
        {
            if (version == vCardVersion.v21)
            {
                // vCard 2.1 writes the type as a bare upper-case parameter, and Required makes it
                // render even without a value.
                @params[name.ToUpper()].Required = true;
                return;
            }
            vParam type = @params["TYPE"];
            // Otherwise the names are gathered into one lower-case TYPE list without duplicates:
            // adding work and then voice gives "work,voice".
            if (string.IsNullOrEmpty(type.Value)) type.Value = name.ToLower();
            else if (!type.Value.Split(',').Contains(name.ToLower())) type.Value += "," + name.ToLower();
        }

        public static void AddPreferredToParams(bool preferred, vParamCollection @params, vCardVersion version)
        {
            if (!preferred) return;
            // vCard 4.0 uses PREF=1; 2.1 writes a bare PREF and 3.0 adds pref to TYPE.
            if (version == vCardVersion.v40) @params["PREF"].Value = "1";
            else AddType("PREF", @params, version);
        }

        public static bool StrToPreferred(vParamCollection @params, vCardVersion version)
        {
            // This finds every written form, because TypeNames yields the name of a PREF parameter
            // whatever its value and TYPE items are compared case-insensitively.
            return TypeNames(@params).Any(n => string.Equals(n, "PREF", StringComparison.OrdinalIgnoreCase));
        }

        public static void AddFieldTypeToParams(vAddressType addressType, vParamCollection @params, vCardVersion version)
        {
            AddTypesToParams(addressType, @params, version);
        }

        public static vAddressType StrToAddressType(vParamCollection @params, vCardVersion version)
        {
            return TypesFromParams<vAddressType>(@params);
        }

        public static void AddPhoneTypeToParams(vPhoneTypes phoneType, vParamCollection @params, vCardVersion version)
        {
            AddTypesToParams(phoneType, @params, version);
        }

        public static vPhoneTypes PhoneTypeFromParams(vParamCollection @params, vCardVersion version)
        {
            return TypesFromParams<vPhoneTypes>(@params);
        }
    }
}
