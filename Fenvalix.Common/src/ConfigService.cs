using DevExpress.Mvvm;
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows;

namespace Fenvalix.Common
{
    /// <summary>
    /// Service interface for handling the application configuration file.  
    /// The application configuration file stores various user preferences and remembers the last opened file collection (case) name.
    /// </summary>
    public class ConfigService : IConfigService
    {
        /// <summary>
        /// Created with a null owner, so its dialogs are not tied to any window.
        /// </summary>
        private IFenvalixDialogService _dialogService;
        private FenvalixOptions _options = null;

        /// <summary>
        /// Joined to the program-data folder by plain concatenation in GetConfigFilePath.
        /// </summary>
        private const string CONFIG_FILE_NAME = "FenvalixConfig.options";

        // Used for V3 validation.
        internal Hashtable ghtSettings;
        internal const string CONFIG3_USER_NAME = "User Name";
        internal const string CONFIG3_SERIAL = "Serial Number";

        /// <summary>
        /// Get or set the options object.  
        /// </summary>
        public FenvalixOptions Options { get { return GetOptions(); } set { _options = value; } }

        /// <summary>
        /// Get the configuration options to determine how the application behaves.  
        /// </summary>
        /// <returns>a FenvalixOptions object containing the configuration options</returns>
        public FenvalixOptions GetOptions()
        {
            if (_options is null)
            {
                LogUtil.Log("ConfigService: GetOptions returning null.", ELogPriority.Information);
            }
            else
            {
                return _options;
            }
            return null;
        }

        private string _configFilePath = "";
        private string _lastWriteError = "";

        /// <summary>
        /// ReadConfiguration must run first, because GetOptions returns null until _options has
        /// been loaded or created.
        /// </summary>
        public ConfigService()
        {
            _dialogService = new FenvalixDialogService(null);
            ReadConfiguration();
            FenvalixGlobal.ZoomScale = GetOptions().ZoomScalingFactor;
            // A missing or deleted backup folder is replaced by the default path so later backups
            // have a real target.
            if (String.IsNullOrEmpty(Options.BackupFolderPath) || !Directory.Exists(Options.BackupFolderPath))
            {
                Options.BackupFolderPath = SystemInfo.DefaultFenvalixBackupPath(true);
            }
            if (String.IsNullOrEmpty(Options.DefaultRootMediaFolder) || !Directory.Exists(Options.DefaultRootMediaFolder))
            {
                Options.DefaultRootMediaFolder = SystemInfo.DefaultFenvalixMediaPath(true);
            }
            // Registers for every string message, and MsgMonitor ignores all but one key.
            Messenger.Default.Register<string>(this, MsgMonitor);
        }

        /// <summary>
        /// A direct wire in from the options fly-out when a change is made to one of its properties.
        /// </summary>
        /// <param name="message">the message key</param>
        private void MsgMonitor(string message)
        {
            if (message == "OPTION PROPERTY CHANGED")
            {
                // Zoom is pushed to the global before saving, so the UI follows the fly-out even
                // if the write fails.
                FenvalixGlobal.ZoomScale = GetOptions().ZoomScalingFactor;
                // Every single option change rewrites the whole file.
                WriteConfiguration();
            }
        }

