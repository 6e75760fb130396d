using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    /// <summary>Utility class to record events in a log file</summary>
    public static class LogUtil
    {
        /// <summary>
        /// Set only after SetupLog succeeds, so a failed setup is retried on the next log call.
        /// </summary>
        static bool _LogActive = false;
        static bool _XferLogActive = false;
        static string _filepath = "";
        /// <summary>
        /// The file name is appended directly to the program data path, which must end with a
        /// separator.
        /// </summary>
        private const string LogFilename = "FENVALIX5.LOG";
        static string _xferfilepath = "";
        private const string XferLogFilename = "TransferLog.txt";
        static string _appInstance = "";
        /// <summary>
        /// Prefix of every log line, used to tell apart lines written by several running instances.
        /// </summary>
        public static string AppInstance { get => _appInstance; set => _appInstance = value; }
        public static string LogFilePath { get => _filepath; set => _filepath = value; }
        public static string XferLogFilePath { get => _xferfilepath; set => _xferfilepath = value; }

        /// <summary>
        /// 4 character log record identifier for instance identification.  Only useful in conjunction with 
        /// multi-instance capability.
        /// </summary>
        private static void SetupInstanceID(Guid instanceGuid)
        {
            string gs = instanceGuid.ToString();
            if (!string.IsNullOrEmpty(gs))
            {
                // A Guid string is always 36 characters, so the last 4 hex digits are taken.
                AppInstance = gs.Substring(gs.Length - 4);
            }
        }

        /// <summary>Detects the existance of the log file, creates if necessary, and writes a header to it</summary>
        private static void SetupLog()
        {
            FileStream stream = null;
            try
            {
                if (string.IsNullOrEmpty(_filepath))
                {
                    // The default path is only used when no path was set before the first write.
                    _filepath = SystemInfo.FenvalixProgDataPath(true) + LogFilename;
                }
                if (File.Exists(_filepath))
                {
                    // Remove the log if it's more than 2 days old
                    if (Math.Abs((DateTime.Now - File.GetCreationTime(_filepath)).Days) > 2)
                    {
                        File.Delete(_filepath);
                    }
                }
                string timefmt = "{0}  {1}";
                string fulldt = string.Format(timefmt, DateTime.Now.Date.ToShortDateString(), DateTime.Now.ToLongTimeString());
                string beta = string.Empty;
                if (FenvalixGlobal.IsBeta)
                {
                    beta = "Beta";
                }
                // A new file gets only the header, while an existing one first gets two blank
                // instance lines to separate sessions.
                if (!File.Exists(_filepath))
                {
                    // Create a file to write to. 
                    stream = new FileStream(_filepath, FileMode.OpenOrCreate);
                    using (StreamWriter sw = new StreamWriter(stream))
                    {
                        sw.WriteLine("{0}:   {1} - Log Initialized", AppInstance, fulldt);
                        sw.WriteLine("{0}:   {1} - Operating System: {2}", AppInstance, fulldt, SystemInfo.OSInfo());
                        sw.WriteLine("{0}:   {1} - Physical memory mapped to process content: {2} mb", AppInstance, fulldt, SystemInfo.GetMappedPhysicalMem());
                        sw.WriteLine("{0}:   {1} - CLR Version: {2}", AppInstance, fulldt, SystemInfo.CLRVersion());
                        sw.WriteLine("{0}:   {1} - Application: {2}  Version: {3}  {4}", AppInstance, fulldt, SystemInfo.ApplicationName(),
                            SystemInfo.ApplicationVersion(), beta);
                        sw.WriteLine("{0}:", AppInstance);
                        sw.Flush();
                        stream.Flush(true);
                        sw.Close();
                        stream.Close();
                    }
                }
                else
                {
                    // Open a file to write to. 
                    stream = new FileStream(_filepath, FileMode.OpenOrCreate);
                    // Seeking to the end makes OpenOrCreate append rather than overwrite the
                    // existing content.
                    stream.Seek(0, SeekOrigin.End);
                    using (StreamWriter sw = new StreamWriter(stream))
                    {
                        sw.WriteLine("{0}:", AppInstance);
                        sw.WriteLine("{0}:", AppInstance);
                        sw.WriteLine("{0}:   {1} - Log Initialized", AppInstance, fulldt);
                        sw.WriteLine("{0}:   {1} - Operating System: {2}", AppInstance, fulldt, SystemInfo.OSInfo());
                        sw.WriteLine("{0}:   {1} - Physical memory mapped to process content: {2} mb", AppInstance, fulldt, SystemInfo.GetMappedPhysicalMem());
                        sw.WriteLine("{0}:   {1} - CLR Version: {2}", AppInstance, fulldt, SystemInfo.CLRVersion());
                        sw.WriteLine("{0}:   {1} - Application: {2}  Version: {3}  {4}", AppInstance, fulldt, SystemInfo.ApplicationName(), 
                            SystemInfo.ApplicationVersion(), beta);
                        sw.WriteLine("{0}:", AppInstance);
                        sw.Flush();
                        stream.Flush(true);
                        sw.Close();
                        stream.Close();
                    }
                }
                _LogActive = true;
                return;
            }
            catch (IOException ioex)
            {
                // Failures are shown to the user instead of thrown, and logging stays inactive.
                MessageBox.Show($"Log file output error: {ioex.Message}{Environment.NewLine}Apparently some other program is using the file Fenvalix needs, " +
                    "or multiple instances of Fenvalix are running.", 
                    "Log file failure", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Log file output error: {ex.Message}", "Log file failure", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            finally
            {
                // Disposing again after the writer has closed the stream has no further effect.
                stream?.Dispose();
            }
        }

        /// <summary>Appends a line to the log file, creating the file if necessary</summary>
        private static void AppendLog(string newline, ELogPriority priority, string filepath)
        {
            // Each line opens and closes the file, so nothing stays buffered if the process ends.
            FileStream stream = null;
            try
            {
                stream = new FileStream(filepath, FileMode.OpenOrCreate);
                stream.Seek(0, SeekOrigin.End);
                using (StreamWriter sw = new StreamWriter(stream))
                {
                    string timefmt = "{0}  {1}";
                    string fulldt = string.Format(timefmt, DateTime.Now.Date.ToShortDateString(), DateTime.Now.ToLongTimeString());
                    // Information lines have no timestamp; other priorities do, and errors also
                    // get a blank line and a banner before the text.
                    if (priority == ELogPriority.Information)
                    {
                        sw.WriteLine("{0}:   {1}", AppInstance, newline);
                    }
                    else
                    {
                        string s = "";
                        switch (priority)
                        {
                            case ELogPriority.Warning:
                                s = "--------- Warning:  ";
                                sw.WriteLine("{0}:   {1} {2} {3}", AppInstance, fulldt, s, newline);
                                break;
                            case ELogPriority.Error:
                                sw.WriteLine("{0}:", AppInstance);
                                s = "********* Error / Exception ***********  ";
                                sw.WriteLine("{0}:   {1} - {2}", AppInstance, fulldt, s);
                                sw.WriteLine("{0}:         {1}", AppInstance, newline);
                                break;
                            default:
                                sw.WriteLine("{0}:   {1} - {2}", AppInstance, fulldt, newline);
                                break;
                        }
                    }
                    sw.Flush();
                    stream.Flush(true);
                    sw.Close();
                    stream.Close();
                }
                return;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Log file output error: {ex.Message}", "Log file failure", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            finally
            {
                stream?.Dispose();
            }
        }

        /// <summary>
        /// Writes out a single line of text to the log file, setting up the log first if necessary.
        /// </summary>
        public static void Log(string logmessage, ELogPriority priority = ELogPriority.Information, Guid? instanceGuid = null)
        {
            // Passing a Guid changes the instance prefix for this and all later lines.
            if (instanceGuid != null)
            {
                SetupInstanceID(instanceGuid ?? Guid.Empty);
            }
            if(!_LogActive)
            {
                SetupLog();
            }
            AppendLog(logmessage, priority, _filepath);
        }

        /// <summary>
        /// Writes out a single line of text and a value to the log file, setting up the log first if necessary.
        /// </summary>
        public static void Log(string logmessage, int ivalue, ELogPriority priority = ELogPriority.Information, Guid? instanceGuid = null)
        {
            if (instanceGuid != null)
            {
                SetupInstanceID(instanceGuid ?? Guid.Empty);
            }
            if (!_LogActive)
            {
                SetupLog();
            }
            string nl = $"{logmessage} {ivalue.ToString()}";
            AppendLog(nl, priority, _filepath);
        }

        /// <summary>
        /// Writes out a single line of text and a string value to the log file, setting up the log first if necessary.
        /// </summary>
        public static void Log(string logmessage, string svalue, ELogPriority priority = ELogPriority.Information, Guid? instanceGuid = null)
        {
            if (instanceGuid != null)
            {
                SetupInstanceID(instanceGuid ?? Guid.Empty);
            }
            if (!_LogActive)
            {
                SetupLog();
            }
            // A null svalue throws here before anything is written.
            string nl = $"{logmessage} {svalue.ToString()}";
            AppendLog(nl, priority, _filepath);
        }

        /// <summary>
        /// Writes out a single line of text and a value to the log file, setting up the log first if necessary.
        /// </summary>
        public static void Log(string logmessage, float fvalue, ELogPriority priority = ELogPriority.Information, Guid? instanceGuid = null)
        {
            if (instanceGuid != null)
            {
                SetupInstanceID(instanceGuid ?? Guid.Empty);
            }
            if (!_LogActive)
            {
                SetupLog();
            }
            string nl = $"{logmessage} {fvalue.ToString()}";
            AppendLog(nl, priority, _filepath);
        }

        /// <summary>
        /// Writes out a single line of text and a double value to the log file, setting up the log first if necessary.
        /// </summary>
        public static void Log(string logmessage, double dvalue, ELogPriority priority = ELogPriority.Information, Guid? instanceGuid = null)
        {
            if (instanceGuid != null)
            {
                SetupInstanceID(instanceGuid ?? Guid.Empty);
            }
            if (!_LogActive)
            {
                SetupLog();
            }
            string nl = $"{logmessage} {dvalue.ToString()}";
            AppendLog(nl, priority, _filepath);
        }

        /// <summary>Writes out an exception to the log file</summary>
        private static void OutputException(Exception e)
        {
            // Message and stack trace are written as Information lines, each with the instance
            // prefix.
            if (!string.IsNullOrEmpty(e.Message))
            {
                Log(e.Message);
            }
            if (!string.IsNullOrEmpty(e.StackTrace))
            {
                Log("Stack Trace...");
                Log(e.StackTrace);
            }
        }

        /// <summary>
        /// Writes out an exception and all of it's nested exceptions to the log file.  Also writes out some basic
        /// system information.
        /// </summary>
        public static void LogException(Exception e)
        {
            if (!_LogActive)
            {
                SetupLog();
            }
            ELogPriority priority = ELogPriority.Error;
            string timefmt = "{0}  {1}";
            string fulldt = string.Format(timefmt, DateTime.Now.Date.ToShortDateString(), DateTime.Now.ToLongTimeString());

            // Writing the Error line first places the error banner before the details.
            Log($"An exception occurred.", priority);
            Log($"Application: {SystemInfo.ApplicationName()} / Version: {SystemInfo.ApplicationVersion()}", ELogPriority.Information);
            // The instance and time are put inside the text itself because Information lines carry
            // no timestamp.
            Log($"{AppInstance}:   {fulldt} - Physical memory mapped to process content: {SystemInfo.GetMappedPhysicalMem()} mb", ELogPriority.Information);
            OutputException(e);
            if (e.InnerException != null)
            {
                Exception inner = e.InnerException;
                // The chain is walked to the innermost exception, and each level is written in
                // turn.
                while (inner != null)
                {
                    OutputException(inner);
                    inner = inner.InnerException;
                }
            }
            // Closes the entry with an Error record holding an empty line as a trailer.
            AppendLog("", priority, _filepath);
        }

        /// <summary>
        /// Writes out an exception and all of it's nested exceptions to the log file.  Also writes out some basic
        /// system information.
        /// </summary>
        public static void LogException(Exception e, string errorCode)
        {
            if (!_LogActive)
            {
                SetupLog();
            }
            ELogPriority priority = ELogPriority.Error;
            string timefmt = "{0}  {1}";
            string fulldt = string.Format(timefmt, DateTime.Now.Date.ToShortDateString(), DateTime.Now.ToLongTimeString());

            Log($"A {errorCode} d/b exception occurred.", priority);
            Log($"Application: {SystemInfo.ApplicationName()} / Version: {SystemInfo.ApplicationVersion()}", ELogPriority.Information);
            Log($"{AppInstance}:   {fulldt} - Physical memory mapped to process content: {SystemInfo.GetMappedPhysicalMem()} mb", ELogPriority.Information);
            OutputException(e);
            if (e.InnerException != null)
            {
                Exception inner = e.InnerException;
                while (inner != null)
                {
                    OutputException(inner);
                    inner = inner.InnerException;
                }
            }
            AppendLog("", priority, _filepath);
        }

        /// <summary>
        /// Sets up a transfer log.  While this is used, messages can be output to the transfer log as well as the
        /// general log.  The transfer log is recreated for each transfer and remains active until it is
        /// explicitly shut down; subsequent writes to the transfer log are ignored (but still go to the general log).
        /// </summary>
        public static void SetupXferLog(string fenvalixFilePath, string otherFilePath, EDataTransferType dataTransferType)
        {
            // A second setup while one is active is ignored, so the first transfer's file keeps
            // being written.
            if (_XferLogActive)
            {
                return;
            }
            FileStream stream = null;
            try
            {
                if (string.IsNullOrEmpty(_xferfilepath))
                {
                    _xferfilepath = SystemInfo.FenvalixProgDataPath(true) + XferLogFilename;
                }
                // The previous transfer's log is always deleted, so only the latest transfer is
                // kept.
                if (File.Exists(_xferfilepath))
                {
                    // Remove the log
                    File.Delete(_xferfilepath);
                }
                string timefmt = "{0}  {1}";
                string fulldt = string.Format(timefmt, DateTime.Now.Date.ToShortDateString(), DateTime.Now.ToLongTimeString());
                // Open a file to write to. 
                stream = new FileStream(_xferfilepath, FileMode.OpenOrCreate);
                using (StreamWriter sw = new StreamWriter(stream))
                {
                    sw.WriteLine("{0} - Transfer Log Initialized", fulldt);
                    sw.WriteLine("{0} - CLR Version: {1}", fulldt, SystemInfo.CLRVersion());
                    sw.WriteLine("{0} - Application: {1}  Version: {2}", fulldt, SystemInfo.ApplicationName(), SystemInfo.ApplicationVersion());
                    sw.WriteLine();
                    sw.WriteLine("{0} - Fenvalix file current open: {1}", fulldt, fenvalixFilePath);
                    // Any other transfer type writes no source or target line.
                    switch (dataTransferType)
                    {
                        case EDataTransferType.Full:
                            sw.WriteLine("{0} - Merging all data from: {1}", fulldt, otherFilePath);
                            break;
                        case EDataTransferType.Partial:
                            sw.WriteLine("{0} - Merging some data from: {1}", fulldt, otherFilePath);
                            break;
                        case EDataTransferType.Import:
                            sw.WriteLine("{0} - Importing data from: {1}", fulldt, otherFilePath);
                            break;
                        case EDataTransferType.Export:
                            sw.WriteLine("{0} - Exporting data to: {1}", fulldt, otherFilePath);
                            break;
                        case EDataTransferType.DocExport:
                            sw.WriteLine("{0} - Exporting data to: {1}", fulldt, otherFilePath);
                            break;
                        case EDataTransferType.Read:
                            sw.WriteLine("{0} - Reading data from: {1}", fulldt, otherFilePath);
                            break;
                    }
                    sw.Flush();
                    stream.Flush(true);
                    sw.Close();
                    stream.Close();
                }
                // Set only after the header is written, so a failed setup leaves transfer messages
                // going to the general log only.
                _XferLogActive = true;
                return;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Transfer Log file output error: {ex.Message}", "Log file failure", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }
            finally
            {
                stream?.Dispose();
            }
        }

        /// <summary>Write out a string to the transfer log, if active, to the general log as well</summary>
        public static void XLog(string logmessage, ELogPriority priority = ELogPriority.Information)
        {
            if (_XferLogActive)
            {
                AppendLog(logmessage, priority, _xferfilepath);
            }
            // The general log always receives the message, whether or not a transfer log is
            // active.
            Log(logmessage, priority);
        }

        /// <summary>
        /// Writes out a single line of text and a value to the transfer log, if active, and the general log.
        /// </summary>
        public static void XLog(string logmessage, int ivalue, ELogPriority priority = ELogPriority.Information)
        {
            if (_XferLogActive)
            {
                string nl = $"{logmessage} {ivalue.ToString()}";
                AppendLog(nl, priority, _xferfilepath);
            }
            Log(logmessage, ivalue, priority);
        }

        /// <summary>Shutdown the transfer log</summary>
        public static void EndXLog(string finalStatus = "")
        {
            if (_XferLogActive)
            {
                // The closing lines are written before the flag is cleared so they still reach the
                // transfer log.
                XLog(finalStatus);
                XLog("End of Transfer Log");
                _XferLogActive = false;
            }
        }

        /// <summary>Open an outside application to view the log file</summary>
        public static void ViewLog(string filepath)
        {
            // The shell opens the file with whatever application is associated with its type;
            // empty paths are ignored.
            if (!string.IsNullOrEmpty(filepath))
            {
                Process process = new Process
                {
                    EnableRaisingEvents = false,
                    StartInfo = { FileName = filepath }
                };
                process.Start();
            }
        }
    }
}
