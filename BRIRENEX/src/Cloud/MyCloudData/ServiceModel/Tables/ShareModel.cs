/*
 * Data contract for a table share, holding a table id, an email and a permissions string. A
 * TableId of 0 and a null Permissions are left out when serialized, while Email is written even
 * when null.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables
{
	[DataContract]
	[Serializable]
	public class ShareModel
	{
		[DataMember(Name="tableid", EmitDefaultValue=false, IsRequired=false)]
		public int TableId { get; set; }
		
		[DataMember(Name = "email", IsRequired = false)]
		public string Email { get; set; }

		[DataMember(Name = "permissions", EmitDefaultValue=false, IsRequired=false)]
		public string Permissions { get; set; }
	}
}
