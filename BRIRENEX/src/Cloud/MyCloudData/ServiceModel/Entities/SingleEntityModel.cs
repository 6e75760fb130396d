/*
 * Data contract pairing a table id, held as a string, with a map from field names to string
 * values. Both members are marked required.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	internal class SingleEntityModel
	{
		[DataMember(Name = "tableid", IsRequired = true)]
		public string TableId { get; set; }

		[DataMember(Name = "fields", IsRequired = true)]
		public Dictionary<string, string> Fields { get; set; }
	}
}
