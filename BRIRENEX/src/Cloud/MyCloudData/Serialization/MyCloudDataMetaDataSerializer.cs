/*
 * Builds a MyCloudDataTableMetaData from a JSON array describing a table's columns. Each array
 * element is a property dictionary. Elements without "column_name" and the "_ID" column are
 * skipped, and each remaining element becomes a MyCloudDataFieldMetaData whose properties are set
 * by matching known keys; unknown keys are ignored. The private Get* helpers turn loosely typed
 * JSON values into nullable results and return null for blank or unparsable input. GetDataType is
 * the exception: it throws, so one unknown type name makes the whole Parse fail.
 */
namespace BRIRENEX.Cloud.MyCloudData.Serialization
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using BRIRENEX.Cloud.MyCloudData.FieldValues;
    using BRIRENEX.Cloud.MyCloudData.MetaData;

    public class MyCloudDataMetaDataSerializer
    {
        /// <summary>
        /// Attempts to parse the provided JSON <paramref name="input" />.
        /// </summary>
        /// <param name="tableId">The table identifier.</param>
        /// <param name="input">The input.</param>
        /// <returns></returns>
        public MyCloudDataTableMetaData Parse(int tableId, string input)
        {
            // The JSON must be an array of objects, or the casts here and in the foreach throw
            // InvalidCastException.
            var fields = (ArrayList)JSonDeserializer.Deserialize(input, 5);
            var tableMetaData = new MyCloudDataTableMetaData(tableId);

            foreach (Dictionary<string, object> field in fields)
            {
                if (!field.ContainsKey("column_name"))
                {
                    continue;
                }

                // A null "column_name" throws on ToString. The "_ID" comparison is case-sensitive,
                // so "_id" becomes a field.
                string fieldName = field["column_name"].ToString();
                if (fieldName == "_ID")
                {
                    continue;
                }

                // Every optional setting starts null and IsNullable false; the switch below only
                // overwrites those whose keys appear.
                var fieldMetaData = new MyCloudDataFieldMetaData(tableId, fieldName);
                foreach (var fieldProperty in field)
                {
                    switch (fieldProperty.Key)
                    {
                        case "is_nullable":
                            // Accepts bools, "true"/"false" and YES/NO; anything else, including a
                            // missing value, becomes false rather than null.
                            fieldMetaData.IsNullable = GetBoolean(fieldProperty.Value).GetValueOrDefault();
                            break;

                        case "data_type":
                            // Throws ArgumentOutOfRangeException for a blank or unknown type name:
                            // "NVARCHAR" gives String, while "bigint" aborts the parse.
                            fieldMetaData.DataType = GetDataType(fieldProperty.Value);
                            break;

                        case "character_maximum_length":
                            // Only a boxed int or a numeric string is read; other numeric types
                            // give null.
                            fieldMetaData.MaxSize = GetInteger(fieldProperty.Value);
                            break;



                        case "fieldlabel":
                            fieldMetaData.LabelText = GetString(fieldProperty.Value);
                            break;


                        case "fielddefaultvalue":
                            fieldMetaData.DefaultValue = GetString(fieldProperty.Value);
                            break;

                        case "fieldwidth":
                            fieldMetaData.Width  = GetInteger(fieldProperty.Value);
                            break;

                        case "fieldorder":
                            fieldMetaData.Order = GetInteger(fieldProperty.Value);
                            break;

                        case "fieldmask":
                            fieldMetaData.Mask = GetString(fieldProperty.Value);
                            break;

                        case "fieldmin":
                            fieldMetaData.Minimum = GetFloat(fieldProperty.Value);
                            break;

                        case "fieldmax":
                            fieldMetaData.Maximum = GetFloat(fieldProperty.Value);
                            break;

                        case "fieldmindate":
                            fieldMetaData.MinimumDate = GetDate(fieldProperty.Value);
                            break;

                        case "fieldmaxdate":
                            fieldMetaData.MaximumDate = GetDate(fieldProperty.Value);
                            break;

                        case "fieldvisible":
                            fieldMetaData.IsVisible = GetBoolean(fieldProperty.Value);
                            break;

                        case "fieldenabled":
                            fieldMetaData.IsEnabled = GetBoolean(fieldProperty.Value);
                            break;

                        case "fieldrequired":
                            fieldMetaData.IsRequired= GetBoolean(fieldProperty.Value);
                            break;

                        case "fielddescription":
                            fieldMetaData.Description = GetString(fieldProperty.Value);
                            break;

                        case "fieldlookuptable":
                            // Parsed as int and widened to long, so lookup table ids beyond int
                            // range give null.
                            fieldMetaData.LookupTable = (long?) GetInteger(fieldProperty.Value);
                            break;

                        case "fieldlookupfield":
                             fieldMetaData.LookupField = GetString(fieldProperty.Value);
                            break;

                        case "fieldlookupkeyfield":
                            fieldMetaData.LookupKeyField = GetString(fieldProperty.Value);
                            break;


                        case "fieldtypedfield":
                            // A null or unparsable value leaves the typed field type unset.
                            var typedFieldValue = GetInteger(fieldProperty.Value);
                            if (typedFieldValue.HasValue)
                            {
                                // The cast does not check that the number is a defined
                                // TypedFieldTypes member, so an undefined number is stored as is.
                                fieldMetaData.TypedFieldType = (TypedFieldTypes)typedFieldValue.Value;
                            }
                            break;

                        case "fieldtypedvalues":
                            // Replaces the constructor's empty collection; the value must be an
                            // array of objects, or the casts in GetTypedValues throw.
                            fieldMetaData.TypedValues = GetTypedValues(fieldProperty.Value);
                            break;


                        default:
                                break;
                    }
                }

                // Runs after all properties are read, so a "character_maximum_length" is discarded
                // for non-String columns wherever it appeared among the keys.
                if (fieldMetaData.DataType != MyCloudDataFieldDataType.String)
                {
                    fieldMetaData.MaxSize = null;
                }

                // Adds directly to the collection, bypassing AddField's name check, so duplicate
                // column names are both kept.
                tableMetaData.Fields.Add(fieldMetaData);
            }

            return tableMetaData;
        }

        /// <summary>
        /// Keys are matched case-sensitively. A missing key leaves an empty string, while a present
        /// but blank value becomes null through GetString: {"datavalue":"1"} gives ("1",""), and
        /// {"datavalue":" "} gives (null,"").
        /// </summary>
        private MyCloudDataMetaDataTypedValueCollection GetTypedValues(object value)
        {
            var list = new MyCloudDataMetaDataTypedValueCollection();
              
            var arrayList = (ArrayList)value;

            foreach (Dictionary<string, object> item in arrayList)
            {
                string dataValue = "";
                string displayValue = "";

                foreach (var prop in item)
                {
                    if (prop.Key == "datavalue")
                    {
                        dataValue = GetString(prop.Value);
                    }
                    if (prop.Key == "displayvalue")
                    {
                        displayValue = GetString(prop.Value);
                    }
                }

                var tv = new MyCloudDataMetaDataTypedValue(dataValue, displayValue);

                list.Add(tv);

            }
            return list;
        }

        /// <summary>
        /// Only strings are parsed; any other object, even a DateTime, returns null. Parsing is
        /// invariant and keeps the Kind given by Z or an offset.
        /// </summary>
        private static DateTime? GetDate(object fieldObjectValue)
        {
            DateTime result;
            var fieldValue = fieldObjectValue as string;
            if (!string.IsNullOrWhiteSpace(fieldValue) && DateTime.TryParse(fieldObjectValue.ToString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result))
            {
                return result;
            }
            return null;
        }

        /// <summary>
        /// Non-string values such as numbers or bools return null, as do empty and whitespace
        /// strings.
        /// </summary>
        private static string GetString(object fieldObjectValue)
        {
            var fieldValue = fieldObjectValue as string;
            if (string.IsNullOrWhiteSpace(fieldValue))
            {
                return null;
            }

            return fieldValue;
        }

        /// <summary>
        /// A boxed int is returned directly, and strings are parsed with the current culture; other
        /// types return null, so "42" gives 42, while a boxed long 42 or a blank string gives null.
        /// </summary>
        private static int? GetInteger(object fieldObjectValue)
        {
            var fieldValueInt = fieldObjectValue as int?;
            if (fieldValueInt.HasValue)
            {
                return fieldValueInt;
            }

            int parseResult;
            var fieldValue = fieldObjectValue as string;
            if (!string.IsNullOrWhiteSpace(fieldValue) && int.TryParse(fieldObjectValue.ToString(), out parseResult))
            {
                return parseResult;
            }
            return null;
        }

        /// <summary>
        /// Unlike the other helpers, this calls ToString on non-null values; a null input returns null.
        /// Parsing uses the current culture.
        /// </summary>
        private static float? GetFloat(object fieldObjectValue)
        {
            if (fieldObjectValue == null)
            {
                return null;
            }

            // Only a boxed float matches here; a boxed int or double falls through to the string
            // parse, so int 3 becomes "3" and then 3f.
            var fieldValueFloat = fieldObjectValue as float?;
            if (fieldValueFloat.HasValue)
            {
                return fieldValueFloat;
            }

            float parseResult;
            var fieldValue = fieldObjectValue.ToString();
            if (!string.IsNullOrWhiteSpace(fieldValue) && float.TryParse(fieldObjectValue.ToString(), out parseResult))
            {
                return parseResult;
            }
            return null;
        }

        /// <summary>
        /// Scans the enum values for one whose name matches case-insensitively, as in "datetime"
        /// giving DateTime; a blank or unmatched string throws.
        /// </summary>
        private static MyCloudDataFieldDataType GetDataType(object fieldObjectValue)
        {
            var value = fieldObjectValue as string;
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new ArgumentOutOfRangeException("fieldObjectValue");
            }

            var dataTypes = ((MyCloudDataFieldDataType[])Enum.GetValues(typeof(MyCloudDataFieldDataType))).ToList();
            if (dataTypes.Any(type => type.HasStringValue(value)))
            {
                return dataTypes.First(type => type.HasStringValue(value));
            }
            throw new ArgumentOutOfRangeException("fieldObjectValue");
        }

        /// <summary>
        /// Returns a bool unchanged, parses "true"/"false" in any case, then accepts YES and NO
        /// ignoring case. Anything else, including numbers such as 1, returns null.
        /// </summary>
        private static bool? GetBoolean(object fieldObjectValue)
        {
            if (fieldObjectValue == null)
            {
                return null;
            }

            var fieldValueBool = fieldObjectValue as bool?;
            if (fieldValueBool.HasValue)
            {
                return fieldValueBool;
            }

            var fieldValue = fieldObjectValue as string;
            if (!string.IsNullOrWhiteSpace(fieldValue))
            {
                bool parseResult;
                if (bool.TryParse(fieldObjectValue.ToString(), out parseResult))
                {
                    return parseResult;
                }

                if (string.Equals(fieldValue, "NO", StringComparison.OrdinalIgnoreCase))
                {
                    return false;
                }

                if (string.Equals(fieldValue, "YES", StringComparison.OrdinalIgnoreCase))
                {
                    return true;
                }
            }

            return null;
        }
    }
}
