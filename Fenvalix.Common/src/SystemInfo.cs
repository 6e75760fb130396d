/*
 * Static helpers that report on the machine and process (connectivity, OS bitness, runtime and
 * memory figures, executable version and folder) and that build the application's folder paths.
 * The three Fenvalix*Data methods join a special-folder root, a middle folder and a product folder
 * chosen by the beta flag, and end the path with a backslash. When that folder is missing they
 * either create it or return an empty string. DefaultFenvalixDocsPath picks the data root and
 * prefers a folder named in the pointer file that GetInstalledDataFolder reads. The media and
 * backup methods append their subfolder to that result, so their fallback rules stack on the docs
 * path's rules. Other helpers list cloud-sync and user library folders, convert an element's
 * screen position to device-independent units and read the long-path registry setting.
 */
using DevExpress.Mvvm;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media;
using Microsoft.Win32;

using Newtonsoft.Json.Linq;

namespace Fenvalix.Common
{
    // Helper methods for accessing the system hardware and os info.
    public static class SystemInfo
    {
        /// <summary>
        /// Name of a text file kept in the FenvalixProgDataPath folder; GetInstalledDataFolder
        /// treats its first line as the location of the data folder.
        /// </summary>
        private const string INSTALLED_DATA_FOLDER = "DataFolder.txt";

        [DllImport("wininet.dll")]
        private static extern bool InternetGetConnectedState(out int description, int reservedValue);

        public static bool IsInternetAvailable()
        {
            int connectionDescription;

            // The connection-type flags written to connectionDescription are discarded, and the
            // reserved argument is passed as 0, so the result is only the API's yes or no.
            return InternetGetConnectedState(out connectionDescription, 0);
        }

        public static string OSInfo()
        {
            OperatingSystem os = Environment.OSVersion;

            // The bitness is that of the operating system, not of the running process, so a 32 bit
            // process on 64 bit Windows still reports "(64 bit)".
            if (Environment.Is64BitOperatingSystem == true)
            {
                return string.Format("{0}  (64 bit)", os.VersionString);
            }
            else
            {
                return string.Format("{0}  (32 bit)", os.VersionString);
            }
        }

        public static string CLRVersion()
        {
            return Environment.Version.ToString();
        }

        public static string GetMappedPhysicalMem()
        {
            // Dividing by 8 and then by 128 divides by 1024, giving KB; with the next step,
            // 268,435,456 bytes becomes 33,554,432, then 262,144 KB, then 256 MB. Integer division
            // truncates at each step, so a working set under 1 MB reports "0".
            long lSize = Environment.WorkingSet / 8 / 128;
            string str;

            lSize = lSize / 1024; //Convert kb to MB
            str = lSize.ToString();

            return str;
        }

        public static string GetPeakMemory()
        {
            Process p = Process.GetCurrentProcess();
            // Same bytes-to-MB chain as GetMappedPhysicalMem, but applied to the process's peak
            // virtual memory instead of its current working set, so the two figures measure
            // different things.
            long lSize = p.PeakVirtualMemorySize64 / 8 / 128;
            string str;

            lSize = lSize / 1024; //Convert kb to MB
            str = lSize.ToString();

            return str;
        }

        public static string ApplicationVersion()
        {
            var appObj = Process.GetCurrentProcess();

            // ProductVersion comes from the executable's version resource, not from the assembly
            // version; ApplicationVersionInfo returns the whole record when other fields are
            // needed.
            return appObj.MainModule.FileVersionInfo.ProductVersion;
        }

        public static FileVersionInfo ApplicationVersionInfo()
        {
            var appObj = Process.GetCurrentProcess();

            return appObj.MainModule.FileVersionInfo;
        }

        /// <summary>
        /// Returns an empty string when there is no managed entry assembly. ClearFenvalixUserConfig
        /// matches folder names against this product name.
        /// </summary>
        public static string ApplicationName()
        {
            string programName = "";
            // GetEntryAssembly is null when the process was started from unmanaged code, and that
            // case yields the empty-string result.
            Assembly entryAssembly = Assembly.GetEntryAssembly();
            if (entryAssembly != null)
            {
                programName = Attribute.GetCustomAttributes(entryAssembly, typeof(AssemblyProductAttribute)).OfType<AssemblyProductAttribute>().FirstOrDefault().Product;
            }
            return programName;
        }

