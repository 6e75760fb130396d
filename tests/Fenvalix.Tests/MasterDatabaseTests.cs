using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Serialization;
using System.Runtime.Remoting.Proxies;
using Fenvalix.Common;
using Fenvalix.DataService;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// New file and open file through SQLiteDataService, made as ViewModelLocator makes it, over the
    /// master database Fenvalix5D.dbm that the build puts beside the test output. Files live in a
    /// temporary folder. In the DataAccess collection: LogUtil.SetupLog races when test classes log first at once.
    /// </summary>
    [Collection("DataAccess")]
    public class MasterDatabaseTests : NewFileTests
    {
        // Each test makes or opens its file.
        public MasterDatabaseTests() : base("fenvalix-master-") { }

        /// <summary>
        /// The ConfigService the program registers, over fresh default options saved in the temporary
        /// folder. Its constructor is skipped: reading a saved options file sets ThemeName, whose
        /// setter applies the theme through WPF's Application.Current, which cannot run under Mono.
        /// </summary>
        internal static ConfigService Config(string dir, IFenvalixDialogService dialogService)
        {
            var config = (ConfigService)FormatterServices.GetUninitializedObject(typeof(ConfigService));
            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            typeof(ConfigService).GetField("_configFilePath", flags).SetValue(config, Path.Combine(dir, "FenvalixConfig.options"));
            typeof(ConfigService).GetField("_dialogService", flags).SetValue(config, dialogService);
            config.Options = new FenvalixOptions();
            return config;
        }

        [Fact]
        public void NewDatabaseIsACopyOfTheMasterThatOpensAndIsNotOverwrittenUnasked()
        {
            string path = Path.Combine(dir, "family.clz");

            Assert.True(service.CreateNewDatabase(path, false));
            Assert.True(service.FenvalixDBReady());
            Assert.Equal(path, service.GetDbPath());
            Assert.Equal(SQLiteDataService.MASTER_CLOOZDBVERSION, service.GetDataAccess().GetDBVersion());
            Assert.DoesNotContain(dialogProxy.Calls, c => c.StartsWith("ShowYesNoMessage"));

            service.GetDataAccess().SetSystemValue("MARK", "kept");
            dialogProxy.Yes = false;
            Assert.False(service.CreateNewDatabase(path, false));
            Assert.Contains(dialogProxy.Calls, c => c.StartsWith("ShowYesNoMessage") && c.Contains(path));
            Assert.Equal("kept", service.GetDataAccess().GetSystemValue("MARK"));
        }

        [Fact]
        public void OpenExistingDatabaseOpensTheFileAndPutsItFirstInTheRecentFiles()
        {
            string path = Path.Combine(dir, "existing.clz");
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fenvalix5D.dbm"), path);

            Assert.True(service.OpenExistingDatabase(true, path));
            Assert.True(service.FenvalixDBReady());
            Assert.Equal(path, service.GetDbPath());
            Assert.Equal(path, service.GetMostRecentFiles().First());
        }

        [Fact]
        public void MergingTwoPersonsMovesTheResearchLinksOfTheMergedOne()
        {
            Assert.True(service.CreateNewDatabase(Path.Combine(dir, "merge.clz"), false));
            // TARGETTYPE 1 (Person), as the import writes a person target.
            long id = service.GetDataAccess().InsertRecord(new Fenvalix.DataAccess.RESEARCHTARGETLINK { RESEARCHOBJECTIVEID = 1, TARGETID = 5, TARGETTYPE = (int)EResearchTargetType.Person });

            Assert.True(service.RelinkSubject(5, 6, ESubjectType.Person));
            Assert.Equal(6, service.GetDataAccess().GetRecord<Fenvalix.DataAccess.RESEARCHTARGETLINK>(id).TARGETID);
        }

        /// <summary>
        /// Answers as Fenvalix.Common's MockDialogService does (Yes/OK, no file chosen), but records
        /// each call and can answer No to Yes/No questions; the mock itself is internal to
        /// Fenvalix.Common and cannot say No.
        /// </summary>
        internal class Dialogs : RealProxy
        {
            public readonly List<string> Calls = new List<string>();
            public bool Yes = true;

            public Dialogs() : base(typeof(IFenvalixDialogService)) { }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                Calls.Add(call.MethodName + ": " + string.Join(" | ", call.InArgs));
                Type type = ((MethodInfo)call.MethodBase).ReturnType;
                object answer = call.MethodName == "ShowYesNoMessage" ? Yes : type == typeof(bool) ? true : type == typeof(string) ? "" : (object)null;
                return new ReturnMessage(answer, null, 0, call.LogicalCallContext, call);
            }
        }
    }
}
