/*
 * Data contract for a user record: company, email, first and last name, numeric id, a permissions
 * string and a status string, all optional.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.MyCloudData.ServiceModel.Users
{
	[DataContract]
	[Serializable]
	public class UserModel
	{
		[DataMember(Name = "company", IsRequired = false)]
		public string Company { get; set; }

		[DataMember(Name = "email", IsRequired = false)]
		public string Email { get; set; }

		[DataMember(Name = "firstname", IsRequired = false)]
		public string FirstName { get; set; }

		/// <summary>
		/// The serialized "name" member is read into LastName, not into a full name.
		/// </summary>
		[DataMember(Name = "name", IsRequired = false)]
		public string LastName { get; set; }

		[DataMember(Name = "id", IsRequired = false)]
		public int UserId { get; set; }

		[DataMember(Name = "permissions", IsRequired = false)]
		public string Permissions { get; set; }

		/// <summary>
		/// The "status" text is what MyCloudDataUser turns into a user type, for example "free",
		/// "subscription" or "admin".
		/// </summary>
		[DataMember(Name = "status", IsRequired = false)]
		public string UserType { get; set; }
	}
}
