using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// Jobs of the program (008) through its view models, with the services the program registers.
    /// In the DataAccess collection, as MasterDatabaseTests (LogUtil.SetupLog races).
    /// </summary>
    [Collection("DataAccess")]
    public class MainAppTests : NewFileTests
    {
        // The panels stay registered with the messenger; Dispose gives it a new one.
        public MainAppTests() : base("fenvalix-mainapp-", freshMessenger: true) { }

        [Fact]
        public void LicencePanelShowsTheLicenceInvalidAndRefusesATypedSerial()
        {
            config.Options.SerialNumber = "STORED-SERIAL";

            var panel = new LicenseInfoViewModel(null, dialogs, config);
            Assert.Equal("STORED-SERIAL", panel.SerialNumber);
            Assert.Equal("Your license is invalid.", panel.UpdateStatus);
            Assert.True(panel.StatusVis);
            Assert.False(panel.ApplyNewSerialNumberCommand.CanExecute(null));

            panel.NewSerialText = "1234-5678-9ABC-DEF0";
            Assert.True(panel.ApplyNewSerialNumberCommand.CanExecute(null));
            panel.ApplyNewSerialNumberCommand.Execute(null);

            Assert.Equal("STORED-SERIAL", panel.SerialNumber);
            Assert.Equal("STORED-SERIAL", config.Options.SerialNumber);
            Assert.Equal("Your license is invalid.", panel.UpdateStatus);
            Assert.False(new LicenseService(config, dialogs).LicenseCheck());
        }

        [Fact]
        public void ResearcherPanelSetsTheSelectedResearcherAsCurrent()
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "family.clz"), false));
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Ann Smith" });
            service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Bob Jones" });

            var panel = new ResearcherViewModel(service, dialogs, null);
            Assert.False(panel.SetCurrentResearcherCommand.CanExecute(null));

            panel.SelectedResearcherItem = new RESEARCHERVM(service.GetResearchersList().Single(r => r.NAME == "Bob Jones"));
            Assert.True(panel.SetCurrentResearcherCommand.CanExecute(null));
            panel.SetCurrentResearcherCommand.Execute(null);

            Assert.Equal("Bob Jones", service.GetCurrentResearcher().NAME);
            Assert.Equal(panel.SelectedResearcherItem.RESEARCHERID, service.GetCurrentResearcher().RESEARCHERID);
        }

        /// <summary>
        /// The backup tool's compaction of a file that is not open (its connection closed as
        /// NewFileTests.Dispose closes it: CloseFenvalixDatabase pumps WPF). The backup service zips
        /// on a worker and reports when done; its report is held here until the command has returned.
        /// The compaction waits for that report, so it never changes the file while the zip reads it.
        /// </summary>
        [Fact]
        public void CompactionWaitsUntilTheBackupServiceReportsTheZipDone()
        {
            string path = Path.Combine(dir, "family.clz");
            Assert.True(service.CreateNewDatabase(path, false));
            service.GetDataAccess().GetSQLiteConnection().Dispose();
            config.Options.BackupFolderPath = dir;
            var said = new List<string>();
            var commandDone = new ManualResetEvent(false);
            object recipient = new object();
            Messenger.Default = new Messenger();
            Messenger.Default.Register<UserMessage>(recipient, m => { lock (said) said.Add(m.Message); });
            // ZipCompleted sends this before its result: the zip's report waits for the command.
            Messenger.Default.Register<BusyIndicatorStatusMessage>(recipient, m => { if (!m.IsBusy) commandDone.WaitOne(20000); });

            var tool = new BackupViewModel(service, dialogs, config, new BackupService(dialogs));
            Assert.Equal(path, tool.FilePath);
            Assert.True(tool.PerformCompactionCommand.CanExecute(null));
            tool.PerformCompactionCommand.Execute(null);
            commandDone.Set();

            const string compacted = "Database backup with compaction completed successfully.";
            Assert.True(SpinWait.SpinUntil(() => { lock (said) return said.Contains(compacted); }, 20000));
            lock (said) Assert.Equal(new[] { "Backup completed successfully.", compacted }, said);
            Assert.Equal(new[] { "family.clz" }, new BackupService(dialogs).GetArchiveFileName(Directory.GetFiles(dir, "family*.clzbu").Single()));
        }
    }
}
