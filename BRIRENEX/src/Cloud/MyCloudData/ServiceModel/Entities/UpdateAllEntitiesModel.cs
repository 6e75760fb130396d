/*
 * Adds no members, so it serializes exactly like SingleEntityModel.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Entities
{
	[DataContract]
	[Serializable]
	internal class UpdateAllEntitiesModel : SingleEntityModel
	{
	}
}
