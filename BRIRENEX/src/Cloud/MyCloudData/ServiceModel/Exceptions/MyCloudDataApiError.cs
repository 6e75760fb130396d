/*
 * Data contract that reads a serialized "error" member into Message.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Exceptions
{
	[DataContract]
	[Serializable]
	public class MyCloudDataApiError
	{
		[DataMember(Name = "error")]
		public string Message { get; set; }
	}
}
