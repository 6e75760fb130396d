/*
 * Holds two process-wide settings in static fields; the path stays null and the OAuth file name
 * stays OAuth.cfg until a caller assigns them.
 */
namespace BRIRENEX.Common
{
    public static class Settings
    {
        #region " Properties "

        private static string _settingsPath;
        public static string SettingsPath
        {
            get { return Settings._settingsPath; }
            set { Settings._settingsPath = value; }
        }

        public static string DefaultOAuthFileName
        {
            get { return Settings._defaultOAuthFileName; }
            set { Settings._defaultOAuthFileName = value; }
        }
        private static string _defaultOAuthFileName = "OAuth.cfg";

        #endregion
    }
}
