/*
 * Data contract that maps the serialized "access_token" member to AccessToken.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData
{
	[DataContract]
	[Serializable]
	public sealed class MyCloudDataOAuthToken
	{
		[DataMember(Name = "access_token")]
		public string AccessToken { get; set; }
	}
}
