/*
 * Data contract for a query request, written in the fixed member order set by Order: table id,
 * page size and index, a field string, filters, then sorting.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	public class EntityQueryModel
	{
		[DataMember(Name = "tableid", IsRequired = true, Order = 1)]
		public int TableId { get; set; }

		/// <summary>
		/// EmitDefaultValue false means a PageSize of 0 is left out of the output. PageIndex 0 is
		/// still written because its EmitDefaultValue is true.
		/// </summary>
		[DataMember(Name = "pagesize", EmitDefaultValue = false, Order = 2)]
		public int PageSize { get; set; }

		[DataMember(Name = "pageindex", EmitDefaultValue = true, Order = 3)]
		public int PageIndex { get; set; }

		[DataMember(Name = "fields", EmitDefaultValue = false, Order = 4)]
		public string Fields { get; set; }

		[DataMember(Name = "filters", EmitDefaultValue = false, Order = 5)]
		public List<EntityFilterModel> Filters { get; set; }

		[DataMember(Name = "sorting", EmitDefaultValue = false, Order = 6)]
		public List<EntitySortDirectionModel> Sorting { get; set; }
	}
}
