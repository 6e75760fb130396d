using System;
using System.IO;
using System.Linq;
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
    }
}
