/*
 * Maps each field data type to the one CLR type its values must have, and to the lowercase type
 * name used in column metadata. IsCompatibleWith and GetStringValue are parallel switches over the
 * same eight enum cases, and both throw ArgumentOutOfRangeException for any other value.
 * HasStringValue builds on GetStringValue, and the metadata serializer uses it to turn a
 * "data_type" string back into an enum value.
 */
namespace BRIRENEX.Cloud.MyCloudData.FieldValues
{
    using System;
    using BRIRENEX.Cloud.MyCloudData.Blobs;

    public static class DataTypeExtension
    {
        /// <summary>
        /// Compares types exactly, so a nullable or wider type is rejected: typeof(long) or
        /// typeof(int?) against Integer breaks out of the switch and returns false.
        /// </summary>
        public static bool IsCompatibleWith(this Type targetType, MyCloudDataFieldDataType myCloudDataFieldDataType)
        {
            switch (myCloudDataFieldDataType)
            {
                case MyCloudDataFieldDataType.Integer:
                    if (targetType == typeof(int))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.Float:
                    if (targetType == typeof(float))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.String:
                    if (targetType == typeof(string))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.Boolean:
                    if (targetType == typeof(bool))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.DateTime:
                    if (targetType == typeof(DateTime))
                    {
                        return true;
                    }
                    break;
                // Date and DateTime both expect DateTime, while Time expects TimeSpan, which
                // matches the TimeOfDay value that FromString produces for Time.
                case MyCloudDataFieldDataType.Date:
                    if (targetType == typeof(DateTime))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.Time:
                    if (targetType == typeof(TimeSpan))
                    {
                        return true;
                    }
                    break;
                case MyCloudDataFieldDataType.Binary:
                    if (targetType == typeof(MyCloudDataBlob))
                    {
                        return true;
                    }
                    break;

                default:
                    throw new ArgumentOutOfRangeException("myCloudDataFieldDataType", myCloudDataFieldDataType, null);

            }
            return false;
        }

        /// <summary>
        /// The metadata serializer picks a data type by searching enum values with HasStringValue,
        /// so each name here must stay unique, or the first matching enum value would win.
        /// </summary>
        public static string GetStringValue(this MyCloudDataFieldDataType myCloudDataFieldDataType)
        {
            switch (myCloudDataFieldDataType)
            {
            case MyCloudDataFieldDataType.Integer:
                return "int";
            case MyCloudDataFieldDataType.Float:
                return "float";
            case MyCloudDataFieldDataType.String:
                return "nvarchar";
            case MyCloudDataFieldDataType.Boolean:
                return "bit";
            case MyCloudDataFieldDataType.DateTime:
                return "datetime";
            case MyCloudDataFieldDataType.Date:
                return "date";
            case MyCloudDataFieldDataType.Time:
                return "time";
            case MyCloudDataFieldDataType.Binary:
                return "varbinary";

            default:
                    throw new ArgumentOutOfRangeException("myCloudDataFieldDataType", myCloudDataFieldDataType, null);

            }
        }

        /// <summary>
        /// Compares ordinally and ignores case, so "NVARCHAR" matches String; a null value never
        /// matches because GetStringValue never returns null.
        /// </summary>
        public static bool HasStringValue(this MyCloudDataFieldDataType myCloudDataFieldDataType, string value)
        {
            return string.Equals(myCloudDataFieldDataType.GetStringValue(), value, StringComparison.OrdinalIgnoreCase);
        }
    }
}
