/*
 * Data contract carrying a table id, field name, data type and length. All four are serialized as
 * strings under lowercase member names.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.MetaData
{
	[DataContract]
	[Serializable]
	internal class NewFieldMetaDataModel
	{
		[DataMember(Name = "tableid")]
		public string TableId { get; set; }

		[DataMember(Name = "fieldname")]
		public string FieldName { get; set; }

		[DataMember(Name = "datatype")]
		public string DataType { get; set; }

		[DataMember(Name = "length")]
		public string Length { get; set; }
	}
}
