/*
 * Data contract pairing a table id, as a string, with a new name serialized under "newname".
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables
{
	[DataContract]
	[Serializable]
	internal class UpdateTableModel
	{
		[DataMember(Name = "tableid", IsRequired = false)]
		public string TableId { get; set; }

		[DataMember(Name = "newname", IsRequired = false)]
		public string TableName { get; set; }
	}
}
