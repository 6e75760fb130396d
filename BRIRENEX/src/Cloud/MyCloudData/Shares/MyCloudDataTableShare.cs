/*
 * Pairs an email with a permission set for one table share. It converts explicitly to and from
 * ShareModel, going through the permissions letter string.
 */
using BRIRENEX.Cloud.MyCloudData.ServiceModel.Tables;

namespace BRIRENEX.Cloud.MyCloudData.Shares
{
	public class MyCloudDataTableShare
	{
		public MyCloudDataTableShare(string email, MyCloudDataTablePermissions permissions)
		{
			Email = email;
			Permissions = permissions;
		}

		public string Email { get; private set; }

		public MyCloudDataTablePermissions Permissions { get; set; }

		public static explicit operator MyCloudDataTableShare(ShareModel source)
		{
			return new MyCloudDataTableShare(source.Email, MyCloudDataTablePermissions.FromString(source.Permissions));
		}

		public static explicit operator ShareModel(MyCloudDataTableShare source)
		{
			// TableId is not set here, so it stays 0 and is omitted when the ShareModel is
			// serialized.
			return new ShareModel()
			{
				Email = source.Email,
				Permissions = source.Permissions.ToString()
			};
		}
	}
}
