/*
 * Data contract naming a field and its sort order, both as strings. Both members are marked
 * required for deserialization.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	public class EntitySortDirectionModel
	{
		[DataMember(Name = "field", IsRequired = true)]
		public string FieldName { get; set; }

		[DataMember(Name = "sortorder", IsRequired = true)]
		public string SortOrder { get; set; }
	}
}
