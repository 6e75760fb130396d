/*
 * And is zero and the default; None sits last with value two.
 */
namespace BRIRENEX.Cloud.MyCloudData.Entities.Enumerations
{
	public enum LogicalOperator
	{
		And,
		Or,
        None
	}
}
