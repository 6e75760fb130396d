/*
 * Eight field data types, from Integer at zero through Binary at seven.
 */
namespace BRIRENEX.Cloud.MyCloudData.FieldValues
{
	public enum MyCloudDataFieldDataType
	{
		Integer,
		Float,
		String,
		Boolean,
		DateTime,
        Date,
        Time,
        Binary
	}
}