        public static string ApplicationFolder()
        {
            // Folder of the main executable, returned without a trailing separator, unlike the
            // Fenvalix*Data paths.
            return Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName);
        }

        public static bool OSIs64bit()
        {
            return Environment.Is64BitOperatingSystem;
        }

        public static string FenvalixProgDataPath(bool createpath = true)
        {
            // Beta and release builds get separate folders ("Fenvalix 5 Beta\" and "Fenvalix 5\").
            // The trailing backslash lets callers append a file name directly, as
            // GetInstalledDataFolder does.
            string clzFolder = "Fenvalix 5";

            if (FenvalixGlobal.IsBeta)
            {
                clzFolder += " Beta\\";
            }
            else
            {
                clzFolder += "\\";
            }

            // Machine-wide root shared by all users, followed by the folder named in
            // FenvalixGlobal.AppDataFolder and then the product folder.
            string clzPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                            + "\\" + FenvalixGlobal.AppDataFolder + "\\" + clzFolder;

            if (Directory.Exists(clzPath) == false)
            {
                if (createpath)
                {
                    Directory.CreateDirectory(clzPath);
                }
                else
                {
                    // With createpath false, a missing folder gives "" rather than a path that
                    // doesn't exist, so callers test for emptiness.
                    clzPath = "";
                }
            }

            return clzPath;
        }

        /// <summary>
        /// Per-user folder under the local application data root. It has the same beta suffix,
        /// trailing separator and empty-on-missing rule as FenvalixProgDataPath.
        /// </summary>
        public static string FenvalixRoamingAppData(bool createpath = true)
        {
            string clzFolder = "Fenvalix 5";

            if (FenvalixGlobal.IsBeta)
            {
                clzFolder += " Beta\\";
            }
            else
            {
                clzFolder += "\\";
            }

            // Unlike FenvalixProgDataPath, the middle segment here is a fixed vendor folder name,
            // not FenvalixGlobal.AppDataFolder.
            string clzPath =Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) 
                            + "\\Example_Vendor_Inc\\" + clzFolder;

            if (Directory.Exists(clzPath) == false)
            {
                if (createpath)
                {
                    Directory.CreateDirectory(clzPath);
                }
                else
                {
                    clzPath = "";
                }
            }

