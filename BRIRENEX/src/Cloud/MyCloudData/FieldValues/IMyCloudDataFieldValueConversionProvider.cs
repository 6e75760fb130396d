/*
 * Converts field values both ways; parsing receives the field's full metadata, while formatting
 * receives only its data type.
 */
using BRIRENEX.Cloud.MyCloudData.MetaData;

namespace BRIRENEX.Cloud.MyCloudData.FieldValues
{
    internal interface IMyCloudDataFieldValueConversionProvider
    {
        object FromString(MyCloudDataFieldMetaData metaData, object value);

        string ToString(MyCloudDataFieldDataType dataType, object value);
	}
}
