/*
 * Lists eleven comparison kinds, with Equal at zero as the default value.
 */
namespace BRIRENEX.Cloud.MyCloudData.Entities.Enumerations
{
	public enum ComparisonOperator
	{
		Equal,
		NotEqual,
		Like,
		Greater,
		GreaterOrEqual,
		Less,
		LessOrEqual,
		StartsWith,
		EndsWith,
		Null,
        NotNull
	}
}
