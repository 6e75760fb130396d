/*
 * Process-wide settings kept in static fields, so every caller shares one set of values without
 * needing an instance. The defaults are not beta, no startup update check, zoom 1.0, an empty SMTP
 * password and a fixed data folder name. Nothing here loads or persists them.
 */
namespace Fenvalix.Common
{
    public class FenvalixGlobal
    {
        private static bool isBeta = false;
        private static bool updateCheckAtStartup = false;
        private static string appDatafolder = "Contoso Heritage Software";
        private static double zoomScale = 1.0;
        private static string smtpPassword = string.Empty;
        public static bool IsBeta { get => isBeta; set => isBeta = value; }
        public static string AppDataFolder { get => appDatafolder; set => appDatafolder = value; }
        public static bool UpdateCheckAtStartup { get => updateCheckAtStartup; set => updateCheckAtStartup = value; }
        public static double ZoomScale { get => zoomScale; set => zoomScale = value; }
        public static string SmtpPassword { get => smtpPassword; set => smtpPassword = value; }
    }

}
