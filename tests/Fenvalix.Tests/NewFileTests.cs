using System;
using System.IO;
using Fenvalix.Common;
using Fenvalix.DataService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The set-up the test classes over a data service share: a temporary folder, the dialog proxy
    /// (MasterDatabaseTests.Dialogs), the ConfigService over fresh options (MasterDatabaseTests.Config),
    /// a MediaService and the SQLiteDataService that ViewModelLocator registers, and, where a file name
    /// is given, a new file made by CreateNewDatabase in that folder. Dispose does what the class's
    /// own Dispose left before it: a fresh Messenger.Default where asked, the connection, the folder.
    /// </summary>
    public abstract class NewFileTests : IDisposable
    {
        protected readonly string dir;
        private protected readonly MasterDatabaseTests.Dialogs dialogProxy = new MasterDatabaseTests.Dialogs();
        protected readonly IFenvalixDialogService dialogs;
        protected readonly ConfigService config;
        protected readonly MediaService media;
        protected readonly SQLiteDataService service;
        readonly bool freshMessenger;

        /// <param name="folder">The temporary folder's name before its Guid.</param>
        /// <param name="file">The new file made in the constructor; null where the tests make their own.</param>
        /// <param name="freshMessenger">Whether Dispose gives Messenger.Default a new messenger.</param>
        protected NewFileTests(string folder, string file = null, bool freshMessenger = false)
        {
            dir = Path.Combine(Path.GetTempPath(), folder + Guid.NewGuid().ToString("N"));
            this.freshMessenger = freshMessenger;
            Directory.CreateDirectory(dir);
            dialogs = (IFenvalixDialogService)dialogProxy.GetTransparentProxy();
            config = MasterDatabaseTests.Config(dir, dialogs);
            media = new MediaService(dialogs);
            service = new SQLiteDataService(dialogs, config, media);
            if (file != null)
                Assert.True(service.CreateNewDatabase(Path.Combine(dir, file), false));
        }

        public virtual void Dispose()
        {
            // The view models and services stay registered with the messenger; a new one forgets them.
            if (freshMessenger) DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();
            // CloseFenvalixDatabase pumps WPF messages (DBUtils.DoEvents), which cannot run here.
            service.GetDataAccess()?.GetSQLiteConnection()?.Dispose();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }
    }
}
