/*
 * Maps one calendar from the service's JSON onto a data-contract class; the permissions text is
 * read into a protected member, and ReadOnly turns it into a flag.
 */
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.LiveCalendar {
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class Calendar {
		#region Properties

		#region Property Id

		[System.Runtime.Serialization.DataMember(Name = "id")]
		public string Id { get; set; }

		#endregion

		#region Property Name

		[System.Runtime.Serialization.DataMember(Name = "name")]
		public string Name { get; set; }

		#endregion

		#region Property Description

		[System.Runtime.Serialization.DataMember(Name = "description")]
		public string Description { get; set; }

		#endregion

		#region Property ReadOnly

		[DataMember(Name = "permissions")]
		protected string _readonly { get; set; }
		public bool ReadOnly {
			get {
				// Only "owner", "co_owner" and "read_write" give false; any other value, including
				// null when permissions is absent, makes the calendar read-only.
				return _readonly == "owner" || _readonly == "co_owner" || _readonly == "read_write" ? false:true;
			}
		}
		#endregion

		#endregion
	}
}
