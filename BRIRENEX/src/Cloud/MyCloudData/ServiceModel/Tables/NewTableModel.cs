/*
 * Data contract with one optional string member, "tablename", mapped to TableName.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables
{
	[DataContract]
	[Serializable]
	internal class NewTableModel
	{
		[DataMember(Name = "tablename", IsRequired = false)]
		public string TableName { get; set; }
	}
}
