/*
 * Data contract for a blob field: the "url" member lands in Identifier and "hasdata" lands in
 * HasData.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Fields
{
	[DataContract]
	[Serializable]
	internal class BlobFieldValue
	{
		[DataMember(Name = "url")]
		public string Identifier { get; set; }

		[DataMember(Name = "hasdata")]
		public bool HasData { get; set; }
	}
}
