/*
 * Data contract for a table record: its id, name, permissions string, owner id and ownership flag,
 * all optional on input.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables
{
	[DataContract]
	[Serializable]
	public class TableModel
	{
		/// <summary>
		/// EmitDefaultValue false drops a TableId of 0 and any null optional member from the
		/// output. For example, a model holding only id 5 and a name serializes just "tableid" and
		/// "tablename".
		/// </summary>
		[DataMember(Name="tableid", EmitDefaultValue=false, IsRequired=false)]
		public int TableId { get; set; }

		[DataMember(Name = "tablename", IsRequired = false)]
		public string TableName { get; set; }

		[DataMember(Name = "permissions", EmitDefaultValue=false, IsRequired=false)]
		public string Permissions { get; set; }

		[DataMember(Name = "ownerid", EmitDefaultValue=false, IsRequired=false)]
		public int? OwnerId { get; set; }

		[DataMember(Name = "isowner", EmitDefaultValue=false, IsRequired=false)]
		public bool? IsOwner { get; set; }
	}
}