            return clzPath;
        }

        /// <summary>
        /// Per-user local folder with the same beta suffix, trailing separator and empty-on-missing
        /// rule as FenvalixProgDataPath.
        /// </summary>
        public static string FenvalixLocalAppData(bool createpath = true)
        {
            string clzFolder = "Fenvalix 5";

            if (FenvalixGlobal.IsBeta)
            {
                clzFolder += " Beta\\";
            }
            else
            {
                clzFolder += "\\";
            }

            string clzPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) 
                            + "\\Example_Vendor_Inc\\" + clzFolder;

            if (Directory.Exists(clzPath) == false)
            {
                if (createpath)
                {
                    Directory.CreateDirectory(clzPath);
                }
                else
                {
                    clzPath = "";
                }
            }

            return clzPath;
        }

        public static bool ClearFenvalixUserConfig()
        {
            // The older vendor folder name is tried first, and the newer name is used only when
            // the older folder is absent, so when both exist only the older one is cleared.
            string clzPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Example_Vendor\\";

            if (Directory.Exists(clzPath) == false)
            { //Try with updated company folder path.
                clzPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Example_Vendor_Inc\\";
            }

            try
            {
                bool bDirsDeleted = false;
                if (Directory.Exists(clzPath) == true)
                {
                    DirectoryInfo clzDir = new DirectoryInfo(clzPath);
                    foreach (DirectoryInfo clzSubDir in clzDir.GetDirectories())
                    {
                        // Any subfolder whose name begins with the product name matches, so
                        // several variants sharing that prefix are all cleared; an empty
                        // ApplicationName matches every subfolder.
                        if (clzSubDir.Name.StartsWith(ApplicationName()) == true)
                        {
                            // Only the level below each matched folder is cleared: the files
                            // directly inside each of those folders are deleted, and then the
                            // folder itself.
                            foreach (DirectoryInfo userConfigDir in clzSubDir.GetDirectories())
                            {
                                foreach (FileInfo userConfig in userConfigDir.GetFiles())
                                {
                                    File.Delete(userConfig.FullName);
                                    bDirsDeleted = true;
                                }

                                // DirectoryInfo.Delete without recursion throws if the folder
                                // still holds subfolders. That lands in the catch below and
                                // returns false, even when earlier folders were already removed.
                                userConfigDir.Delete();
                                bDirsDeleted = true;
                            }
                        }
                    }
                }

                // True once at least one file or folder was removed; false when nothing matched or
                // neither vendor folder exists.
                return bDirsDeleted;
            }
            catch (Exception ex)
            {
                LogUtil.Log("Attempt to clear user.config failed.", ELogPriority.Information);
                LogUtil.LogException(ex);
            }

            return false;
        }

        public static string GetInstalledDataFolder()
        {
            // Passing false means the program data folder is never created here; reading the
            // pointer file only ever deletes it, as below.
            string dataFolderPath = FenvalixProgDataPath(false) + INSTALLED_DATA_FOLDER;

            string installDataFolder = string.Empty;

            if (File.Exists(dataFolderPath))
            {
                ObservableCollection<string> lines = new ObservableCollection<string>(File.ReadAllLines(dataFolderPath).ToList());  
                if (lines != null && lines.Count() > 0)
                {
                    // Only the first line is used. Doubled backslashes, as in a path escaped for a
                    // string literal, are collapsed to single ones before trimming.
                    installDataFolder = lines[0].Replace("\\\\", "\\").Trim();

                    // A pointer to a folder that no longer exists counts as stale. The file is
                    // deleted so that later calls go straight to the default location.
                    if (!Directory.Exists(installDataFolder))
                    {
                        installDataFolder = string.Empty;
                        File.Delete(dataFolderPath);
                    }
                }
            }

            return installDataFolder;
        }

        public static string DefaultFenvalixDocsPath(bool createpath = false)
        {
            // Default data root under the user's Documents, with a separate folder for beta
            // builds. The leading backslash joins it to the Documents path, and the trailing one
            // lets callers append subfolders such as "Media\\".
            string clzPath = "\\Fenvalix Data\\";

            if (FenvalixGlobal.IsBeta)
            {
                clzPath = "\\Fenvalix Beta Data\\";
            }

            string myClzPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + clzPath;
            string installDataFolder = GetInstalledDataFolder();

            // A valid folder from the installed pointer file overrides the Documents default,
            // after TextUtils.FixDirectorySeparator normalizes it.
            if (!string.IsNullOrEmpty(installDataFolder))
            {
                TextUtils.FixDirectorySeparator(ref installDataFolder, true);

                myClzPath = installDataFolder;
            }

            // If the chosen root is missing and createpath is true, it is created together with
            // its Media subfolder. If creation throws, or createpath is false, the Documents
            // folder itself is returned, so this method never returns an empty string.
            if (Directory.Exists(myClzPath) == false)
            {
                if (createpath)
                {
                    try
                    {
                        LogUtil.Log(string.Format("Creating {0}", myClzPath), "Default Fenvalix Docs Path", ELogPriority.Warning);
                        Directory.CreateDirectory(myClzPath);
                        // The Media subfolder is created together with a new data root, so
                        // DefaultFenvalixMediaPath finds it.
                        Directory.CreateDirectory(myClzPath + "Media\\");
                    }
                    catch (Exception ex)
                    {
                        LogUtil.Log("Error attempting to create Fenvalix Data folder", ELogPriority.Error);
                        LogUtil.LogException(ex);
                        myClzPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                        TextUtils.FixDirectorySeparator(ref myClzPath, true);
                    }
                }
                else
                { //Return the user's Documents folder.
                    LogUtil.Log(string.Format("{0} does not exist", myClzPath), "Default Fenvalix Docs Path", ELogPriority.Warning);
                    myClzPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    TextUtils.FixDirectorySeparator(ref myClzPath, true);
                }
            }
            return myClzPath;
        }

        public static string DefaultFenvalixMediaPath(bool createpath = false)
        {
            // The docs path is resolved with the same createpath, so any fallback there changes
            // the base that "Media\\" is appended to.
            string mediaPath = DefaultFenvalixDocsPath(createpath) + "Media\\";

            LogUtil.Log(string.Format("Attempting to use {0} as default media path", mediaPath), 
                "Default Fenvalix Media Path", ELogPriority.Information);

            // Unlike the docs path, a missing media folder with createpath false gives "", not a
            // fallback. Only a failed creation falls back to Documents, and that result has no
            // Media segment.
            if (Directory.Exists(mediaPath) == false)
            {
                if (createpath)
                {
                    try
                    {
                        LogUtil.Log(string.Format("Creating {0}", mediaPath), "Default Fenvalix Media Path", 
                            ELogPriority.Information);
                        Directory.CreateDirectory(mediaPath);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.Log("Error attempting to create Fenvalix Data folder", ELogPriority.Error);
                        LogUtil.LogException(ex);
                        mediaPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                        TextUtils.FixDirectorySeparator(ref mediaPath, true);
                    }
                }
                else
                {
                    LogUtil.Log(string.Format("{0} does not exist", mediaPath), "Default Fenvalix Media Path", 
                        ELogPriority.Warning);
                    mediaPath = "";
                }
            }
            return mediaPath;
        }

        /// <summary>
        /// Follows the same rules as DefaultFenvalixMediaPath, for the BackupRepository subfolder.
        /// </summary>
        public static string DefaultFenvalixBackupPath(bool createpath = false)
        {
            // Same stacking as the media path: the docs root, itself possibly a fallback, plus
            // BackupRepository. This subfolder is not created along with a new data root, so it
            // only appears when this method runs with createpath true.
            string myBackupPath = DefaultFenvalixDocsPath(createpath) + "BackupRepository\\";

            LogUtil.Log(string.Format("Attempting to use {0} as default backup path",
                    myBackupPath), ELogPriority.Information);

            if (Directory.Exists(myBackupPath) == false)
            {
                if (createpath)
                {
                    try
                    {
                        LogUtil.Log(string.Format("Creating {0}", myBackupPath), "Default Fenvalix Backup Path", 
                            ELogPriority.Information);
                        Directory.CreateDirectory(myBackupPath);
                    }
                    catch (Exception ex)
                    {
                        LogUtil.Log("Error attempting to create Fenvalix Backup Folder", ELogPriority.Error);
                        LogUtil.LogException(ex);
                        myBackupPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                        TextUtils.FixDirectorySeparator(ref myBackupPath, true);
                    }
                }
                else
                {
                    LogUtil.Log(string.Format("{0} does not exist", myBackupPath), "Default Fenvalix Backup Path", 
                        ELogPriority.Warning);
                    myBackupPath = "";
                }
            }
            return myBackupPath;
        }

        public static string UserDocsPath()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        }

        public static string UserPicsPath()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
        }

        // Create an extension method to get an elements absolute location.
        public static Rect GetAbsolutePlacement(
            this FrameworkElement element, 
            double XOffset,
	        double YOffset,
	        bool relativeToScreen = false)
        {
            // Top-left corner of the element in physical screen pixels. PointToScreen needs the
            // element connected to a presentation source, that is, shown in a window.
            var absolutePos = element.PointToScreen(new Point(0, 0));
            var source = PresentationSource.FromVisual(element);
            // TransformToDevice.M11 is the horizontal device scale, so pixelsPerDip is the
            // effective DPI: at 150% scaling M11 is 1.5 and this gives 144. M22 gives the vertical
            // value separately.
            double pixelsPerDip = 96d * source.CompositionTarget.TransformToDevice.M11;

            double pixelsPerDipY = 96d 
                                * source.CompositionTarget.TransformToDevice.M22;

            if(relativeToScreen)
            {
                // Multiplying by 96 / pixelsPerDip turns pixels into device-independent units: at
                // 144 DPI, a screen X of 300 plus an XOffset of 30 gives 330 * 96 / 144 = 220. The
                // offsets are added before the conversion, so they are in physical pixels, while
                // ActualWidth and ActualHeight are already device-independent.
                return new Rect((absolutePos.X + XOffset)* 96d/ pixelsPerDip,
                                (absolutePos.Y + YOffset)* 96d / pixelsPerDipY,
                                element.ActualWidth,
                                element.ActualHeight);
            }
            else
            {
                // The position is first made relative to the main window's top-left corner on
                // screen and then converted the same way, which needs
                // Application.Current.MainWindow to be set and shown.
                var mainWindowPos = Application.Current.MainWindow.PointToScreen(new Point(0, 0));
                absolutePos = new Point(absolutePos.X - mainWindowPos.X, absolutePos.Y - mainWindowPos.Y);

                return new Rect((absolutePos.X + XOffset) * 96d / pixelsPerDip,
                                (absolutePos.Y + YOffset) * 96d / pixelsPerDipY,
                                element.ActualWidth,
                                element.ActualHeight);
            }
        }

        public static List<System.IO.DirectoryInfo> GetOneDriveDirectories(out bool DefPersonal)
        {

            List<System.IO.DirectoryInfo> results = new List<DirectoryInfo>();

            DefPersonal = true;

            // Variables are read in the order OneDrive, OneDriveConsumer, OneDriveCommercial, and
            // each one is added only when it is set and its folder exists.
            string envDir = System.Environment.GetEnvironmentVariable("OneDrive");

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if(specDir.Exists)
                {
                    results.Add(specDir);
                }
            }

            envDir = System.Environment.GetEnvironmentVariable("OneDriveConsumer");

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    // Duplicates are checked only against the first entry. A OneDriveConsumer path
                    // equal to that entry is skipped and sets DefPersonal to false; in every other
                    // case DefPersonal stays true.
                    if(results.Count > 0)
                    {
                        if(results[0].FullName != specDir.FullName)
                        {
                            results.Add(specDir);
                        }
                        else
                        {
                            DefPersonal = false;
                        }
                    }
                    else
                    {
                        results.Add(specDir);
                    }
                }
            }

            envDir = System.Environment.GetEnvironmentVariable("OneDriveCommercial");

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    if (results.Count > 0)
                    {
                        if (results[0].FullName != specDir.FullName)
                        {
                            results.Add(specDir);
                        }
                    }
                    else
                    {
                        results.Add(specDir);
                    }
                }
            }

            return results;
        }

        public static DirectoryInfo GetDropBoxDirectory()
        {
            System.IO.DirectoryInfo result = null;

            // info.json is looked for first under the roaming application data folder; the local
            // application data copy is tried only when the first file is absent.
            string filePath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Dropbox", "info.json");

            if (!System.IO.File.Exists(filePath))
            {
                filePath = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Dropbox", "info.json");
            }

            if (System.IO.File.Exists(filePath)) 
            {
                var myJsonString = File.ReadAllText(filePath);
                dynamic myJObject = JsonConvert.DeserializeObject(myJsonString);

                // Only the personal.path entry is read; any other entries in the file are ignored.
                string dropBoxPath = myJObject?.personal?.path;
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(dropBoxPath);

                if (specDir.Exists)
                {
                    result = specDir;
                }
            }

            // Null when neither info.json exists or when the folder it names doesn't exist.
            return result;
        }

        public static List<DirectoryInfo> GetSpecialDirs()
        {
            // Collects the Documents, Pictures, Videos and Music folders in that order and leaves
            // out any that are unset or missing, so the list holds zero to four entries.
            List<System.IO.DirectoryInfo> results = new List<DirectoryInfo>();

            string envDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    results.Add(specDir);
                }
            }

            envDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures);

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    results.Add(specDir);
                }
            }

            envDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyVideos);

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    results.Add(specDir);
                }
            }

            envDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyMusic);

            if (!string.IsNullOrEmpty(envDir))
            {
                System.IO.DirectoryInfo specDir = new System.IO.DirectoryInfo(envDir);

                if (specDir.Exists)
                {
                    results.Add(specDir);
                }
            }

            return results;
        }

        public static bool IsLongPathEnabled()
        {
            try
            {
                // The machine-wide file system key is opened read-only; if the key is missing, the
                // setting counts as off.
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\FileSystem", false))
                {
                    if (key == null) return false;

                    object value = key.GetValue("LongPathsEnabled");
                    // True only for an integer value of exactly 1; a missing value, a 0, or a
                    // value stored with another type all give false.
                    return value is int i && i == 1;
                }
            }
            catch
            {
                // If we can't read the registry, assume long paths are NOT enabled
                return false;
            }
        }
    }
}
