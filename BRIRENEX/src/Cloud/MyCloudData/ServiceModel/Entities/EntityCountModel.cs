/*
 * Data contract that reads a single integer "count" member into Count.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	internal class EntityCountModel
	{
		[DataMember(Name = "count")]
		public int Count { get; set; }
	}
}
