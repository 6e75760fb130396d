/*
 * Lists the files or the subfolders directly under one folder, without recursing. It first
 * rewrites the root into the extended-length form, then rejects roots that are too long or
 * missing, and catches access failures so that a broken folder gives an empty or partial list when
 * IgnoreInaccessible is set. FileAccessErrorClassifier turns a caught exception and its path into
 * a FileAccessErrorType for the log messages. Each enumerator keeps its own record of failing
 * folder keys so that each key is logged only the first time. The Options object holds the
 * long-path warning flag, so enumerators sharing one Options show that dialog once between them.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using Newtonsoft.Json;



namespace Fenvalix.Common
{
    /// <summary>
    /// Maps an exception raised while touching a path to a FileAccessErrorType. The path's
    /// attributes are checked first, then its length, then the error code, so attribute flags take
    /// precedence over the code.
    /// </summary>
    public static class FileAccessErrorClassifier

    {
        /// <summary>
        /// These constants are Win32 error codes, compared against the low 16 bits of the
        /// exception's HRESULT.
        /// </summary>
        private const int ERROR_ACCESS_DENIED = 5;
        private const int ERROR_SHARING_VIOLATION = 32;
        private const int ERROR_LOCK_VIOLATION = 33;
        private const int ERROR_PATH_NOT_FOUND = 3;
        private const int ERROR_FILE_NOT_FOUND = 2;
        private const int ERROR_INVALID_NAME = 123;
        private const int ERROR_BAD_NETPATH = 53;
        private const int ERROR_BAD_NET_NAME = 67;
        private const int ERROR_NETWORK_UNREACHABLE = 1231;
        private const int ERROR_INVALID_REPARSE_DATA = 4392; // common for Onedrive cloud only
        private const int ERROR_CANT_ACCESS_FILE = 1920; // OneDrive locked or hydrating

        /// <summary>
        /// A null exception gives Unknown before the path is looked at. Otherwise, a path whose
        /// attributes match IsOneDriveCloudOnly returns OfflineInCloudOnly even when the error code
        /// alone would have said AccessDenied.
        /// </summary>
        public static FileAccessErrorType Classify(Exception ex, string path)
        {
            if (ex == null)
                return FileAccessErrorType.Unknown;

            // Win32 failures are reported as HRESULTs of the form 0x8007xxxx, so masking keeps
            // only the error code: 0x80070005 & 0xFFFF = 5, which the switch maps to AccessDenied.
            int hr = Marshal.GetHRForException(ex) & 0xFFFF;

            // OneDrive cloud-only placeholder
            if (IsOneDriveCloudOnly(path))
                return FileAccessErrorType.OfflineInCloudOnly;

            // The length is measured on the path exactly as passed in. GetFiles passes the
            // prefixed root, so the four-character \\?\ prefix counts toward the 260 limit.
            if (path.Length >= 260)
                return FileAccessErrorType.PathTooLong;

            switch (hr)
            {
                case ERROR_ACCESS_DENIED:
                    return FileAccessErrorType.AccessDenied;

                case ERROR_SHARING_VIOLATION:
                case ERROR_LOCK_VIOLATION:
                    return FileAccessErrorType.SharingViolation;

                case ERROR_PATH_NOT_FOUND:
                case ERROR_FILE_NOT_FOUND:
                    return FileAccessErrorType.NotFound;

                case ERROR_INVALID_NAME:
                    return FileAccessErrorType.InvalidPath;

                case ERROR_BAD_NETPATH:
                case ERROR_BAD_NET_NAME:
                case ERROR_NETWORK_UNREACHABLE:
                    return FileAccessErrorType.NetworkUnavailable;

                case ERROR_INVALID_REPARSE_DATA:
                    return FileAccessErrorType.ReparsePointUnavailable;

                case ERROR_CANT_ACCESS_FILE:
                    return FileAccessErrorType.LockedByProcess;
            }


            // This is a fallback for codes the switch does not know. Only an IOException whose
            // message contains "corrupt", in any case, becomes CorruptFileSystemEntry; anything
            // else ends as Unknown.
            if (ex is IOException && ex.Message.IndexOf("corrupt", StringComparison.OrdinalIgnoreCase) >= 0)
                return FileAccessErrorType.CorruptFileSystemEntry;

            return FileAccessErrorType.Unknown;
        }

        /// <summary>
        /// Returns true if any one of the listed attribute flags is set on the path. Any failure to
        /// read the attributes, such as a missing path, is swallowed and gives false.
        /// </summary>
        private static bool IsOneDriveCloudOnly(string path)
        {
            try
            {
                FileAttributes attrs = File.GetAttributes(path);

                if ((attrs & FileAttributes.Offline) != 0 ||
                     (attrs & FileAttributes.System) != 0 ||
                     (attrs & FileAttributes.Temporary) != 0 ||
                     (attrs & (FileAttributes)0x00100000) != 0)
                {
                    return true;
                }
            }
            catch { } // ignore

            return false;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct WIN32_FIND_DATA
        {
            public FileAttributes dwFileAttributes;
            public uint ftCreationTimeLow, ftCreationTimeHigh;
            public uint ftLastAccessTimeLow, ftLastAccessTimeHigh;
            public uint ftLastWriteTimeLow, ftLastWriteTimeHigh;
            public uint nFileSizeHigh, nFileSizeLow;
            public uint dwReserved0, dwReserved1;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
            public string cFileName;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)]
            public string cAlternateFileName;
        }
    }


    /// <summary>
    /// Holds per-instance logging state in BadPathsCount, so failures are only deduplicated within
    /// one enumerator.
    /// </summary>
    public sealed class FileSystemEnumerator
    {
        private readonly Options _options;
        /// <summary>
        /// Maps a folder-plus-pattern key to how many failures it has seen. Only BadPathMatch
        /// writes to it, and nothing in this class removes entries, so it grows by one entry for
        /// each distinct failing key.
        /// </summary>
        private Dictionary<string, int> BadPathsCount;
 
        /// <summary>
        /// A null options argument is replaced by defaults. Building those defaults calls
        /// SystemInfo.IsLongPathEnabled.
        /// </summary>
        public FileSystemEnumerator(Options options)
        {
            _options = options ?? new Options();
            BadPathsCount=new Dictionary<string, int>();
        }

        /// <summary>
        /// The first call for a key records it with count 1 and returns false, which lets the
        /// caller log. Later calls increment the count and return true, which suppresses logging.
        /// Example: three failures on one key give false, true, true, and a count of 3.
        /// </summary>
        private bool BadPathMatch(string path)
        {
            if (BadPathsCount.ContainsKey(path))
            {
                BadPathsCount[path]++;
                return true;
            }
            else
            {
                BadPathsCount.Add(path, 1);
                return false;
            }
        }


        // ------------------------------------------------------------
        // PUBLIC: GET FILES
        // ------------------------------------------------------------
        public List<string> GetFiles(string root)
        {
            // Returns only non-directory entries. Whether or not the folder is logged as bad,
            // every call lists it again.
            List<String> result = new List<string>();
            string normalized;

            // If PrepareRoot rejects the root (too long, missing), the caller gets an empty list
            // and no exception.
            if (!PrepareRoot(root, _options.SearchPattern, out normalized))
                return result;

            IEnumerable<string> entries;
            // The same key that BadPathMatch records, so a failing folder is logged once; every
            // call still lists the folder.
            string x = Path.Combine(normalized,_options.SearchPattern);

            try
            {
                // The search pattern filters folders as well as files, so each entry is checked
                // below to drop directories.
                entries = Directory.EnumerateFileSystemEntries(normalized, _options.SearchPattern);
            }
            catch (Exception ex)
            {
                if (!BadPathMatch(x))
                {
                    LogUtil.Log("GetFiles Exception: " + ex.Message,ELogPriority.Information);
                    try
                    {
                        var reason = FileAccessErrorClassifier.Classify(ex, normalized);

                        // Always log the diagnostic
                        _options.LogError?.Invoke("File search failed: " + normalized + " — Reason: " + reason.ToString());
                        LogUtil.Log(string.Format("Failed to access: {0} — Reason: {1}", new object[] { normalized, reason}),ELogPriority.Information);
                        LogUtil.Log("Failed search pattern: " + _options.SearchPattern, ELogPriority.Information);
                    }
                    catch (Exception)
                    {
                        _options.LogError?.Invoke("File search failed: " + normalized + " — Reason: Unknown");
                    }
                }
                // When IgnoreInaccessible is false, the exception is rethrown after any logging.
                // When it is true, the caller gets an empty list.
                if (!_options.IgnoreInaccessible) throw;
                return result;
            }

            if (entries == null)
                return result;

            // Each entry's attributes are read separately. An entry that fails is skipped while
            // the rest are still collected.
            foreach (string path in entries)
            {
                try
                {
                    // Keep files only
                    if ((File.GetAttributes(path) & FileAttributes.Directory) == 0)
                        result.Add(path);
                }
                catch (Exception ex)
                {
                    // Keyed on the folder and not on the entry, so only the first failing entry in
                    // a folder is logged.
                    if (!BadPathMatch(x))
                    {
                        {
                            LogUtil.Log("GetFiles Exception: " + ex.Message,ELogPriority.Information);
                            try
                            {
                                var reason = FileAccessErrorClassifier.Classify(ex, path);
                                    // Always log the diagnostic
                                _options.LogError?.Invoke("File search failed: " + path + " — Reason: " + reason.ToString());

                                LogUtil.Log(string.Format("Failed to access: {0} — Reason: {1}", new object[] { path, reason }),ELogPriority.Information);
                            }
                            catch (Exception)
                            {
                                _options.LogError?.Invoke("File search failed: " + path + " — Reason: Unknown");
                                LogUtil.Log("Failed to access: " + path + " — Reason: Unknown",ELogPriority.Information);
                            }
                        }
                    }
                    // When IgnoreInaccessible is false, one failing entry aborts the whole call,
                    // and the entries gathered so far are lost.
                    if (!_options.IgnoreInaccessible) throw;
                }
            }

            return result;
        }

        // ------------------------------------------------------------
        // PUBLIC: GET DIRECTORIES
        // ------------------------------------------------------------
        public List<string> GetDirectories(string root)
        {
            // Enumerates every entry under the root, whatever SearchPattern is. The pattern is
            // used only in PrepareRoot's length estimate and in the logging key.
            List<String> result = new List<string>();
            string normalized;

            if (!PrepareRoot(root, _options.SearchPattern, out normalized))
                return result;

            IEnumerable<string> entries;
            // This key is built the same way as in GetFiles. A folder already logged by GetFiles
            // on this instance is therefore not logged again here, and the reverse also holds.
            string x = Path.Combine(normalized, _options.SearchPattern);

            try
            {
                entries = Directory.EnumerateFileSystemEntries(normalized);
            }
            catch (Exception ex)
            {
                if (!BadPathMatch(x))
                {
                    LogUtil.Log("GetDirectores exception: " + ex.Message,ELogPriority.Information);
                    try
                    {
                        var reason = FileAccessErrorClassifier.Classify(ex, normalized);

                        _options.LogError?.Invoke("Folder access failed: " + normalized + " — Reason: " + reason.ToString());

                        LogUtil.Log(string.Format("Failed to access(dir): {0} — Reason: {1}", new object[] { normalized, reason }),ELogPriority.Information);
                    }
                    catch (Exception)
                    {
                        _options.LogError?.Invoke("Folder access failed: " + normalized + " — Reason: Unknown");
                    }
                }
                if (!_options.IgnoreInaccessible) throw;
                return result;
            }

            // Keeps only entries whose attributes carry the Directory flag.
            foreach (string path in entries)
            {
                try
                {
                    if ((File.GetAttributes(path) & FileAttributes.Directory) != 0)
                        result.Add(path);
                }
                catch (Exception ex)
                {
                    // As in GetFiles, only the first failing entry in a folder is logged.
                    if (!BadPathMatch(x))
                    {
                        {
                            LogUtil.Log("GetDirectores entry exception: " + ex.Message,ELogPriority.Information);
                            try
                            {
                                var reason = FileAccessErrorClassifier.Classify(ex, path);

                                _options.LogError?.Invoke("Directory access failed: " + path + " — Reason: " + reason.ToString());


                                LogUtil.Log(string.Format("Failed to access(dir): {0} — Reason: {1}", new object[] { path, reason }),ELogPriority.Information);

                            }
                            catch (Exception)
                            {
                                _options.LogError?.Invoke("Directory access failed: " + path + " — Reason: Unknown");
                            }
                        }
                    }
                    if (!_options.IgnoreInaccessible) throw;
                }
            }

            return result;
        }

        // ------------------------------------------------------------
        // INTERNAL HELPERS
        // ------------------------------------------------------------

        // Windows long path normalization
        private bool PrepareRoot(string root, string searchpattern, out string normalized)
        {
            // The path is normalized first, so the length estimate includes the prefix. For
            // example, C:\Data (7 chars) becomes \\?\C:\Data (11 chars).
            normalized = NormalizeLongPath(root);

            // Check for > 248
            if (!_options.EnableLongPaths)
            {
                // The extra 1 allows for the separator between folder and pattern. Example: 11 + 3
                // for "*.*" + 1 = 15, well under 248.
                int estimate = normalized.Length + searchpattern.Length+1;
                // The dialog appears only while LongPathDisabledWarningIssued is false on this
                // Options object. After that, too-long roots are rejected without a dialog.
                if (!_options.LongPathDisabledWarningIssued && estimate >=248)
                {
                    // display a warning
                    IFenvalixDialogService dialogBox = new FenvalixDialogService(null);
                    dialogBox.ShowWarningMessage("The folder structure you chose to search contains folder path lengths " +
                        "exceeding the default limit of what Windows allows (248 Characters for folder portion, 260 Characters total).  " +
                        Environment.NewLine + "Your Windows configuration needs to have long file paths enabled " +
                        " (a System Registry setting). " +
                        Environment.NewLine + "Contact Fenvalix support for additional information.",
                        "Warning Regarding Long File Paths", null);
                    _options.LongPathDisabledWarningIssued = true;
                }
                // This check runs whether or not the dialog was shown, so any root with an
                // estimate of 248 or more is rejected while long paths are disabled.
                if ( estimate >= 248)
                {
                    _options.LogWarning?.Invoke("Folder path exceeds limit: " + normalized);
                    return false;
                }
            }
            // Check for project folder deleted
            if (!Directory.Exists(normalized))
            {
                _options.LogWarning?.Invoke("Folder does not exist: " + normalized);
                return false;
            }

            // handle one drive reparse points

            if (FileSystemEnumerator.IsReparsePoint(normalized))
            {
                LogUtil.Log("File Search Root is a reparse point: " + normalized,ELogPriority.Information);
                if (!_options.OfflinePathWarningIssued)
                {
                    _options.OfflinePathWarningIssued = true;
                }
            }
            return true;
        }

        public enum ReparsePointType
        {
            None,
            OneDriveCloudOnly,   // flagged by OneDrive (very common)
            OneDriveHydrated,    // reparse removed
            Symlink,
            Junction,
            MountPoint,
            DfsLink,
            Unknown            // could not classify
        }

        /// <summary>
        /// Returns true for the ReparsePoint attribute, or for any of the same flags
        /// IsOneDriveCloudOnly tests. Any error reading the attributes gives false.
        /// </summary>
        private static bool IsReparsePoint(string path)
        {
            try
            {
                FileAttributes attrs = File.GetAttributes(path);

                // Standard NTFS reparse point + junctions
                if (((uint)attrs & (uint)FileAttributes.ReparsePoint) != 0)
                {
                    
                    return true;
                    
                }

                if (((uint)attrs & (uint)FileAttributes.Offline) != 0  ||
                    ((uint)attrs & (uint)FileAttributes.System)  != 0  ||
                    ((uint)attrs & (uint)FileAttributes.Temporary)!= 0  ||
                    ((uint)attrs & (uint)0x00100000) != 0
                    )
                {
                    return true;
                }
        
                    return false;
    
            }
            catch
            {
                return false;
            }
        }

        // Converts normal paths into \\?\ or \\?\UNC\ style paths
        private string NormalizeLongPath(string path)
        {
            // Case 1: UNC paths → must be converted to \\?\UNC\
            if (path.StartsWith(@"\\?\UNC\"))
                return path;

            // Both already-prefixed forms are returned unchanged. This check must come before the
            // \\ test, because \\?\ also starts with two backslashes.
            if (path.StartsWith(@"\\?\"))
                return path;

             // A UNC path loses its two leading backslashes and gains the UNC prefix:
             // \\server\share becomes \\?\UNC\server\share.
             if (path.StartsWith(@"\\"))
                return @"\\?\UNC\" + path.Substring(2);

            // Every other input gets the plain prefix. For example, C:\x becomes \\?\C:\x, and a
            // relative path is prefixed the same way.
            return @"\\?\" + path;
        }

        // ------------------------------------------------------------
        // OPTIONS CLASS
        // ------------------------------------------------------------

        public sealed class Options
        {
            /// <summary>
            /// This pattern is passed to the file search and added to the length estimate. It
            /// defaults to "*.*".
            /// </summary>
            public string SearchPattern { get; set; }
            /// <summary>
            /// When true, access failures are logged and swallowed. When false, the first failure
            /// is rethrown to the caller.
            /// </summary>
            public bool IgnoreInaccessible { get; set; }
            public bool EnableLongPaths { get; set; }
            public bool OfflinePathWarningIssued { get; set; }
            /// <summary>
            /// Set by PrepareRoot after the long-path dialog has been shown. Sharing one Options
            /// object keeps the dialog to a single showing.
            /// </summary>
            public bool LongPathDisabledWarningIssued { get; set; }

            public Action<string> LogInfo { get; set; }
            /// <summary>
            /// Either callback may be null; every call site invokes them with ?., so an unset
            /// callback simply drops the message.
            /// </summary>
            public Action<string> LogWarning { get; set; }
            public Action<string> LogError { get; set; }

            /// <summary>
            /// Defaults: every entry, failures swallowed, long-path support read from the system,
            /// and both warning flags cleared.
            /// </summary>
            public Options()
            {
                SearchPattern = "*.*";
                IgnoreInaccessible = true;
                EnableLongPaths = SystemInfo.IsLongPathEnabled();

                this.LongPathDisabledWarningIssued = false;
                this.OfflinePathWarningIssued = false;
            }
         }
    }
}
