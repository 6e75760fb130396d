/*
 * Holds the string keys of field metadata entries and the database type names, as const members of
 * two nested structs that carry no data and only group the names.
 */
namespace BRIRENEX.Cloud.MyCloudData.MetaData.Constants
{
    public struct MyCloudDataMetaDataConstants
    {
        public struct KeyNames
        {
            /// <summary>
            /// The first four keys are snake_case column-style names; every key from LabelText on
            /// starts with field and has no separator.
            /// </summary>
            public const string ColumnName = "column_name";
            public const string Nullable = "is_nullable";
            
            public const string DataType = "data_type";
            public const string MaxLength = "character_maximum_length";

            public const string LabelText = "fieldlabel";
            public const string DefaultValue = "fielddefaultvalue";
            public const string Width = "fieldwidth";
            public const string Order = "fieldorder";
            public const string Mask = "fieldmask";

            public const string Minimum = "fieldmin";
            public const string Maximum = "fieldmax";

            /// <summary>
            /// Date bounds have their own keys, apart from the numeric Minimum and Maximum.
            /// </summary>
            public const string MinimumDate = "fieldmindate";
            public const string MaximumDate = "fieldmaxdate";

            public const string Visible = "fieldvisible";
            public const string Enabled = "fieldenabled";
            public const string Required = "fieldrequired";
            public const string Description = "fielddescription";

            public const string LookupTable = "fieldlookuptable";
            public const string LookupField = "fieldlookupfield";
            public const string LookupKeyField = "fieldlookupkeyfield";

            public const string TypedField = "fieldtypedfield";
            public const string TypedValues = "fieldtypedvalues";
        }

        public struct DataTypes
        {
            /// <summary>
            /// These are SQL Server type names; BigInt and Integer both appear here, whereas
            /// MyCloudDataFieldDataType has only Integer.
            /// </summary>
            public const string BigInt = "bigint";
            public const string Integer = "int";
            public const string Float = "float";
            public const string String = "nvarchar";
            public const string Boolean = "bit";
            public const string Datetime = "datetime";
            public const string Date = "date";
            public const string Time = "time";
            public const string Binary = "varbinary";
        }
    }
}