        /// <summary>
        /// Write the configuration to disk.  Retry up to 5 times.
        /// </summary>
        /// <returns>true if successful</returns>
        public bool WriteConfiguration()
        {
            int attempts = 0;
            bool succeeded = false;

            // WriteConfig catches its own errors and returns false, so a failed write is retried
            // here rather than caught below.
            while (!succeeded && attempts < 5)
            {
                attempts++;
                try
                {
                    // The path is resolved lazily here as well, so writing works even before any
                    // read has set it.
                    if (String.IsNullOrEmpty(_configFilePath))
                    {
                        _configFilePath = GetConfigFilePath();
                    }
                    succeeded = WriteConfig();
                }
                catch (Exception ex)
                {
                    // Only exceptions from resolving the path reach this catch, and only the fifth
                    // one is reported.
                    if (attempts >= 5)
                    {
                        _dialogService.ShowExceptionMessage("The configuration file was not saved.", "Contact support@vendor.example", ex.Message);
                        return false;
                    }
                }
            }
            if (!succeeded)
            {
                _dialogService.ShowExceptionMessage("An error occurred writing out the user options file.", "Contact Fenvalix support.", _lastWriteError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Copy the configuration from one path to another.
        /// </summary>
        /// <param name="fromPath">the source of the memory-level configuration file</param>
        /// <param name="toPath">the target of the copy</param>
        /// <param name="flushFirst">true if last second changes to the configuration in memory need to be flushed out</param>
        public void CopyConfiguration(string fromPath, string toPath, bool flushFirst)
        {
            // An empty or missing source aborts before anything at the target is deleted.
            if (String.IsNullOrEmpty(fromPath) || String.IsNullOrEmpty(toPath) || !File.Exists(fromPath))
            {
                _dialogService.ShowWarningMessage("Source Configuration File mising or not specified", "Copy Operation Aborted");
                return;
            }
            if (File.Exists(toPath))
            {
                File.Delete(toPath);
            }
            // Pending in-memory changes are saved to the current path before the source file
            // replaces them in memory.
            if (flushFirst)
            {
                WriteConfiguration();
            }
            // _configFilePath is swapped so the shared read and write code targets the source and
            // then the target. It is restored afterwards, but _options keeps the contents read
            // from the source.
            string saveConfigFilePath = _configFilePath;
            _configFilePath = fromPath;
            ReadConfiguration();
            _configFilePath = toPath;
            WriteConfiguration();
            _configFilePath = saveConfigFilePath;
        }

        private bool WriteConfig()
        {
            FileStream fileStream = null;
            bool succeeded = false;
            try
            {
                // FileMode.Create truncates an existing file, so a failed serialize can leave it
                // partly written.
                fileStream = new FileStream(_configFilePath, FileMode.Create);
                using (StreamWriter sw = new StreamWriter(fileStream))
                {
                    JsonSerializer json = new JsonSerializer();
                    json.Serialize(sw, _options);
                    sw.Flush();
                    // Flush(true) also asks the OS to write its buffers to disk.
                    fileStream.Flush(true);
                    sw.Close();
                    fileStream.Close();
                }
                succeeded = true;
            }
            catch (Exception ex)
            {
                LogUtil.Log("Error writing out option file.", ELogPriority.Error);
                LogUtil.LogException(ex);
                _lastWriteError = ex.Message;
            }
            finally
            {
                if (fileStream != null)
                {
                    fileStream.Dispose();
                }
            }
            return succeeded;
        }

        private bool ReadConfig()
        {
            bool configUpdated = false;

            // A missing file is not an error here, and fresh default options are used instead.
            if (File.Exists(_configFilePath))
            {
                LogUtil.Log("Deserializing the options configuration (on read).", ELogPriority.Information);
                using (StreamReader sr = File.OpenText(_configFilePath))
                {
                    JsonSerializer json = new JsonSerializer();
                    // An empty file deserializes to null, which is handled below as corruption.
                    _options = (FenvalixOptions)json.Deserialize(sr, typeof(FenvalixOptions));
                    // Files with a version below 1 are marked as updated so the caller writes them
                    // back in the new version.
                    if (_options != null && _options.ConfigurationVersion < 1)
                    {
                        configUpdated = true;
                        _options.ConfigurationVersion = 1;
                    }
                    else if (_options is null)
                    {
                        _dialogService.ShowErrorMessage("The Fenvalix options file was corrupted.  A new one will be created (requires reentry of serial number).", "Corrupt Options File");
                        LogUtil.Log("Corrupt options file.  Creating new one.", ELogPriority.Error);
                        // The new options carry no serial number, which is why the message asks
                        // for it again.
                        _options = new FenvalixOptions();
                    }
                }
            }
            else
            {
                LogUtil.Log("No options file found.  Creating new one.", ELogPriority.Warning);
                _options = new FenvalixOptions();
            }

            return configUpdated;
        }

        /// <summary>
        /// Read the configuration from disk.
        /// </summary>
        /// <returns>true if successful</returns>
        public bool ReadConfiguration()
        {
            bool configUpdated = false;
            try
            {
                if (String.IsNullOrEmpty(_configFilePath))
                {
                    _configFilePath = GetConfigFilePath();
                }

                // On first run the defaults are written out at once, and the method returns
                // without reading.
                if (!File.Exists(_configFilePath))
                {
                    LogUtil.Log("Setting up a missing configuration options file.", ELogPriority.Information);
                    // Options already in memory are kept and saved to the new path instead of
                    // defaults.
                    if (_options is null)
                    {
                        _options = new FenvalixOptions();
                    }
                    WriteConfiguration();
                    return true;
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowExceptionMessage("The configuration file could not be created.", "Contact support@vendor.example", ex.Message);
                return false;
            }

            int attempts = 0;
            bool succeeded = false;

            while (!succeeded && attempts < 5)
            {
                attempts++;
                try
                {
                    // Only exceptions thrown by ReadConfig cause a retry, and a null or outdated
                    // file counts as a success.
                    configUpdated = ReadConfig();
                    succeeded = true;
                }
                catch (Exception ex)
                {
                    if (attempts >= 5)
                    {
                        _dialogService.ShowExceptionMessage("The configuration file could not be read.  Configuration will be reset.", "Contact support@vendor.example", ex.Message);
                        // But save off the serial number...
                        if (_options != null)
                        {
                            string serial = _options.SerialNumber;
                            _options = new FenvalixOptions();
                            _options.SerialNumber = serial;
                        }
                        else
                        {
                            _options = new FenvalixOptions();
                        }
                        WriteConfiguration();
                        // The return value is false even though usable default options now exist.
                        return false;
                    }
                }
            }
            if (configUpdated)
            {
                WriteConfiguration();     // It was just updated to the new version.
            }
            return true;
        }

        private string GetConfigFilePath()
        {
            return SystemInfo.FenvalixProgDataPath(true) + CONFIG_FILE_NAME;
        }


        /// <summary>
        /// Use reflection to fetch the user-selected default country uname text.
        /// </summary>
        /// <param name="countryPreset">the name of the country as it appears in the config file right now (english)</param>
        /// <returns>the new country name</returns>
        public string GetDefaultCountryName(string countryPreset)
        {
            // The property name is built from the first two letters, lower-cased. For example,
            // "Canada" gives "DefaultCountryName_ca". A preset shorter than two characters throws
            // here, and it is not caught.
            string options = "DefaultCountryName_" + countryPreset.Substring(0, 2).ToLower();
            try
            {
                PropertyInfo oi = _options.GetType().GetProperty(options);
                if (oi != null)
                {
                    var val = oi.GetValue(_options, null);  // Fetch the user's selection of the translated country name.
                    // A matching property with no value yields an empty string rather than the
                    // preset.
                    if (val is null)
                    {
                        return "";
                    }
                    else
                        return val.ToString();
                }
                else
                {
                    // When there is no property for that prefix, the preset is returned unchanged.
                    return countryPreset;
                }
            }
            catch (Exception)
            {
                return countryPreset;
            }
        }

        /// <summary>
        /// Get the serial number recorded in the version 3 configuration file.
        /// </summary>
        /// <returns></returns>
        public string GetVersion3Serial()
        {
            string ret = string.Empty;
            // An empty table is treated as not loaded, so each call rereads the XML when the V3
            // file is absent.
            if (ghtSettings == null || ghtSettings.Count == 0)
                ghtSettings = SettingsGet();
            // A missing key returns null from the Hashtable, and ?? turns it into an empty string
            // before ToString.
            if (!string.IsNullOrEmpty((ghtSettings[CONFIG3_SERIAL] ?? string.Empty).ToString()))
                ret = ghtSettings[CONFIG3_SERIAL].ToString();
            return ret;
        }

        /// <summary>
        /// Get the name of the user recorded in the version 3 configuration file.
        /// </summary>
        /// <returns></returns>
        public string GetVersion3UserName()
        {
            string ret = string.Empty;
            if (ghtSettings == null || ghtSettings.Count == 0)
                ghtSettings = SettingsGet();
            if (!string.IsNullOrEmpty((ghtSettings[CONFIG3_USER_NAME] ?? string.Empty).ToString()))
                ret = ghtSettings[CONFIG3_USER_NAME].ToString();
            return ret;
        }

        private Hashtable SettingsGet()
        {
            Hashtable ret = new Hashtable();

            DataSet ds = new DataSet("FENVALIX");

            // The V3 file is expected to hold a table with "Name" and "Value" columns, and only
            // its first table is read.
            string xmlPath = App3_Data_Path() + "\\FENVALIX Config.xml";
            if (File.Exists(xmlPath))
            {
                try
                {
                    ds.ReadXml(xmlPath);
                    foreach (DataRow dr in ds.Tables[0].Rows)
                    {
                        // Rows other than the serial and user name are skipped. A repeated name
                        // makes Add throw, and the table is then cleared.
                        if (dr["Name"].ToString() == CONFIG3_SERIAL || dr["Name"].ToString() == CONFIG3_USER_NAME)
                            ret.Add(dr["Name"].ToString(), dr["Value"].ToString());
                    }
                }
                catch (Exception ex)
                {
                    // Any read failure empties the result, so callers see the same thing as when
                    // no V3 file exists.
                    MessageBox.Show(ex.Message);
                    ret.Clear();
                }
            }
            return ret;
        }

        private string App3_Data_Path()
        {
            // Uses the all-users application data folder, not the per-user one.
            return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                    + @"\Sample Vendor\Fenvalix 3";
        }


        /// <summary>
        /// Return the level of authorization for collection manager editing privileges.
        /// </summary>
        /// <returns>0: naked, 3: standard, 10: power</returns>
        public int AuthorizationLevel()
        {
            int auth = 0;

            // With no options loaded the level stays 0, and no editing is allowed.
            if (_options != null)
            {
                if (_options.SerialNumber == "<DEVELOPER-SERIAL-1>" || _options.SerialNumber == "<DEVELOPER-SERIAL-2>")
                {
                    // Super-user/Developer serial numbers...
                    auth = 10;
                }
                else
                {
                    // Assume it's a standard install with standard editing privileges.
                    auth = 3;
                }
            }
            return auth;
        }


        /// <summary>
        /// Returns whether the current authorization level allows for editing of the case report.
        /// </summary>
        /// <param name="inclStandard">return true only if the standard runtime would be allowed</param>
        /// <returns>true if the editing is allowed at the current level of serialization</returns>
        public bool CanEditReports(bool inclStandard)
        {
            // Level 10 may always edit, whatever inclStandard is.
            if (AuthorizationLevel() == 10)
                return true;
            if (AuthorizationLevel() > 3 && !inclStandard)
                return true;

            return false;
        }
    }
}
