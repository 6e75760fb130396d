/*
 * Checks rules shared across the program with xUnit facts: pick-list and label helpers, GUID
 * formatting, the SimpleIoc container behind ServiceLocator, the zip backup service and its
 * pruning of old backups, file-error classification, folder listing, transfer-rule trees, export
 * and family-number rules, image-viewer command bindings, shutdown voting and date phrases.
 * Several facts touch static state, namely ServiceLocator's provider and Messenger.Default. Each
 * test that registers a messenger recipient unregisters it in a finally block so later tests are
 * not reached. The backup facts wait on messenger results that BackupService sends from its own
 * work, so they block on an event with a timeout rather than reading a return value.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Threading;
using CommonServiceLocator;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Xunit;

namespace Fenvalix.Tests
{
    public class CommonRulesTests
    {
        [Fact]
        public void EarlyCensusIsKnownByItsTemplateCode()
        {
            Assert.True(CensusHelpers.IsEarlyCensus(Constants.Generic_HeadHousehold_Template));
            // The next code above the generic head-of-household template is not early census, so
            // this pins the boundary at that exact code.
            Assert.False(CensusHelpers.IsEarlyCensus(Constants.Generic_HeadHousehold_Template + 1));
        }

        [Fact]
        public void PickListsShowLabelsAndOnlyTheListedMembers()
        {
            // A member's label can differ from its name: Building shows "Real Estate".
            Assert.Equal("Real Estate", ESubjectType.Building.GetLabel());
            Assert.Equal("Vehicle", ESubjectType.Vehicle.GetLabel());
            // The pick list starts with an "ALL" entry and leaves out Vehicle, although Vehicle is
            // a member (it is labelled above), so only the listed members appear.
            Assert.Equal(new[] { "ALL", "Person", "Business", "Building", "Ship", "Artifact" },
                EnumBindingExt.GetEnumList<ESubjectType>().Select(b => b.Name));
            Assert.Equal(new[] { "High", "Medium", "Low", "None" }, EnumBindingExt.GetEnumListByDesc<EReportPriority>().Select(b => b.Name));
        }

        [Fact]
        public void FormattedGuidsGetHyphensInTheEightFourFourFourTwelveLayout()
        {
            // The 32 hex digits are split 8-4-4-4-12 with four hyphens, giving 36 characters.
            Assert.Equal("01234567-89AB-CDEF-0123-456789ABCDEF", UIDUtils.GetFormattedGUIDs("0123456789ABCDEF0123456789ABCDEF", true));
        }

        // A service and two view models registered and resolved the way ViewModelLocator does it.
        public interface IGreetingService { string Greet(); }
        public class GreetingService : IGreetingService { public string Greet() { return "hello"; } }
        /// <summary>
        /// This class has a single constructor, so the container must build and pass an
        /// IGreetingService itself.
        /// </summary>
        public class GreetingViewModel
        {
            public IGreetingService Service { get; }
            public GreetingViewModel(IGreetingService service) { Service = service; }
        }
        /// <summary>
        /// With two constructors the container needs the PreferredConstructor mark; the Service
        /// check below shows the marked one was used rather than the empty one.
        /// </summary>
        public class TwoConstructorViewModel
        {
            public IGreetingService Service { get; }
            public TwoConstructorViewModel() { }
            [PreferredConstructor]
            public TwoConstructorViewModel(IGreetingService service) { Service = service; }
        }

        [Fact]
        public void SimpleIocCreatesViewModelsWithTheirServicesThroughTheServiceLocator()
        {
            SimpleIoc ioc = new SimpleIoc();
            // The provider is static, so every later ServiceLocator.Current call in the test run
            // reaches this container.
            ServiceLocator.SetLocatorProvider(() => ioc);
            ioc.Register<IGreetingService, GreetingService>();
            // Registering the same interface and class a second time is accepted; only a different
            // class for the interface throws, as the last assert shows.
            ioc.Register<IGreetingService, GreetingService>();
            ioc.Register<GreetingViewModel>();
            ioc.Register<TwoConstructorViewModel>();

            GreetingViewModel vm = ServiceLocator.Current.GetInstance<GreetingViewModel>();
            // An unkeyed request returns the same instance each time: one instance per key.
            Assert.Same(vm, ServiceLocator.Current.GetInstance<GreetingViewModel>());
            Assert.Same(ioc.GetInstance<IGreetingService>(), vm.Service);
            Assert.Same(vm.Service, ioc.GetInstance<TwoConstructorViewModel>().Service);

            // One instance per key; forgetting one makes its key build a new one.
            GreetingViewModel keyed = ioc.GetInstance<GreetingViewModel>("KeyDocument");
            Assert.NotSame(vm, keyed);
            // Two instances exist so far: the default one and the one under "KeyDocument".
            Assert.Equal(2, ioc.GetAllCreatedInstances<GreetingViewModel>().Count());
            // Unregistering by instance drops that instance only, so the key builds a fresh object
            // on its next request.
            ioc.Unregister(keyed);
            Assert.NotSame(keyed, ioc.GetInstance<GreetingViewModel>("KeyDocument"));
            keyed = ioc.GetInstance<GreetingViewModel>("KeyDocument");
            ioc.Unregister<GreetingViewModel>("KeyDocument");
            Assert.NotSame(keyed, ioc.GetInstance<GreetingViewModel>("KeyDocument"));
            // Removing keyed instances leaves the default instance in place.
            Assert.Same(vm, ioc.GetInstance<GreetingViewModel>());

            // Unregistering the type leaves nothing to resolve until it is registered again.
            ioc.Unregister<GreetingViewModel>();
            // Through ServiceLocator a type with no registration fails with ActivationException.
            Assert.Throws<ActivationException>(() => ServiceLocator.Current.GetInstance<GreetingViewModel>());
            ioc.Register<GreetingViewModel>();
            // Registering the type again starts it afresh, so the old default instance is not
            // returned.
            Assert.NotSame(vm, ServiceLocator.Current.GetInstance<GreetingViewModel>());
            // A different implementation for an interface that is already registered is refused
            // with InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => ioc.Register<IGreetingService, OtherGreetingService>());
        }
        public class OtherGreetingService : IGreetingService { public string Greet() { return "hi"; } }

        [Fact]
        public void BackupServiceZipsAFileAndRestoresIt()
        {
            // A unique folder per run keeps this test apart from other runs and from leftover
            // files.
            string dir = Path.Combine(Path.GetTempPath(), "fenvalix-backup-" + Guid.NewGuid().ToString("N"));
            string restoreDir = Path.Combine(dir, "restore");
            Directory.CreateDirectory(restoreDir);
            string src = Path.Combine(dir, "Family.fdb");
            File.WriteAllText(src, "family data");
            string zip = Path.Combine(dir, "Family.zip");
            BackupSvcResultMessage result = null;
            // An AutoResetEvent clears itself on each wait, so the second wait below needs the
            // unzip result and cannot pass on the earlier zip result.
            AutoResetEvent done = new AutoResetEvent(false);
            object recipient = new object();
            // View models of earlier tests stay registered for this message; a new messenger forgets
            // them. A backup that an earlier test's import started may still report: only this
            // folder's results count.
            Messenger.Default = new Messenger();
            Messenger.Default.Register<BackupSvcResultMessage>(recipient, m => { if (m.ResultingFilePath?.StartsWith(dir) == true) { result = m; done.Set(); } });
            try
            {
                BackupService backup = new BackupService(null);
                backup.StartZipAction(src, zip);
                // The 20-second bound turns a missing result into a failed assert instead of a
                // hung test.
                Assert.True(done.WaitOne(20000));
                Assert.True(result.IsSuccessful, result.Exception?.ToString());
                Assert.Equal(zip, result.ResultingFilePath);
                // The archive stores only the file's name, with no folder part.
                Assert.Equal(new[] { "Family.fdb" }, backup.GetArchiveFileName(zip));
                // ZipCompleted sends the result before it ends; the operation is None once it has ended.
                Assert.True(SpinWait.SpinUntil(() => backup.GetCurrentBackupOperation() == EBackupSvcOperation.None, 20000));

                backup.StartUnZipAction(zip, restoreDir, true);
                Assert.True(done.WaitOne(20000));
                Assert.True(result.IsSuccessful, result.Exception?.ToString());
                // Unzipping writes the entry under its stored name inside the target folder.
                Assert.Equal(Path.Combine(restoreDir, "Family.fdb"), result.ResultingFilePath);
                Assert.Equal("family data", File.ReadAllText(result.ResultingFilePath));
            }
            finally
            {
                // The recipient is removed before the folder is deleted, so a late result from
                // this backup reaches no handler.
                Messenger.Default.Unregister<BackupSvcResultMessage>(recipient);
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void BackupCountKeepsTheNewestStampedBackupsOfTheFileOnly()
        {
            string dir = Path.Combine(Path.GetTempPath(), "fenvalix-prune-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                BackupService backup = new BackupService(null);
                string[] stamped = { "Family 2024-01-01 100000.zip", "Family 2024-01-02 100000.zip", "Family 2024-01-03 100000.zip" };
                for (int i = 0; i < stamped.Length; i++)
                {
                    string path = Path.Combine(dir, stamped[i]);
                    File.WriteAllText(path, "");
                    File.SetLastWriteTime(path, new DateTime(2024, 1, i + 1));
                }
                File.WriteAllText(Path.Combine(dir, "Family.zip"), "");
                File.WriteAllText(Path.Combine(dir, "Other 2024-01-01 100000.zip"), "");
                // StampFilename appends the stamp to the name, so its added length plus the four
                // characters of ".zip" gives the stamped tail that the pruning strips off to find
                // each file's base name.
                int tsLen = backup.StampFilename("Family").Length - "Family".Length + ".zip".Length;

                // Room is made for the backup about to be written: with 2 allowed, one stays.
                backup.CheckBackupCount(2, dir, "Family", tsLen, ".zip");

                // The result is sorted ordinally so the check does not depend on the order in
                // which the folder is listed.
                Assert.Equal(new[] { "Family 2024-01-03 100000.zip", "Family.zip", "Other 2024-01-01 100000.zip" },
                    Directory.GetFiles(dir).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray());
                // BackupExists takes the database file name and looks in the folder for a stamped
                // zip of that base name.
                Assert.True(backup.BackupExists("Family.fdb", dir));
                Assert.False(backup.BackupExists("Smith.fdb", dir));
                // A name longer than a stamp is compared whole, not cut by the stamp's length.
                File.WriteAllText(Path.Combine(dir, "Smith Family Database 2024-01-01 100000.zip"), "");
                Assert.True(backup.BackupExists("Smith Family Database.fdb", dir));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void FileAccessErrorsAreClassifiedByLengthThenWin32Code()
        {
            string path = Path.Combine(Path.GetTempPath(), "fenvalix-missing-" + Guid.NewGuid().ToString("N"));
            // With no exception there is nothing to classify, so the result is Unknown.
            Assert.Equal(FileAccessErrorType.Unknown, FileAccessErrorClassifier.Classify(null, path));
            Assert.Equal(FileAccessErrorType.AccessDenied, FileAccessErrorClassifier.Classify(new UnauthorizedAccessException(), path));
            Assert.Equal(FileAccessErrorType.NotFound, FileAccessErrorClassifier.Classify(new FileNotFoundException(), path));
            Assert.Equal(FileAccessErrorType.PathTooLong, FileAccessErrorClassifier.Classify(new UnauthorizedAccessException(), path + new string('x', 260)));
        }

        /// <summary>
        /// The enumerator lists "\\?\" + root, which Mono maps to "/?" + root; a name holding a
        /// backslash cannot be read back through that mapping, so it stands in for an unreadable
        /// entry.
        /// </summary>
        [Fact]
        public void AFolderWithAnUnreadableEntryIsListedInFullOnEveryCall()
        {
            string root = Path.Combine(Path.GetTempPath(), "fenvalix-list-" + Guid.NewGuid().ToString("N"));
            // Runs the command through sh -c and reports whether it exited with code 0; the test
            // needs a POSIX shell.
            Func<string, bool> shell = command => { using (var p = System.Diagnostics.Process.Start("sh", "-c \"" + command + "\"")) { p.WaitForExit(); return p.ExitCode == 0; } };
            // This creates the folder under "/?" with one readable file and one file whose name
            // holds a backslash.
            Assert.True(shell("mkdir -p '/?" + root + "' && touch '/?" + root + "/a.txt' '/?" + root + "/b\\\\c'"));
            try
            {
                var enumerator = new FileSystemEnumerator(new FileSystemEnumerator.Options { EnableLongPaths = true });
                // Only the readable file is counted. The second call must give the same single
                // entry, so the unreadable entry does not cut short or change a later listing.
                Assert.Single(enumerator.GetFiles(root));
                Assert.Single(enumerator.GetFiles(root));
            }
            finally
            {
                // Removes the created tree and then the empty "/?" parent folders that mkdir -p
                // made.
                shell("rm -rf '/?" + root + "'; rmdir '/?" + Path.GetTempPath() + "' '/?'");
            }
        }

        [Fact]
        public void CheckingATransferRuleChecksItsParentsAndUncheckingClearsItsChildren()
        {
            RecordRule subjects = new RecordRule { Text = "Subjects" };
            RecordRule events = new RecordRule { Text = "Events", ParentRule = subjects };
            RecordRule media = new RecordRule { Text = "Media", ParentRule = events };
            // The tree is wired by hand in both directions, ParentRule upward and SubRules
            // downward, because checking walks up and unchecking walks down.
            subjects.SubRules.Add(events);
            events.SubRules.Add(media);

            media.IsChecked = true;
            Assert.True(events.IsChecked);
            Assert.True(subjects.IsChecked);
            // The leaf sits three deep, so its Level is 3.
            Assert.Equal(3, media.Level);

            // Unchecking the root clears every descendant.
            subjects.IsChecked = false;
            Assert.False(events.IsChecked);
            Assert.False(media.IsChecked);
        }

        [Fact]
        public void ExportHasMediaOnlyForIncludedMediaOfIncludedOwners()
        {
            CSyncExport export = new CSyncExport { People = new List<CPerson> { new CPerson { IncMedia = false, Media = new List<MediaRecModel> { new MediaRecModel() } } } };
            export.SourceMedia = new List<MediaRecModel> { new MediaRecModel { Include = false } };
            export.IncSourceMedia = true;
            // The person's media is excluded by IncMedia false, and the only source media item has
            // Include false, so there is nothing to export even with IncSourceMedia true.
            Assert.False(export.HasMedia());

            export.People[0].IncMedia = true;
            // Turning on the owner's IncMedia makes the person's media count.
            Assert.True(export.HasMedia());
            export.People[0].IncMedia = false;
            export.SourceMedia[0].Include = true;
            // A source media item counts when it is included and IncSourceMedia is set.
            Assert.True(export.HasMedia());
        }

        /// <summary>
        /// Each command of the image viewer's view model is run by a button or a key of the viewer.
        /// Both are read from the source tree: the view model's class does not load here once a test
        /// has tried its viewer (a WPF UserControl), the type of its CurrentViewer.
        /// </summary>
        [Fact]
        public void EachImageViewerCommandIsBoundInTheViewer()
        {
            // CallerFilePath supplies this test file's compile-time path, so the sources are found
            // two folders up in Fenvalix.Common/src, wherever the test runs from.
            string Source(string file, [CallerFilePath] string test = "") => File.ReadAllText(Path.Combine(Path.GetDirectoryName(test), "..", "..", "Fenvalix.Common", "src", file));
            string xaml = Source("FenvalixImageViewer.xaml");
            // Captures the name of each public member declared with the fully qualified
            // DelegateCommand type and followed by a space.
            var commands = Regex.Matches(Source("FenvalixImageViewerViewModel.cs"), @"public DevExpress\.Mvvm\.DelegateCommand (\w+) ").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
            // The count is pinned so a command added, dropped or declared another way is noticed.
            Assert.Equal(28, commands.Count);
            // Each command name must appear in the XAML exactly as a Command="{Binding Name}"
            // attribute.
            Assert.Empty(commands.Where(c => !xaml.Contains("Command=\"{Binding " + c + "}\"")));
        }

        [Fact]
        public void ShutdownIsRefusedWhileAScreenOrARunningBackupObjects()
        {
            object editor = new object(), backupScreen = new object();
            bool editorHasChanges = true;
            // Screens take part in shutdown by receiving a reply action under a token. The editor
            // replies with its current change flag, and the backup screen always replies true.
            Messenger.Default.Register<Action<bool>>(editor, "CONFIRMING SHUTDOWN", reply => reply(editorHasChanges));
            Messenger.Default.Register<Action<bool>>(backupScreen, "DELAY SHUTDOWN FOR BACKUP", reply => reply(true));
            try
            {
                // While the editor reports changes, shutdown is refused.
                Assert.False(ShutdownService.RequestShutdown(canShutdown: false));
                editorHasChanges = false;
                // The backup screen still replies true, yet shutdown goes ahead, so the backup
                // token is asked only when a backup is requested.
                Assert.True(ShutdownService.RequestShutdown(canShutdown: false));
                Assert.False(ShutdownService.RequestShutdown(canShutdown: false, requestBackup: true));
            }
            finally
            {
                // Messenger.Default is not replaced in this test, so both recipients must be
                // removed for later tests.
                Messenger.Default.Unregister(editor);
                Messenger.Default.Unregister(backupScreen);
            }
        }

        [Fact]
        public void AMarriageGivesItsNumberOnlyToTheFamilyWhereBothSpousesAreParents()
        {
            // The husband and wife each appear in an earlier family and together as parents in the
            // couple.
            Family hisEarlierFamily = new Family("Smith", "Brown", 0), herEarlierFamily = new Family("Green", "Jones", 0), couple = new Family("Smith", "Jones", 0);
            hisEarlierFamily.Add(new FamilyMember("1", "John", "Smith", "", "", 10, "", "", "Parent", "M"));
            herEarlierFamily.Add(new FamilyMember("2", "Mary", "Jones", "", "", 20, "", "", "Parent", "F"));
            couple.Add(new FamilyMember("1", "John", "Smith", "", "", 10, "", "", "Parent", "M"));
            couple.Add(new FamilyMember("2", "Mary", "Jones", "", "", 20, "", "", "Parent", "F"));
            CSyncExport export = new CSyncExport { FamilyList = new FamilyLists { hisEarlierFamily, herEarlierFamily, couple } };

            // The first two arguments are the spouses' numbers and the third is the marriage
            // number to give out.
            export.UpdateMRIN(10, 20, 5);

            // Only the family holding both spouses as parents gets 5, and the earlier families
            // keep 0.
            Assert.Equal(new long[] { 0, 0, 5 }, new[] { hisEarlierFamily.MRIN, herEarlierFamily.MRIN, couple.MRIN });
        }

        [Fact]
        public void DatePhrasesPrivateAndUnknownAreReadAndShownAsThemselves()
        {
            EDateModifier modifier = EDateModifier.dmNone;
            string name = "";
            // The phrase is read without regard to case ("Private", then "unknown") and sets the
            // modifier through the ref argument.
            Assert.True(ClzDateResources.IsPrefixPhrase("Private", ref modifier, ref name));
            Assert.Equal(EDateModifier.dpPrivate, modifier);
            // The full form of the private modifier is written in lower case.
            Assert.Equal("private", ClzDateResources.GetModifierString(modifier, EDateNameFormat.Full));
            Assert.True(ClzDateResources.IsPrefixPhrase("unknown", ref modifier, ref name));
            Assert.Equal(EDateModifier.dpUnknown, modifier);
        }
    }
}
