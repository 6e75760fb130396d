/*
 * Provides two helpers. DoEvents lets a WPF dispatcher process its pending work from inside a
 * running method, and CanAccessFile tests whether a file can be opened exclusively for reading and
 * writing. DoEvents depends on ExitFrame as the callback that ends the nested frame it pushes.
 * CanAccessFile reports failures through LogUtil and an out message, and retries some failures
 * after a one-second pause.
 */
using System;
using System.IO;
using System.Security.Permissions;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    //DBUtils has general purpose methods.
    public static class DBUtils
    {
        [SecurityPermissionAttribute(SecurityAction.Demand, Flags = SecurityPermissionFlag.UnmanagedCode)]
        public static void DoEvents()
        {
            // A nested frame keeps pumping messages until its Continue flag is cleared, and
            // ExitFrame is what clears it.
            var frame = new DispatcherFrame();
            if (Application.Current != null)
            {
                // ExitFrame is queued at Background priority, so it runs only after
                // higher-priority queued work such as input and rendering, which is therefore
                // processed before PushFrame returns. Without an application object nothing is
                // pumped and the call returns at once.
                Application.Current.Dispatcher.BeginInvoke(DispatcherPriority.Background, new DispatcherOperationCallback(ExitFrame), frame);
                Dispatcher.PushFrame(frame);
            }
        }
        /// <summary>
        /// Returns null because a DispatcherOperationCallback must return an object; the result is
        /// not used.
        /// </summary>
        public static object ExitFrame(object f)
        {
            ((DispatcherFrame)f).Continue = false;
            return null;
        }
        public static bool CanAccessFile(string filepath, out string errormessage)
        {
            errormessage = string.Empty;
            // Counts failed attempts. Retried failures allow four tries in all (loop 0 to 3) with
            // a one-second sleep between them, so the worst case blocks the calling thread for
            // about three seconds.
            int loop = 0;
            while (loop <= 3)
            {
                try
                {
                    // FileShare.None makes the open fail while any other handle has the file open,
                    // so success means no other process holds it at this moment.
                    FileStream stream = File.Open(filepath, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                    stream.Close();
                    errormessage = string.Empty;
                    return true;
                }
                catch (PathTooLongException e)
                {
                    // Path, directory and missing-file errors return false on the first attempt
                    // without retrying; the logged message has the attempt count appended.
                    LogUtil.Log(e.Message, loop, ELogPriority.Error);
                    errormessage = "The file path is too long.  Relocate the file or rename directories/file.";
                    return false;
                }
                catch (DirectoryNotFoundException e)
                {
                    LogUtil.Log(e.Message, loop, ELogPriority.Error);
                    errormessage = "The directory specified does not exist.  Verify the file path for the file.";
                    return false;
                }
                catch (FileNotFoundException e)
                {
                    LogUtil.Log(e.Message, loop, ELogPriority.Error);
                    errormessage = "The file is missing.  Verify the existance and name of the file.";
                    return false;
                }
                catch (UnauthorizedAccessException e)
                {
                    LogUtil.Log(e.Message, loop, ELogPriority.Error);
                    errormessage = "Fenvalix does not have authorized access to this file location.";
                    // Access denials and any other exception are retried; after the fourth
                    // failure, errormessage keeps the text of the last error.
                    loop++;
                    if (loop <= 3)
                    {
                        Thread.Sleep(1000);
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (Exception e)
                {
                    LogUtil.Log(e.Message, loop, ELogPriority.Error);
                    errormessage = e.Message;
                    loop++;
                    if (loop <= 3)
                    {
                        Thread.Sleep(1000);
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            return false;
        }
    }
}
