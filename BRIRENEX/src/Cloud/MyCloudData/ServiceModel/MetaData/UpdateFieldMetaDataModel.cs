/*
 * Data contract carrying a table id, an old and a new field name, a data type and a length, all
 * serialized as strings.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.MetaData
{
	[DataContract]
	[Serializable]
	internal class UpdateFieldMetaDataModel
	{
		[DataMember(Name = "tableid")]
		public string TableId { get; set; }

		[DataMember(Name = "oldname")]
		public string OldName { get; set; }

		[DataMember(Name = "newname")]
		public string NewName { get; set; }

		[DataMember(Name = "datatype")]
		public string Datatype { get; set; }

		[DataMember(Name = "length")]
		public string Length { get; set; }
	}
}
