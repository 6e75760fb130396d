/*
 * Carries the source and target database file paths for an upgrade.
 */
namespace Fenvalix.Common {
	public class UpgradeRequiredMessage {
		public string FromDBFilePath {
			get; set;
		}

		public string ToDBFilePath {
			get; set;
		}
	}
}
