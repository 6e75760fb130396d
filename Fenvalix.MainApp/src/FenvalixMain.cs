/*
 * Application entry point that allows only one running instance per session, using a named mutex
 * in the `Local\` namespace. The first instance records its startup thread, then creates and runs
 * the WPF `App`. A later instance only writes a warning to the Windows Application event log and
 * exits, ignoring any logging failure.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Threading;
using System.Threading;
using DevExpress.Xpf.Accordion;
using DevExpress.Xpf.Charts;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Docking;

namespace Fenvalix.MainApp
{
    static public class FenvalixMain
    {
        /// <summary>
        /// A new GUID is generated on each process start.
        /// </summary>
        public static Guid AppInstance = System.Guid.NewGuid();  // GUID representing the runtime instance of this app object
        public static string CommandParameter = "";
        public static int DefaultToolTipDuration = 30000;
        public static bool InitialDisplay = false;

        private static Thread _startupThread = null;
        private static Mutex _mutex = null;

        [STAThread()]
        public static void Main(string[] args)

            {
                if (IsFirstInstance())
                {
                    // Stored so `ReleaseMutex` can check it is called on this thread, because a
                    // mutex can only be released by the thread that owns it.
                    _startupThread = System.Threading.Thread.CurrentThread;
                    var app = new Fenvalix.MainApp.App();
                    app.InitializeComponent();
                    app.Run();
                }
                else
                {
                try
                {
                    using (var appLog = new EventLog("Application"))
                    {
                        appLog.Source = "Application";
                        // Written with event id 101 and category 1.
                        appLog.WriteEntry("Fenvalix:  Attempt to start second instance was cancelled.", EventLogEntryType.Warning, 101, 1);
                    }
                }
                catch (Exception)
                {
                }

            }
            }
        public static bool IsFirstInstance()
        {
            try
            {
                // `WaitOne` with a zero timeout never blocks: it returns true when this thread
                // owns the mutex and false when another process holds it.
                _mutex = new Mutex(true, "Local\\FenvalixApp40");
                return _mutex.WaitOne(TimeSpan.Zero, false);
            }
            catch (AbandonedMutexException)
            {
                // Another process terminated while holding the mutex
                // You could still treat this as first instance
                return _mutex != null;
            }
            catch (Exception ex)
            {
                // Logger is not available at startup
                using (var appLog = new EventLog("Application"))
                {
                    appLog.Source = "Application";
                    appLog.WriteEntry("Fenvalix: Mutex check error.  " + ex.Message, EventLogEntryType.Error);
                }
                // Any other error counts as "not first", so `Main` starts no application.
                return false;
            }
        }

        public static bool IsRunningOnStartupThread()
        {
            return (Thread.CurrentThread == _startupThread);
        }

        public static void ReleaseMutex()
        {
            // On any thread other than the startup thread, or once the mutex is already cleared,
            // nothing happens.
            if (IsRunningOnStartupThread() & _mutex != null)
            {
                try
                {
                    // A failed release is ignored so the handle is still closed, disposed and
                    // cleared.
                    _mutex.ReleaseMutex();
                }
                catch (System.Exception)
                {
                }
                _mutex.Close();
                _mutex.Dispose();
                _mutex = null;
            }
        }
    }

}
