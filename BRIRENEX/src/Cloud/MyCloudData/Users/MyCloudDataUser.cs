/*
 * Client-side user record built from the serialized UserModel by an explicit conversion. The
 * conversion turns the permissions string into a permission set and the status text into a user
 * type.
 */
using System;
using BRIRENEX.Cloud.MyCloudData.Shares;
using MyCloudDataUserModel = BRIRENEX.Cloud.MyCloudData.ServiceModel.Users.UserModel;

namespace BRIRENEX.Cloud.MyCloudData.Users
{
	public class MyCloudDataUser
	{
		public string Company { get; set; }

		public string Email { get; set; }

		public string FirstName { get; set; }

		public string LastName { get; set; }

		public int UserId { get; set; }

		public MyCloudDataTablePermissions Permissions { get; set; }

		public MyCloudDataUserType UserType { get; set; }

		public bool CanUseBlobFields
		{
			// Any type other than Free allows blob fields, and that includes UnKnown.
			get { return UserType != MyCloudDataUserType.Free; }
		}

		public static explicit operator MyCloudDataUser(MyCloudDataUserModel source)
		{
			return new MyCloudDataUser()
			{
				Company = source.Company,
				Email = source.Email,
				FirstName = source.FirstName,
				LastName = source.LastName,
				UserId = source.UserId,
				UserType = UserTypeFromString(source.UserType),
				Permissions = MyCloudDataTablePermissions.FromString(source.Permissions)
			};
		}

		private static MyCloudDataUserType UserTypeFromString(string source)
		{
			// Matching ignores case, so "Admin" gives Admin. Any other text gives UnKnown, and a
			// null status throws at ToLowerInvariant before the switch runs.
			switch (source.ToLowerInvariant())
			{
				case "free":
					return MyCloudDataUserType.Free;
				case "subscription":
					return MyCloudDataUserType.Subscription;
				case "admin":
					return MyCloudDataUserType.Admin;
				default:
					return MyCloudDataUserType.UnKnown;
			}
		}
	}
}
