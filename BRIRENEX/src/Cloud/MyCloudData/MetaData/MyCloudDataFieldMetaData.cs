/*
 * Holds one column's definition: the table and name that identify it, its storage type and size,
 * and optional display and validation settings that stay null unless metadata supplies them.
 * OriginalFieldName is fixed at construction while FieldName can be changed, so
 * MyCloudDataTableMetaData.Save matches fields on OriginalFieldName to tell an update of an
 * existing field from an add or a delete.
 */
using System;
using BRIRENEX.Cloud.MyCloudData.FieldValues;

namespace BRIRENEX.Cloud.MyCloudData.MetaData
{
        /// <summary>
        /// The meta data definition of a MyCloudDataField.
        /// </summary>
        public class MyCloudDataFieldMetaData
        {
            /// <summary>
            /// Used by the metadata parser, which then sets DataType and the rest from JSON;
            /// TypedValues starts empty, so callers can add to it without a null check.
            /// </summary>
            internal MyCloudDataFieldMetaData(int tableId, string fieldName)
            {
                TableId = tableId;
                FieldName = fieldName;
                OriginalFieldName = fieldName;
                TypedValues = new MyCloudDataMetaDataTypedValueCollection();
            }

            /// <summary>
            /// Chains to the two-argument constructor, so TypedValues and OriginalFieldName are set
            /// before DataType and MaxSize.
            /// </summary>
            internal MyCloudDataFieldMetaData(int tableId, string fieldName, MyCloudDataFieldDataType dataType, int? size)
                : this(tableId, fieldName)
            {
                DataType = dataType;
                MaxSize = size;
            }

            public int TableId { get; private set; }
            public string FieldName { get; set; }
            /// <summary>
            /// Private setter: it keeps the constructor's name even after FieldName is renamed.
            /// </summary>
            public string OriginalFieldName { get; private set; }
            public MyCloudDataFieldDataType DataType { get; set; }
           
            public bool IsNullable { get; internal set; }
            /// <summary>
            /// The metadata parser clears this to null for every non-String data type.
            /// </summary>
            public int? MaxSize { get; set; }

        
            public string LabelText { get; set; }
            public string DefaultValue { get; set; }
            public int? Width { get; set; }
            public int? Order { get; set; }
            public string Mask { get; set; }
            public float? Minimum { get; set; }
            public float? Maximum { get; set; }
            public DateTime? MinimumDate { get; set; }
            public DateTime? MaximumDate { get; set; }
            public bool? IsVisible { get; set; }
            public bool? IsEnabled { get; set; }
            public bool? IsRequired { get; set; }
            public string Description { get; set; }
            public long? LookupTable { get; set; }
            public string LookupField { get; set; }
            public string LookupKeyField { get; set; }

            public MyCloudDataMetaDataTypedValueCollection TypedValues { get; set; }

            /// <summary>
            /// Only set when "fieldtypedfield" holds an integer; otherwise it stays null.
            /// </summary>
            public TypedFieldTypes? TypedFieldType { get; set; }   



        }
}
