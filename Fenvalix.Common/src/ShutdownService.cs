/*
 * Coordinates application exit through DevExpress Messenger broadcasts. Listeners can veto the
 * shutdown, can delay it for a running backup, and are told when closing goes ahead.
 * RequestShutdown returns true when nothing vetoed. It calls Application.Current.Shutdown only
 * when canShutdown is also true, and the ShutdownInProgress flag keeps that call to at most once
 * per process.
 */
using DevExpress.Mvvm;
using Newtonsoft.Json;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    public static class ShutdownService
    {
        #region Private data members
        private static bool ShutdownInProgress;
        #endregion

        public static bool UnstableShutdownInProgress;

        public static bool RequestShutdown(bool canShutdown, bool requestBackup = false)
        {
            bool shouldAbortShutdown = false;
            // Check if clients confirms shutdown
            LogUtil.Log($"Application starting shutdown at {DateTime.Now}...");
            // Each recipient registered for this token receives the callback and can pass true to
            // veto. Results are ORed, so a single veto is enough. The flag is read right after
            // Send returns, so a veto counts only if it is given during delivery.
            Messenger.Default.Send<Action<bool>>((bool shouldWait) => shouldAbortShutdown |= shouldWait, "CONFIRMING SHUTDOWN");
            if (!shouldAbortShutdown && requestBackup)
            {
                bool shouldWaitForBackup = false;
                // Check if backing up data is active
                Messenger.Default.Send<Action<bool>>((bool shouldWait) => shouldWaitForBackup |= shouldWait, "DELAY SHUTDOWN FOR BACKUP");
                shouldAbortShutdown = shouldWaitForBackup;
            }
            if (!shouldAbortShutdown & canShutdown)
            {
                // Confirm the shutdown by sending a message.
                string msg = $"APPLICATION CLOSING";
                Messenger.Default.Send(msg);
                LogUtil.Log($"Application has shutdown at {DateTime.Now}");
                // Shutdown the service
                if (canShutdown && !ShutdownInProgress)
                {
                    // Shutdown the application
                    ShutdownInProgress = true;
                    Application.Current.Shutdown();
                }
            }
            else if (shouldAbortShutdown)
            {
                LogUtil.Log($"Application shutdown aborted at {DateTime.Now}");
            }
            else
            {
                // Reached when nothing vetoed but canShutdown is false; the method returns true
                // without shutting down.
                LogUtil.Log($"Application cleared for shutdown at {DateTime.Now}");
            }
            return !shouldAbortShutdown;
        }
    }
}
