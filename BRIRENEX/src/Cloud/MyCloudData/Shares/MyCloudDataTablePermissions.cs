/*
 * Read-only list of Permission values that converts to and from a letter string such as "CRUD".
 * FromString builds the list from the letters C, R, U and D. ToString writes the uppercased first
 * character of each distinct item's text.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;

namespace BRIRENEX.Cloud.MyCloudData.Shares
{
	public class MyCloudDataTablePermissions : ReadOnlyCollection<Permission>
	{
		/// <summary>
		/// The constructor is private, so instances come only from FromString and the static
		/// presets below.
		/// </summary>
		private MyCloudDataTablePermissions(IList<Permission> permissions)
			: base(permissions)
		{
		}

		public override string ToString()
		{
			StringBuilder result = new StringBuilder();
			foreach (Permission p in this.Items.Distinct())
			{
				// Duplicates are skipped by Distinct, so each permission contributes at most one
				// letter.
				result.Append(p.ToString().ToUpperInvariant().First());
			}

			return result.ToString();
		}

		public static MyCloudDataTablePermissions FromString(string input)
		{
			List<Permission> permissions = new List<Permission>();

			// Letters match case-insensitively anywhere in the input, and other characters are
			// ignored. For example, "rc" yields Create then Read, because the output order is
			// always C, R, U, D. A null input throws at ToUpperInvariant.
			if (input.ToUpperInvariant().Contains("C"))
				permissions.Add(Permission.Create);
			if (input.ToUpperInvariant().Contains("R"))
				permissions.Add(Permission.Read);
			if (input.ToUpperInvariant().Contains("U"))
				permissions.Add(Permission.Update);
			if (input.ToUpperInvariant().Contains("D"))
				permissions.Add(Permission.Delete);

			return new MyCloudDataTablePermissions(new ReadOnlyCollection<Permission>(permissions));
		}

		/// <summary>
		/// Each preset builds a fresh instance on every read. None comes from an empty string and
		/// so holds no permissions.
		/// </summary>
		public static MyCloudDataTablePermissions ReadOnly
		{
			get { return MyCloudDataTablePermissions.FromString("R"); }
		}

		public static MyCloudDataTablePermissions ReadWrite
		{
			get { return MyCloudDataTablePermissions.FromString("CRUD"); }
		}

		public static MyCloudDataTablePermissions None
		{
			get { return MyCloudDataTablePermissions.FromString(""); }
		}
	}
}
