/*
 * Converts loosely typed values from deserialized JSON into typed field values, and typed values
 * back into strings. FromString chooses its parse by the field's metadata DataType and returns
 * null instead of throwing when parsing fails. Binary values arrive as dictionaries whose "url"
 * carries the table and entity ids used to build a MyCloudDataBlob. ToString uses fixed invariant
 * formats for DateTime, Date and Time, and plain ToString for everything else.
 */
namespace BRIRENEX.Cloud.MyCloudData.FieldValues
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Text.RegularExpressions;
    using BRIRENEX.Cloud.MyCloudData.Blobs;
    using BRIRENEX.Cloud.MyCloudData.MetaData;

    internal class MyCloudDataFieldValueConversionProvider : IMyCloudDataFieldValueConversionProvider
    {
        /// <summary>
        /// Calls value.ToString(), so value must not be null; the entity serializer stores nulls
        /// itself and never passes them here. A failed parse breaks out of the switch and reaches
        /// the final return null.
        /// </summary>
        public object FromString(MyCloudDataFieldMetaData metaData, object value)
        {
            switch (metaData.DataType)
            {
            case MyCloudDataFieldDataType.Integer:
                {
                    int result;
                    // No culture is passed, so Integer and Float parse with the current culture.
                    if (int.TryParse(value.ToString(), out result))
                    {
                        return result;
                    }
                }
                break;
            case MyCloudDataFieldDataType.Float:
                {
                    float result;
                    if (float.TryParse(value.ToString(), out result))
                    {
                        return result;
                    }
                }
                break;
            case MyCloudDataFieldDataType.String:
                // Returns the original object unchanged rather than its string form.
                return value;
            case MyCloudDataFieldDataType.Boolean:
                {
                    bool result;
                    if (bool.TryParse(value.ToString(), out result))
                    {
                        return result;
                    }
                }
                break;
            case MyCloudDataFieldDataType.DateTime:
                {
                    DateTime result;
                    if (DateTime.TryParse(value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result))
                    {
                        return result;
                    }
                }
                break;
            case MyCloudDataFieldDataType.Date:
                {
                    DateTime result;
                    // Same parse as DateTime, so a Date value keeps any time part present in the
                    // input; RoundtripKind keeps the Kind implied by a trailing Z or offset.
                    if (DateTime.TryParse(value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result))
                    {
                        return result;
                    }
                }
                break;
            case MyCloudDataFieldDataType.Time:
                {
                    DateTime result;
                    // A time-only string parses to a DateTime on the current date, and only its
                    // TimeOfDay is kept: "13:45:00" gives a TimeSpan of 13h45m.
                    if (DateTime.TryParse(value.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result))
                    {
                        return result.TimeOfDay;
                    }
                }
                break;
            case MyCloudDataFieldDataType.Binary:
                {
                    // A non-dictionary value breaks to return null. The "url" and "hasdata"
                    // lookups use the indexer, so a dictionary without either key throws
                    // KeyNotFoundException.
                    var dict = value as IDictionary<string, object>;
                    if (dict != null)
                    {
                        var url = dict["url"] as string;
                        var hasData = dict["hasdata"] as bool?;

                        if (url != null)
                        {
                            // [0-9]* can match an empty string, so "tableid=" with no digits fails
                            // TryParse and returns null; "?tableid=12&id=34" gives 12.
                            var match = Regex.Match(url, "tableid=([0-9]*)");
                            int tableId;
                            if (!match.Success || !int.TryParse(match.Groups[1].Value, out tableId))
                            {
                                return null;
                            }

                            // The negative lookbehind skips the "id=" inside "tableid=", so the
                            // same URL yields entity id 34 rather than 12.
                            match = Regex.Match(url, "(?<!table)id=([0-9]*)");
                            int entityId;
                            if (!match.Success || !int.TryParse(match.Groups[1].Value, out entityId))
                            {
                                return null;
                            }

                            // A missing or non-boolean "hasdata" becomes false through
                            // GetValueOrDefault.
                            return new MyCloudDataBlob(tableId, entityId, metaData.FieldName, hasData.GetValueOrDefault());
                        }
                            
                    }
                    break;
                }

            default:
                throw new ArgumentOutOfRangeException("metaData", metaData, null);
            }

            return null;
        }

        /// <summary>
        /// The casts unbox value, so a DateTime field must hold a DateTime and a Time field a
        /// TimeSpan, or InvalidCastException follows; a null value throws as well.
        /// </summary>
        public string ToString(MyCloudDataFieldDataType dataType, object value)
        {
            if (dataType == MyCloudDataFieldDataType.DateTime)
            {
                // Millisecond precision with no offset: 14:05:09.123 formats as
                // "...T14:05:09.123".
                return ((DateTime)value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture);
            }
            if (dataType == MyCloudDataFieldDataType.Time)
            {
                // "c" is the invariant constant format: 1h30m gives "01:30:00".
                return ((TimeSpan)value).ToString("c");
            }
            if (dataType == MyCloudDataFieldDataType.Date)
            {
                return ((DateTime)value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            }
       
            // Bools give "True"/"False", and floats use the current culture.
            return value.ToString();
        }
    }
}
