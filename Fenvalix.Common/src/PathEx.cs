using System;
using System.IO;
using System.Security;
using System.Security.Permissions;

namespace Fenvalix.Common
{
    // PathEx adds three I/O helper-methods for File and Directory:
    //   IsFilePathLegitimate - determines if a file path exists and, if not, why it doesn't (e.g. invalid path, file doesn't exist, etc)
    //   IsPathFullyQualified - determines if the supplied path is fully qualified
    //     IsPartiallyQualified - takes the same string path as supplied to IsPathFullyQualified and returns if it is partially qualified
    //                            path.  This function is an internal to mscorlib and was ripped from Reflector.
    //     IsDirectorySeparator - takes a char and evauates it against the valid DirectorySeparatorChar and AltDirectorySeparatorChar
    //     IsValidDriveChar - evaluates the value for valid A to Z in either case
    public class PathEx
    {
        /// <summary>
        /// Returns true only when the path resolves and the file exists. Otherwise errMsg and title
        /// hold text for the user, e holds any exception caught, and the reason is logged. A
        /// missing file leaves e null.
        /// </summary>
        public static bool IsFilePathLegitimate(string path, out string errMsg, out string title, out Exception e)
        {
            e = null;
            errMsg = string.Empty;
            title = string.Empty;

            try
            {
                // Yes, it's expensive to throw an exception up to seven times for each file that doesn't exist, but it's not that simple to verify a file path
                // since the System.IO.Path.IsPathRooted and other static functions are just that static - they don't check for null or empty etc.  So 
                // the trade off here is fewer lines of code here (more opaque codewise) for a slightly more expensive operation (which usually inresults in
                // an error case anyway)
                Path.GetFullPath(path);

                // A relative path is checked against the current directory, not against the full
                // path resolved above.
                if (!File.Exists(path))
                {                    
                    LogUtil.Log(string.Format("Missing file warning: {0}", path), ELogPriority.Warning);

                    //This exception is thrown when the exact file path could not be found and path is fully qualified
                    errMsg = "The file does not exist at this location.";
                    title = "File Missing";
                    return false;
                }
                return true;
            }
            catch (ArgumentNullException an)
            {
                // This exception is thrown when the path is null
                LogUtil.LogException(an);
                errMsg = "The file path is blank.";
                title = "Invalid File Path";
                e = an;
            }
            catch (ArgumentException aex)
            {
                // This exception is thrown when the path empty or contains invalid characters 
                // ... note, this most likely will never happen seeing how Path.GetFullPath handles sanitizing the path string
                LogUtil.LogException(aex);
                errMsg = "The file path contains invalid characters.";
                title = "Invalid File Path";
                e = aex;
            }
            catch (SecurityException se)
            {
                // This exception is thrown when .NET Framework recognizes nefarious intent for accessing a file
                // With the addition of this exception catch, we squelch the Code Analysis error of catching the general exception
                LogUtil.LogException(se);
                errMsg = "Permission to access this file was denied.";
                title = "Insufficient Security Permissions";
                e = se;
            }
            catch (NotSupportedException ns)
            {
                // This exception is thrown when the file path format is bad
                LogUtil.LogException(ns);
                errMsg = "The file path format is not supported.";
                title = "Invalid File Path";
                e = ns;
            }
            catch (PathTooLongException pe)
            {
                // This exception is thrown when the total file path exceeds the system's 256 character file limitation (minus <drive>:\ and a <null>)
                LogUtil.LogException(pe);
                errMsg = "The file path is too long.";
                title = "Invalid File Path";
                e = pe;
            }
            catch (Exception x)
            {
                LogUtil.LogException(x);
                errMsg = x.Message;
                title = "Invalid File Path";
                e = x;
            }

            // Reached only through a catch, since the try block returns on every path.
            LogUtil.Log(string.Format("Invalid path: {0}", path), ELogPriority.Error);
            return false;
        }

        /// <summary>
        /// Throws on null; any other string is judged by IsPartiallyQualified.
        /// </summary>
        public static bool IsPathFullyQualified(string path)
        {
            if (path == null)
            {
                throw new ArgumentNullException("path");
            }
            return (!PathEx.IsPartiallyQualified(path));
        }

        /// <summary>
        /// Strings shorter than two characters are partial. A leading separator counts as qualified
        /// only for UNC-style "\\" or "\?" prefixes. Otherwise a letter, colon and separator are
        /// needed, e.g. "C:\x" is full while "C:x" and "\x" are partial.
        /// </summary>
        internal static bool IsPartiallyQualified(string path)
        {
            if (path.Length < 2)
            {
                return true;
            }
            if (IsDirectorySeparator(path[0]))
            {
                return ((path[1] != '?') && !IsDirectorySeparator(path[1]));
            }
            return (((path.Length < 3) || (path[1] != Path.VolumeSeparatorChar)) || !(IsDirectorySeparator(path[2]) && IsValidDriveChar(path[0])));
        }

        internal static bool IsDirectorySeparator(char c)
        {
            return (c == System.IO.Path.DirectorySeparatorChar || c == System.IO.Path.AltDirectorySeparatorChar);
        }

        // ain't unicode cool? - courtesy of mscorlib
        internal static bool IsValidDriveChar(char value)
        {
            // Only ASCII letters A-Z and a-z count as drive letters.
            return ((value >= 'A') && (value <= 'Z')) || ((value >= 'a') && (value <= 'z'));
        }

        }
}
