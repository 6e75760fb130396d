/*
 * Extends SingleEntityModel with a required "idlist" of entity ids, sent alongside the table id
 * and field values.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	internal class UpdateMultipleEntitiesModel : SingleEntityModel
	{
		[DataMember(Name = "idlist", IsRequired = true)]
		public IEnumerable<long> EntityIds { get; set; }
	}
}
