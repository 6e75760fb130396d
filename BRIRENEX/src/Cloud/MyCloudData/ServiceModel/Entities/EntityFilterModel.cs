/*
 * Data contract for one query filter, with a field name, a comparison operator, a value and a
 * logical operator. All four are strings, serialized as field, operator, value and logical.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	public class EntityFilterModel
	{
		[DataMember(Name = "field")]
		public string FieldName { get; set; }

		[DataMember(Name = "operator")]
		public string ComparisonOperator { get; set; }

		[DataMember(Name = "value")]
		public string Value { get; set; }

		[DataMember(Name = "logical")]
		public string LogicalOperator { get; set; }
	}
}
