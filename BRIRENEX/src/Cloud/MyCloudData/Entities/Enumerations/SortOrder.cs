/*
 * Two sort directions, with Ascending at zero as the default value.
 */
namespace BRIRENEX.Cloud.MyCloudData.Entities.Enumerations
{
	public enum SortOrder
	{
		Ascending,
		Descending
	}
}
