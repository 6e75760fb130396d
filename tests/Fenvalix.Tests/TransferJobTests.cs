using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The data transfer jobs, from the transfer manager's view model as ViewModelLocator
    /// registers it, through ExtDataService into a new file made by CreateNewDatabase.
    /// Under Mono the WPF steps on this path cannot run: ExtDataService.Initialize names WPF's
    /// OpenFileDialog (Mono cannot compile it), and the wait cursor (Mouse, Cursors), the progress
    /// messages (SendStatusMessage pumps WPF through DBUtils.DoEvents) and the wizard window throw.
    /// So each test makes the calls beneath them in the handler's order; the private steps are
    /// reached by reflection.
    /// </summary>
    [Collection("DataAccess")]
    public class TransferJobTests : NewFileTests
    {
        // The view models and services stay registered with the messenger; Dispose gives it a new one.
        public TransferJobTests() : base("fenvalix-xfer-", "family.clz", freshMessenger: true) { }

        /// <summary>
        /// A GEDCOM 5.5.1 file: John Smith born 12 MAR 1850 in Leeds citing the parish register at
        /// page 12, Mary Jones, their family (married 5 JUN 1875 in Leeds) with their son William.
        /// </summary>
        string WriteGedcom(string name, string sour)
        {
            string path = Path.Combine(dir, name);
            File.WriteAllText(path, string.Join("\r\n", new[] {
                "0 HEAD", "1 SOUR " + sour, "1 GEDC", "2 VERS 5.5.1", "2 FORM LINEAGE-LINKED", "1 CHAR UTF-8",
                "0 @I1@ INDI", "1 NAME John /Smith/", "1 SEX M", "1 BIRT", "2 DATE 12 MAR 1850", "2 PLAC Leeds, Yorkshire, England",
                "2 SOUR @S1@", "3 PAGE p. 12", "1 FAMS @F1@",
                "0 @I2@ INDI", "1 NAME Mary /Jones/", "1 SEX F", "1 FAMS @F1@",
                "0 @I3@ INDI", "1 NAME William /Smith/", "1 SEX M", "1 FAMC @F1@",
                "0 @F1@ FAM", "1 HUSB @I1@", "1 WIFE @I2@", "1 CHIL @I3@", "1 MARR", "2 DATE 5 JUN 1875", "2 PLAC Leeds, Yorkshire, England",
                "0 @S1@ SOUR", "1 TITL Leeds Parish Register", "1 NOTE Baptisms 1840-1860",
                "0 TRLR", "" }));
            return path;
        }

        const BindingFlags Members = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly;

        static MemberInfo Member(Type type, string name)
        {
            for (; type != null; type = type.BaseType)
            {
                MemberInfo member = type.GetMember(name, Members).FirstOrDefault();
                if (member != null) return member;
            }
            throw new MissingMemberException(name);
        }

        static object Get(object o, string name)
        {
            MemberInfo m = Member(o.GetType(), name);
            return m is FieldInfo f ? f.GetValue(o) : ((PropertyInfo)m).GetValue(o);
        }

        static void Set(object o, string name, object value) => ((FieldInfo)Member(o.GetType(), name)).SetValue(o, value);

        static object Call(object o, string name, params object[] args)
        {
            try { return ((MethodInfo)Member(o.GetType(), name)).Invoke(o, args); }
            catch (TargetInvocationException e) { throw e.InnerException; }
        }

        /// <summary>
        /// The transfer manager as DataTransferMgrView's constructor sets it up for a file:
        /// its properties, then InitExternalDataService's ExtDataService.Initialize (OpenExternal),
        /// then Initialize, which builds the rule lists and stops at the RootRecordType setter's
        /// wait cursor; the setter's grid load (ResetGridData) follows.
        /// </summary>
        DataTransferMgrViewModel OpenTransferManager(EFileInterfaceType type, string path, bool exportOnly)
        {
            var manager = new DataTransferMgrViewModel(service, dialogs, config, media, new BackupService(dialogs));
            manager.ExportOnlyMode = exportOnly;
            manager.OtherFilename = path;
            manager.OtherFileType = type;
            manager.FenvalixFilename = service.GetDbPath();
            Set(manager, "_ExtDataService", OpenExternal(type, path, exportOnly, manager));

            Assert.False(manager.Initialize());
            Assert.Contains("Cursors:get_Wait", dialogProxy.Calls.Last());
            dialogProxy.Calls.Clear();
            Set(manager, "_rootRecordType", ESyncType.Subject);
            Call(manager, "ResetGridData");
            return manager;
        }

        /// <summary>
        /// ExtDataService.Initialize for a given path, for a caller (the transfer manager) or none
        /// (the synchronization): the type, the file's link record through ResetTransferStructures
        /// when the file exists (other programs' files checked for the caller only), then the reader,
        /// or for another Fenvalix file its own data service.
        /// </summary>
        ExtDataService OpenExternal(EFileInterfaceType type, string path, bool exportOnly, object sender)
        {
            var external = new ExtDataService(dialogs, service, config, media);
            Set(external, "_fileType", type);
            Set(external, "_exportOnlyMode", exportOnly);
            Set(external, "_externalFilePath", path);
            if (File.Exists(path))
                external.ResetTransferStructures(false, type != EFileInterfaceType.Fenvalix, sender, sender == null);
            if (type == EFileInterfaceType.Fenvalix)
            {
                // Another Fenvalix file is opened with a second data service instead.
                var other = new SQLiteDataService(dialogs, config, media);
                other.SetAsExternalDatabase(true);
                Assert.True(other.SetupOpenExistingDatabase(path, false));
                other.OpenExistingDatabase();
                Assert.True(other.FenvalixDBReady());
                Set(external, "_fenvalix2DataService", other);
                return external;
            }
            Assert.True(external.CreateExternalDBAccess(type, exportOnly, type == EFileInterfaceType.FHist ? "" : path));
            if (type == EFileInterfaceType.FHist)
                OpenFamilyHistorian((cFHDataAccess)external.GetExtOtherDataAccess(), path);
            return external;
        }

        /// <summary>
        /// Family Historian's reader first clears the WPF wait cursor and reminds the user to save
        /// the project; beneath that it opens the file with the GEDCOM reader (called here past the
        /// override) and keeps its path.
        /// </summary>
        void OpenFamilyHistorian(cFHDataAccess reader, string path)
        {
            var gedcomOpen = new System.Reflection.Emit.DynamicMethod("GedcomOpen", typeof(bool), new[] { typeof(cGEDCOMDataAccess), typeof(string) }, GetType().Module, true);
            System.Reflection.Emit.ILGenerator il = gedcomOpen.GetILGenerator();
            il.Emit(System.Reflection.Emit.OpCodes.Ldarg_0);
            il.Emit(System.Reflection.Emit.OpCodes.Ldarg_1);
            il.Emit(System.Reflection.Emit.OpCodes.Call, typeof(cGEDCOMDataAccess).GetMethod("Open"));
            il.Emit(System.Reflection.Emit.OpCodes.Ret);
            Assert.True((bool)gedcomOpen.Invoke(null, new object[] { reader, path }));
            reader.FilePath = path;
        }

        static ExtDataService External(DataTransferMgrViewModel manager) => (ExtDataService)Get(manager, "_ExtDataService");

        static FenvalixTransferObjects Transfers(ExtDataService external, string list) => (FenvalixTransferObjects)Get(external, list);

        /// <summary>
        /// The import command with the persons selected (all of the file's if none): PerformDataImport's rules,
        /// then ExecuteActualImport's SetupImportFromExternal (SetupTransferOfSelectedExtItems: each
        /// person queued, with the sources its information cites), then DoImportFromExternal's
        /// steps in one transaction (DoSubjectsImport, DoRepositoriesImport, DoSourcesImport: the
        /// new records added, the linked ones to update written over theirs; then, when research
        /// planning is asked for, the project, objective, targets and task of each selected source).
        /// The research parameters come from the wizard (ShowResearchImportWizard).
        /// A person already linked to the file is compared as it is queued (AddObject's
        /// VerifyNeedToUpdate); the comparison goes to the transfer manager's conflict window (WPF,
        /// between OnTransferConflict's cursor changes), where the user overwrites, so AddObject
        /// leaves it to update. The comparisons are returned by the file's person IDs.
        /// </summary>
        Dictionary<long, ObservableCollection<Conflict>> Import(DataTransferMgrViewModel manager, Action<DataTransferMgrViewModel, ExtDataService> wizard = null)
        {
            if (manager.SelectedOtherGridItems.Count == 0)
                foreach (DTMGridModelVM person in manager.OtherGridItemsSet)
                    manager.SelectedOtherGridItems.Add(person);
            ObservableCollection<RecordRule> ruleSet = ((List<ObservableCollection<RecordRule>>)Get(manager, "RuleList"))[(int)ESyncType.Subject];
            var rules = new TransferRules
            {
                SelectingType = ESyncType.Subject, RuleSet = ruleSet,
                AlwaysIncludeReposForSources = ruleSet[0].SubRules[0].IsChecked, AlwaysIncludeMedia = ruleSet[1].IsChecked
            };

            ExtDataService external = External(manager);
            Set(external, "IsDirty", true);
            Set(external, "_ImportResearchPlanningItems", ruleSet[0].SubRules[1].IsChecked);
            FenvalixTransferObjects subjects = Transfers(external, "_subjectTransfers");
            var compared = new Dictionary<long, ObservableCollection<Conflict>>();
            foreach (DTMGridModelVM person in manager.SelectedOtherGridItems)
            {
                if (subjects.XferDict.TryGetValue(person.ID, out TransferObj linked) && !linked.WasVerified)
                {
                    linked.WasVerified = true;
                    SUBJECTVM subject = service.GetSubject(linked.CurrentID, 0);
                    linked.SubjectFSFTID = subject.FSFTID;
                    linked.SubjectUIDList = subject.UIDLIST;
                    compared[person.ID] = (ObservableCollection<Conflict>)Call(external, "IdentifySubjectConflicts", person.ID, linked.CurrentID, false, true, null);
                }
                subjects.AddObject(person.ID, true, "", 0);
                if (ruleSet[0].IsChecked)
                    Call(external, "ExpandExternalSubjectWithSources", rules, person.ID, true);
            }
            wizard?.Invoke(manager, external);
            var research = (ResearchImportParameters)Get(manager, "_ResearchImportParams");

            service.GetDataAccess().BeginTransaction();
            foreach (var person in subjects.XferDict.Where(x => x.Value.IsNew || x.Value.NeedsUpdate))
                Assert.True((long?)Call(external, "XferInSubject", person.Key, person.Value.IsNew ? null : person.Value) > 0);
            foreach (var repository in Transfers(external, "_repositoryTransfers").XferDict.Where(x => x.Value.IsNew || x.Value.NeedsUpdate))
                Assert.True((long?)Call(external, "XferInRepositories", repository.Key, repository.Value.IsNew ? null : (long?)repository.Value.CurrentID) > 0);
            foreach (var source in Transfers(external, "_sourceTransfers").XferDict.Where(x => x.Value.IsNew || x.Value.NeedsUpdate))
                Assert.True((long?)Call(external, "XferInSources", source.Key, source.Value.IsNew ? null : (long?)source.Value.CurrentID, rules) > 0);
            if ((bool)Get(external, "_ImportResearchPlanningItems") && research != null)
            {
                var projectID = (long?)Call(external, "SetupProjectForExternalImport", research);
                foreach (long sourceID in research.SelectedSources)
                {
                    TransferObj source = Transfers(external, "_sourceTransfers").XferDict[sourceID];
                    var objectiveID = (long?)Call(external, "SetupResearchObjectiveForExternalImport", source, (long)projectID, research);
                    var targets = Call(external, "SetupResearchTargetForExternalImport", (long)objectiveID, source, research);
                    string search = (string)Call(external, "SetupSearchParamsStr", targets, null);
                    Call(external, "SetupResearchTaskForExternalImport", (long)objectiveID, source, false, research, search);
                }
            }
            service.SaveExternalLinkModel((ExternalLinkModelVM)Get(external, "ExternalLinkModelVM"));
            service.GetDataAccess().CloseTransaction(true);
            // Then the grids are reloaded.
            Call(manager, "ResetFenvalixGridData");
            return compared;
        }

        static List<string> Names(IEnumerable<DTMGridModelVM> grid) => grid.Select(p => p.NameCol2 + " " + p.NameCol1).OrderBy(n => n).ToList();

        /// <summary>
        /// An Ancestral Quest file whose source (record 1) has two citations chained in a ring, the second
        /// leading back to the first, as the reader's file branch ends such a chain: opened in the transfer
        /// manager, the source's persons are looked up as a repository's sources are expanded with theirs.
        /// </summary>
        [Fact]
        public void AncestralQuestSourceWhoseCitationsLeadBackToTheFirstIsRead()
        {
            const int first = 10240, block = 8192;
            string path = WriteAncestralQuest();
            using (var w = new BinaryWriter(File.OpenWrite(path)))
            {
                BinaryWriter At(long pos) { w.BaseStream.Position = pos; return w; }
                At(2048 + 2 * (6 - 1)).Write((short)1); // a block of citations (type 6) and one of sources (7)
                w.Write((short)1);
                At(first + 3).Write(new byte[] { 6, 7 });
                for (int k = 0; k < 2; k++)
                {
                    At(first + 3 * block + 70 * k).Write((byte)'N');
                    At(first + 3 * block + 70 * k + 12).Write(2 - k); // citation 1 leads to 2, 2 back to 1
                }
                At(first + 4 * block + 4).Write(1); // the source's first citation
                At(first + 4 * block + 113).Write((byte)'N');
            }
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.AncQuest, path, false);
            var read = System.Threading.Tasks.Task.Run(() => External(manager).GetExtOtherDataAccess().GetListSubjectIDsFromSourceID(1));
            Assert.True(read.Wait(TimeSpan.FromSeconds(20)), "the source's citations were still being read");
            Assert.Empty(read.Result);
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// A GEDCOM path that does not exist yet, opened for an export (CreateExternalDBAccess opens
        /// it, as ExtDataService.Initialize does a chosen file): the new file is made at that path and
        /// the reader keeps it, so the transfer manager lists its (no) persons.
        /// </summary>
        [Fact]
        public void NewGedcomPathOpenedForExportIsCreatedThere()
        {
            string path = Path.Combine(dir, "new.ged");
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, path, true);
            Assert.True(File.Exists(path));
            Assert.Equal(path, External(manager).GetExtOtherDataAccess().FilePath);
            Assert.Empty(manager.OtherGridItemsSet);
        }

        /// <summary>
        /// The source's fields (its title among them) are not checked: the source field list's
        /// models start with a WPF Thickness, which cannot be made here.
        /// </summary>
        [Fact]
        public void GedcomFileImportedIntoANewFileGivesItsPersonsFamilyBirthAndSource()
        {
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, WriteGedcom("tree.ged", "TEST"), false);
            Assert.Equal(new[] { "John Smith", "Mary Jones", "William Smith" }, Names(manager.OtherGridItemsSet));

            Import(manager);

            Assert.Equal(new[] { "John Smith", "Mary Jones", "William Smith" }, Names(manager.FenvalixGridItemsSet));
            var people = service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.SUBJECT>().ToDictionary(p => p.SEX == "F" ? "Mary" : p.EVENT1DATE != null && p.EVENT1DATE != "" ? "John" : "William");
            Assert.Equal("12 Mar 1850", people["John"].EVENT1DATE);
            Assert.Equal("Leeds, Yorkshire, England", people["John"].EVENT1LOCATION);
            // The family: the partners' marriage, the wife's married name.
            Assert.Equal("5 Jun 1875", people["John"].EVENT2DATE);
            Assert.Equal("5 Jun 1875", people["Mary"].EVENT2DATE);
            Assert.Equal("Smith", people["Mary"].MARRIEDNAMES);
            // The source, brought in by John's citation.
            Fenvalix.DataAccess.SOURCE source = service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.SOURCE>().Single(s => s.SOURCEID > 0);
            Assert.Equal("Baptisms 1840-1860", source.REMARKS);
            Assert.Empty(dialogProxy.Calls.Where(c => !c.Contains("Thickness")));
        }

        /// <summary>
        /// The external files screen's new GEDCOM (ExecuteCreateNewGedcom opens the transfer manager
        /// for GEDCOM in export-only mode with no file), every person selected, then the export
        /// command: the people rules, the output path the save dialog would give, PerformDataExport's
        /// SetupExportToExternal (the link record; each person queued) and DoExportToExternal's
        /// steps (DoSubjectsExport writes each person; there are no sources or repositories to
        /// export), then FlushOutput. The file is read back with the program's GEDCOM reader.
        /// </summary>
        [Fact]
        public void ImportedDatabaseExportedToGedcomReadsBackWithItsPersons()
        {
            Import(OpenTransferManager(EFileInterfaceType.GEDCOM, WriteGedcom("tree.ged", "TEST"), false));
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();
            string output = Path.Combine(dir, "export.ged");

            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, "", true);
            foreach (DTMGridModelVM person in manager.FenvalixGridItemsSet)
                manager.SelectedFenvalixGridItems.Add(person);
            ExtDataService external = External(manager);
            Assert.True(string.IsNullOrEmpty(external.GetExternalFilePath())); // so the command asks for a path
            external.GetExtOtherDataAccess().ExportDataType = "People";
            external.GetExtOtherDataAccess().OutputFilePath = output;

            external.ResetTransferStructures(true, true, null, false);
            Set(external, "IsDirty", true);
            foreach (DTMGridModelVM person in manager.SelectedFenvalixGridItems)
                Transfers(external, "_subjectTransfers").AddObject(person.ID, true, "", 0);
            foreach (string list in new[] { "_subjectTransfers", "_sourceTransfers", "_repositoryTransfers" })
                Transfers(external, list).IsExportMode = true;
            foreach (var person in Transfers(external, "_subjectTransfers").XferDict)
                Call(external, "XferOutSubject", person.Key, person.Value);
            Assert.True(external.GetExtOtherDataAccess().FlushOutput());

            // Opened again in the transfer manager, as the external files screen opens a linked file.
            Assert.Equal(new[] { "John Smith", "Mary Jones", "William Smith" }, Names(OpenTransferManager(EFileInterfaceType.GEDCOM, output, false).OtherGridItemsSet));
            Assert.Empty(dialogProxy.Calls.Where(c => !c.Contains("Thickness")));
        }

        /// <summary>
        /// Files of the other family-tree programs, each opened in the transfer manager: a Family
        /// Tree Maker GEDCOM, a Family Historian GEDCOM (OpenFamilyHistorian) and a small
        /// RootsMagic file (SQLite, made here from SQL).
        /// </summary>
        [Fact]
        public void OtherFamilyTreeFilesListTheirPersons()
        {
            string[] persons = { "John Smith", "Mary Jones", "William Smith" };
            Assert.Equal(persons, Names(OpenTransferManager(EFileInterfaceType.FTM, WriteGedcom("ftm.ged", "FTM"), false).OtherGridItemsSet));

            string fhFile = WriteGedcom("fh.ged", "FAMILY_HISTORIAN");
            var fh = new ExtDataService(dialogs, service, config, media);
            Set(fh, "_fileType", EFileInterfaceType.FHist);
            Set(fh, "_externalFilePath", fhFile);
            fh.ResetTransferStructures(false, true, null, false);
            Assert.True(fh.CreateExternalDBAccess(EFileInterfaceType.FHist, false, ""));
            var reader = (cFHDataAccess)fh.GetExtOtherDataAccess();
            OpenFamilyHistorian(reader, fhFile);
            Assert.Equal(persons, Names(reader.GetDTMGridData(ESyncType.Subject, true, false)));

            string rmFile = Path.Combine(dir, "tree.rmtree");
            using (var file = new Devart.Data.SQLite.SQLiteConnection("Data Source=" + rmFile))
            {
                file.Open();
                file.Execute(@"CREATE TABLE ConfigTable (RecID INTEGER PRIMARY KEY, RecType INTEGER, Title TEXT, DataRec BLOB);
                    CREATE TABLE PersonTable (PersonID INTEGER PRIMARY KEY, UniqueID TEXT, Sex INTEGER, Note TEXT);
                    CREATE TABLE NameTable (NameID INTEGER PRIMARY KEY, OwnerID INTEGER, Surname TEXT, Given TEXT, Prefix TEXT, Suffix TEXT, Nickname TEXT, NameType INTEGER, IsPrimary INTEGER);
                    CREATE TABLE FactTypeTable (FactTypeID INTEGER PRIMARY KEY, Name TEXT);
                    CREATE TABLE PlaceTable (PlaceID INTEGER PRIMARY KEY, Name TEXT);
                    CREATE TABLE EventTable (EventID INTEGER PRIMARY KEY, EventType INTEGER, OwnerType INTEGER, OwnerID INTEGER, FamilyID INTEGER, PlaceID INTEGER, Date TEXT, SortDate INTEGER, IsPrimary INTEGER, Details TEXT);
                    CREATE TABLE FamilyTable (FamilyID INTEGER PRIMARY KEY, FatherID INTEGER, MotherID INTEGER, HusbOrder INTEGER, WifeOrder INTEGER);
                    CREATE TABLE ChildTable (RecID INTEGER PRIMARY KEY, ChildID INTEGER, FamilyID INTEGER);
                    CREATE TABLE SourceTemplateTable (TemplateID INTEGER PRIMARY KEY, Name TEXT, Footnote TEXT, FieldDefs TEXT);
                    CREATE TABLE SourceTable (SourceID INTEGER PRIMARY KEY, Name TEXT, RefNumber TEXT, ActualText TEXT, Comments TEXT, TemplateID INTEGER, Fields BLOB);
                    CREATE TABLE AddressTable (AddressID INTEGER PRIMARY KEY, AddressType INTEGER, Name TEXT, Street1 TEXT, Street2 TEXT, City TEXT, State TEXT, Zip TEXT, Country TEXT, Phone1 TEXT, Phone2 TEXT, Email TEXT, URL TEXT, Note TEXT);
                    CREATE TABLE AddressLinkTable (LinkID INTEGER PRIMARY KEY, OwnerType INTEGER, AddressID INTEGER, OwnerID INTEGER);
                    CREATE TABLE FamilySearchTable (ID INTEGER PRIMARY KEY, rmID INTEGER, fsID TEXT, LinkType INTEGER);
                    INSERT INTO PersonTable VALUES (1, 'A1B2C3D4E5F60718293A4B5C6D7E8F90', 1, ''), (2, 'B1B2C3D4E5F60718293A4B5C6D7E8F90', 2, ''), (3, 'C1B2C3D4E5F60718293A4B5C6D7E8F90', 1, '');
                    INSERT INTO NameTable (OwnerID, Surname, Given, NameType, IsPrimary) VALUES (1, 'Smith', 'John', 0, 1), (2, 'Jones', 'Mary', 0, 1), (3, 'Smith', 'William', 0, 1);
                    INSERT INTO FactTypeTable VALUES (1, 'Birth'), (2, 'Death');
                    INSERT INTO FamilyTable VALUES (1, 1, 2, 0, 0);
                    INSERT INTO ChildTable (ChildID, FamilyID) VALUES (3, 1);");
            }
            Assert.Equal(persons, Names(OpenTransferManager(EFileInterfaceType.RootsMagic, rmFile, false).OtherGridItemsSet));
            Assert.Empty(dialogProxy.Calls.Where(c => !c.Contains("save the Family Historian")));
        }

        /// <summary>
        /// An Ancestral Quest file as its reader (cAQDataAccess) reads it, written sparse: the head, the
        /// Int16 block counts by cluster and record type, and three clusters (cluster c at 10240 + c x 64 MB),
        /// each of a map block (type 11) and a block of twelve individuals (type 2) holding one person,
        /// John Smith in the first, Mary Jones in the second and Ann Brown in the third; their names lie in a names block
        /// (type 18) of the first cluster.
        /// </summary>
        string WriteAncestralQuest()
        {
            const int first = 10240, cluster = 64 << 20, block = 8192, names = first + 2 * block;
            string path = Path.Combine(dir, "tree.aq");
            using (var w = new BinaryWriter(File.Create(path)))
            {
                BinaryWriter At(long pos) { w.BaseStream.Position = pos; return w; }
                void Text(long pos, string text) => At(pos).Write(Encoding.UTF8.GetBytes(text));
                int Name(int k, string text)
                {
                    Text(names + 32 * k, "NAMZ");
                    At(names + 32 * k + 17).Write((short)Encoding.UTF8.GetByteCount(text));
                    Text(names + 32 * k + 19, text);
                    return names + 32 * k;
                }
                w.BaseStream.SetLength(first + 2 * cluster + 2 * block);
                Text(0, "AQ");
                Text(4, "10");
                Text(8, "3600");
                At(20).Write(3);
                At(320).Write(3);
                w.Write(3);
                At(2048 + 2 * (18 - 1)).Write((short)1);
                At(first + 2).Write((byte)18);
                string[][] persons = { new[] { "Smith", "John" }, new[] { "Jones", "Mary" }, new[] { "Brown", "Ann" } };
                for (int c = 0; c < 3; c++)
                {
                    At(2048 + 2 * (40 * c + 2 - 1)).Write((short)1);
                    At(first + c * cluster).Write(new byte[] { 11, 2 });
                    int surname = Name(2 * c, persons[c][0]), given = Name(2 * c + 1, persons[c][1]);
                    At(first + c * cluster + block).Write((byte)'M');
                    At(first + c * cluster + block + 4).Write(surname);
                    w.Write(given);
                }
            }
            return path;
        }

        /// <summary>
        /// An Ancestral Quest file of three clusters opened in the transfer manager: the persons
        /// of the later clusters are numbered on after the blocks of the clusters before (13, 25), and each listed
        /// person is found again by its number, as the subject screen and the link check look it up
        /// (GetExternalPersonByID). A file that is not an Ancestral Quest file is refused, through the
        /// dialog service, as Initialize's CreateExternalDBAccess opens it.
        /// </summary>
        [Fact]
        public void AncestralQuestFileFindsEachListedPersonByItsNumberInEveryCluster()
        {
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.AncQuest, WriteAncestralQuest(), false);
            Assert.Equal(new[] { "Ann Brown", "John Smith", "Mary Jones" }, Names(manager.OtherGridItemsSet));
            Assert.Equal(new long[] { 1, 13, 25 }, manager.OtherGridItemsSet.Select(p => p.ID).OrderBy(id => id));
            foreach (DTMGridModelVM listed in manager.OtherGridItemsSet)
            {
                var person = new CPerson { LinkedID = listed.ID.ToString() };
                Assert.True(External(manager).GetExtOtherDataAccess().GetExternalPersonByID(person), listed.NameCol2);
                Assert.Equal(listed.NameCol2 + " " + listed.NameCol1, person.Given + " " + person.Surname);
            }
            Assert.Empty(dialogProxy.Calls);

            var other = new ExtDataService(dialogs, service, config, media);
            Assert.False(other.CreateExternalDBAccess(EFileInterfaceType.AncQuest, false, WriteGedcom("tree.ged.aq", "TEST")));
            Assert.StartsWith("ShowErrorMessage: This is not a properly formatted Ancestral Quest file. | ", dialogProxy.Calls.Single());
        }

        /// <summary>
        /// An Ancestral Quest file whose John Smith still points to his marriage (record 1), which the
        /// file no longer holds (deleted): opened in the transfer manager, its persons are listed.
        /// </summary>
        [Fact]
        public void AncestralQuestPersonWhoseMarriageIsGoneIsListed()
        {
            string path = WriteAncestralQuest();
            using (var w = new BinaryWriter(File.OpenWrite(path)))
            {
                w.BaseStream.Position = 10240 + 8192 + 512; // John's marriage pointer
                w.Write(1);
            }
            var open = System.Threading.Tasks.Task.Run(() => OpenTransferManager(EFileInterfaceType.AncQuest, path, false));
            Assert.True(open.Wait(TimeSpan.FromSeconds(20)), "the file was still being read");
            Assert.Equal(new[] { "Ann Brown", "John Smith", "Mary Jones" }, Names(open.Result.OtherGridItemsSet));
        }

        /// <summary>
        /// A file at revision 148 (without the URL column its revision 149 adds, two information
        /// types and two event types fewer, its rows dated as an older master dated them) has its
        /// version checked as it opens (DbVersionCheck; its splash, wait cursor and question are
        /// WPF): after the user agrees, the schema steps (UpdateDatabaseVersion) and then the content
        /// step (UpdateDatabaseContent, which reads the master database beside the program) run in
        /// one transaction, both end at the master version, and the master's newer rows are copied.
        /// </summary>
        [Fact]
        public void OlderFileIsBroughtToTheMasterVersionIncludingItsContentStep()
        {
            var data = service.GetDataAccess();
            var db = data.GetSQLiteConnection();
            var infoTypes = new[] { Constants.LOC_COUNTRY_INFOTYPECODE, Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE };
            var eventTypes = new[] { (long)EFenvalixEventType.Birth, (long)EFenvalixEventType.Census };
            db.Execute("ALTER TABLE SUBJECT DROP COLUMN URL");
            db.Execute("DELETE FROM INFORMATIONTYPE WHERE INFOTYPECODE IN @infoTypes", new { infoTypes });
            db.Execute("DELETE FROM EVENTTYPELOOKUP WHERE EVENTTYPECODE IN @eventTypes", new { eventTypes });
            foreach (string table in new[] { "INFORMATIONTYPE", "EVENTTYPELOOKUP" })
                db.Execute("UPDATE " + table + " SET UPDATEDDATE = @older", new { older = new DateTime(2025, 6, 1) });
            data.SetSystemValue("DB_VERSION", "148");
            Assert.Equal(148, data.GetDBVersion(false));

            data.BeginTransaction();
            Assert.Equal(SQLiteDataService.MASTER_CLOOZDBVERSION, Call(service, "UpdateDatabaseVersion", 148));
            Assert.Equal(SQLiteDataService.MASTER_CLOOZDBVERSION, Call(service, "UpdateDatabaseContent", 148));
            data.CloseTransaction(true);

            Assert.True(data.ColumnExists("SUBJECT", "URL"));
            Assert.Equal(new[] { "Businesstype", "Country" }, db.Query<string>("SELECT LABEL FROM INFORMATIONTYPE WHERE INFOTYPECODE IN @infoTypes ORDER BY LABEL", new { infoTypes }));
            Assert.Equal(new[] { "Birth", "Census" }, db.Query<string>("SELECT EVENTTYPENAME FROM EVENTTYPELOOKUP WHERE EVENTTYPECODE IN @eventTypes ORDER BY EVENTTYPENAME", new { eventTypes }));
            Assert.Empty(dialogProxy.Calls);
        }

        /// <summary>
        /// The research parameters that SetupImportFromExternal returns and keeps: the cited new
        /// sources listed and selected (UpdateResearchSourcesList).
        /// </summary>
        ResearchImportParameters ResearchParameters(DataTransferMgrViewModel screen, ExtDataService external)
        {
            FenvalixTransferObjects sources = Transfers(external, "_sourceTransfers");
            var research = new ResearchImportParameters
            {
                DoResearchPlanning = true, SelectedCount = screen.SelectedOtherGridItems.Count,
                SourceCount = sources.GetCount(), SubjectCount = Transfers(external, "_subjectTransfers").GetCount(),
                SourceList = new ObservableCollection<IndexedNameListItem>(sources.XferDict.Where(x => x.Value.IsNew).Select(x => new IndexedNameListItem { ID = x.Key, Name = x.Value.SourceName })),
                SelectedSources = sources.XferDict.Keys.Cast<object>().ToList(), SourceTransfers = sources
            };
            Set(screen, "_ResearchImportParams", research);
            return research;
        }

        /// <summary>
        /// An import with "Create Research Planning items" checked: SetupImportFromExternal returns
        /// the research parameters with the cited sources listed and selected
        /// (UpdateResearchSourcesList), ShowResearchImportWizard fills the wizard's fields and then
        /// opens its window, where the user names the project and the task and finishes;
        /// DoImportFromExternal then makes the project and, for the source, the objective, its
        /// target (John, with his citation's page) and the task.
        /// </summary>
        [Fact]
        public void ResearchImportCreatesTheProjectObjectiveTargetAndTask()
        {
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, WriteGedcom("tree.ged", "TEST"), false);

            Import(manager, (screen, external) =>
            {
                ResearchImportParameters research = ResearchParameters(screen, external);
                // ShowResearchImportWizard's steps before its window opens (Mono cannot compile
                // the method, which builds the WPF window; SetupPages makes its WPF pages): with no
                // project yet, a new one.
                research.ProjectList = service.ProjectNameList(false);
                Assert.Empty(research.ProjectList);
                screen.CreateNewProject = true;
                Call(screen, "InitResearchFieldDefaults");
                screen.ProjectTitle = "Smith family of Leeds";
                screen.TaskTitle = "Search the parish register";
            });

            var db = service.GetDataAccess().GetSQLiteConnection();
            Assert.Equal("Smith family of Leeds", db.QuerySingle<string>("SELECT TITLE FROM PROJECT"));
            long objective = db.QuerySingle<long>("SELECT o.RESEARCHOBJECTIVEID FROM RESEARCHOBJECTIVE o JOIN PROJECT p ON o.PROJECTID = p.PROJECTID");
            var target = db.QuerySingle("SELECT TARGETID, DETAILNOTES FROM RESEARCHTARGETLINK WHERE RESEARCHOBJECTIVEID = @objective", new { objective });
            Assert.Equal("1850", service.GetDataAccess().GetRecord<Fenvalix.DataAccess.SUBJECT>((long)target.TARGETID).EVENT1SORTDATE.Substring(0, 4));
            Assert.Contains("p. 12", (string)target.DETAILNOTES);
            var task = db.QuerySingle("SELECT TITLE, SOURCEID FROM RESEARCHTASK WHERE RESEARCHOBJECTIVEID = @objective", new { objective });
            Assert.Equal("Search the parish register", (string)task.TITLE);
            Assert.Equal(db.QuerySingle<long>("SELECT SOURCEID FROM SOURCE WHERE SOURCEID > 0"), (long)task.SOURCEID);
        }

        /// <summary>
        /// The research import wizard on an import of two persons who each cite a source of
        /// their own: the research parameters list both sources and select them, as
        /// SetupImportFromExternal does, and ShowResearchImportWizard's steps before its window opens
        /// are made as in the test above. The user names the project and presses Next up to the finish
        /// page, which the wizard's SelectedItem binding sets on the view model. Its pages
        /// (ResearchImportPageModel) hold a UserControl, whose WPF bases Mono cannot load, and once a
        /// test has tried to make one no page can be made: so the Next handler's step on leaving page 2
        /// (UpdateSourceResearchList) and then the setter's step for the finish page
        /// (ResetFinalCountText) are made here. The finish page's texts are read through its bindings.
        /// </summary>
        [Fact]
        public void ResearchWizardFinishPageReachedWithTwoSourcesShowsTheProjectAndTwoObjectives()
        {
            string path = WriteGedcom("tree.ged", "TEST");
            File.WriteAllText(path, File.ReadAllText(path).Replace("1 NAME Mary /Jones/", "1 NAME Mary /Jones/\r\n1 BIRT\r\n2 DATE 1852\r\n2 SOUR @S2@")
                .Replace("0 TRLR", "0 @S2@ SOUR\r\n1 TITL Leeds Census 1861\r\n0 TRLR"));
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, path, false);

            Import(manager, (screen, external) =>
            {
                ResearchImportParameters research = ResearchParameters(screen, external);
                Assert.Equal(2, research.SelectedSources.Count);
                research.ProjectList = service.ProjectNameList(false);
                screen.CreateNewProject = true;
                Call(screen, "InitResearchFieldDefaults");
                screen.ProjectTitle = "Smith family of Leeds";

                Assert.Equal(nameof(screen.SelectedWizardPage), ViewBindingTests.Bound(ViewBindingTests.Element("researchimportwizardview", "researchImportWizardCtrl"), "SelectedItem"));
                screen.UpdateSourceResearchList();
                Call(screen, "ResetFinalCountText");

                Assert.Equal(new[] { "Research objectives and tasks will be in project: Smith family of Leeds", "2 research objectives will be created, each with a search task." },
                    System.Xml.Linq.XDocument.Parse(ViewBindingTests.Xaml("riwizpage4")).Descendants().Where(e => e.Name.LocalName == "TextBlock").Select(t => Get(screen, ViewBindingTests.Bound(t, "Text"))));
            });

            Assert.Equal(2, service.GetDataAccess().GetSQLiteConnection().QuerySingle<long>("SELECT COUNT(*) FROM RESEARCHOBJECTIVE"));
        }

        /// <summary>
        /// A file imported from a GEDCOM is synchronized with the tree as Family Historian now holds
        /// it (William renamed Bill, a daughter Ann added). The external files screen's sync item
        /// with the imported file selected (ExecuteTransferSync): SynchronizationView sets up its
        /// view model, the file picker (WPF) gives the Family Historian file, the window's second
        /// click checks the command; the choices stay as they come (people, sources and
        /// repositories, by RIN). PerformSyncTransfer beneath its busy cursor (WPF): Initialize's
        /// steps for a file of no type, then for people and sources each link of the imported file
        /// whose record the new file holds is copied to the new file (there are no repositories).
        /// Then the transfer manager opens on the new file: the linked persons are marked; the
        /// user imports the changed one, compared and written over, and the new one.
        /// </summary>
        [Fact]
        public void LinkedFileIsComparedAndItsChangesTransferred()
        {
            Import(OpenTransferManager(EFileInterfaceType.GEDCOM, WriteGedcom("tree.ged", "TEST"), false));
            string fhFile = WriteGedcom("fh.ged", "FAMILY_HISTORIAN");
            File.WriteAllText(fhFile, File.ReadAllText(fhFile).Replace("William", "Bill").Replace("1 CHIL @I3@", "1 CHIL @I3@\r\n1 CHIL @I4@")
                .Replace("0 @F1@ FAM", "0 @I4@ INDI\r\n1 NAME Ann /Smith/\r\n1 SEX F\r\n1 FAMC @F1@\r\n0 @F1@ FAM"));
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();
            var data = service.GetDataAccess();

            var files = new ExternalFilesViewModel(service, dialogs, config, media);
            files.UpdatePrimaryValue(service.GetPrimaryExternalID(), false);
            files.SelectedExtFileItem = files.ExtFilesSet.Single();
            Assert.True(files.TransferSyncCommand.CanExecute(files.SelectedExtFileItem.SYNCFILEPATH));
            var sync = new SynchronizationViewModel(service, dialogs, config)
            {
                RefPath = files.SelectedExtFileItem.SYNCFILEPATH, RefSyncFileID = files.SelectedExtFileItem.SYNCFILEID, TargetPath = "", TransferReady = false
            };
            sync.Reset();
            sync.TargetPath = fhFile;
            sync.TransferReady = true;
            Assert.True(sync.SyncActionCommand.CanExecute(null));
            Assert.True(sync.InclPeople && sync.InclSources && sync.InclRepositories && !sync.InclInfoRecs);
            Assert.Equal(ESyncIDType.RIN, (ESyncIDType)sync.RefIDTypeSelection.IntValue);
            // The list's refresh, asked for when the new file's link record is made, sets the
            // columns of its WPF grid: a new messenger forgets the screen.
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();

            // A .ged path leaves the type unset; Initialize reads the file's GEDCOM header.
            Assert.StartsWith("FAMILY", MGEDCommon.GetGedSource(fhFile));
            ExtDataService external = OpenExternal(EFileInterfaceType.FHist, fhFile, false, null);
            Set(files, "_ExtDataService", external);
            Fenvalix.DataAccess.EXTERNALSYNCFILE target = data.GetSyncFileByName(external.GetExternalFilePath());
            void CopyLink(Fenvalix.Models.EXTERNALSYNC link, ESyncType type, string uniqueID, CPerson person)
            {
                Assert.Null(data.GetSyncRecByLinkedID(type, link.SYNCID1, target.SYNCFILEID ?? 0, "SYNCID1"));
                data.InsertRecord(new Fenvalix.DataAccess.EXTERNALSYNC
                {
                    SYNCFILEID = target.SYNCFILEID, SYNCUNIQUEID = uniqueID, SYNCID1 = person?.LinkedID ?? uniqueID, SYNCID2 = person?.RefNo ?? "", SYNCID3 = person?.AFN ?? "",
                    SYNCID4 = person?.FSID ?? "", UIDLIST = person?.UID ?? "", CLOOZID = link.CLOOZID, CLOOZRECTYPE = (long)type, CREATEDBYID = link.CREATEDBYID,
                    CREATEDDATE = link.CREATEDDATE, UPDATEDBYID = service.GetCurrentResearcher().RESEARCHERID, UPDATEDDATE = DateTime.Now.ToUniversalTime()
                });
            }
            external.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Person, true, false);
            foreach (Fenvalix.Models.EXTERNALSYNC link in data.GetSyncsByTypeandFile(ESyncType.Person, sync.RefSyncFileID))
            {
                var person = (CPerson)Call(files, "GetPersonBySyncID", link.SYNCID1, (ESyncIDType)sync.TargetIDTypeSelection.IntValue);
                CopyLink(link, ESyncType.Person, person.UniqueID, person);
            }
            external.GetExtOtherDataAccess().GetDTMGridData(ESyncType.Source, true, false);
            foreach (Fenvalix.Models.EXTERNALSYNC link in data.GetSyncsByTypeandFile(ESyncType.Source, sync.RefSyncFileID))
                CopyLink(link, ESyncType.Source, ((CSource)Call(files, "GetSourceBySrcID", link.SYNCID1)).SourceID.ToString(), null);
            Assert.Empty(data.GetSyncsByTypeandFile(ESyncType.Repository, sync.RefSyncFileID));

            DataTransferMgrViewModel manager = OpenTransferManager(external.GetExternalFileType(), fhFile, false);
            Assert.Equal(new[] { "Bill Smith", "John Smith", "Mary Jones" }, Names(manager.OtherGridItemsSet.Where(p => p.IsLinked)));
            foreach (DTMGridModelVM person in manager.OtherGridItemsSet.Where(p => p.NameCol2 == "Bill" || !p.IsLinked))
                manager.SelectedOtherGridItems.Add(person);
            ObservableCollection<Conflict> compared = Import(manager).Single().Value;

            Assert.Equal("Bill Smith/William Smith", compared.Where(f => f.FieldName == "Name").Select(f => f.SourceValue + "/" + f.TargetValue).Single());
            Assert.Equal(new[] { "Ann Smith", "Bill Smith", "John Smith", "Mary Jones" }, Names(manager.FenvalixGridItemsSet));
            Assert.Equal("Bill", manager.FenvalixGridItemsSet.Single(p => p.SYNCID1 == "3").NameCol2);
            Assert.Empty(dialogProxy.Calls.Where(c => !c.Contains("save the Family Historian")));
        }

        /// <summary>
        /// A GEDCOM file imported, then changed (John renamed Jack, William Bill) and imported again
        /// with both chosen. The import command (ExecuteActualImport) sets the transfer to ask for
        /// each conflict (InitConflictProperties) and queues the persons (SetupTransferOfSelectedExtItems).
        /// AddObject compares Jack with John and sends the conflict through OnTransferConflict to the
        /// conflict dialog; the cursor and the dialog are WPF, so their steps are made here: the
        /// dialog opens with "Ask for each" checked, the user checks "Keep existing" (its IsChecked
        /// binding, through its converter) and overwrites John; the reply sets the transfer's action.
        /// Bill, queued next, is not compared (asking would clear the WPF cursor, which throws here)
        /// and stays William.
        /// </summary>
        [Fact]
        public void KeepExistingForFurtherConflictsLeavesTheNextConflictingPersonUnchanged()
        {
            string tree = WriteGedcom("tree.ged", "TEST");
            Import(OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false));
            File.WriteAllText(tree, File.ReadAllText(tree).Replace("John", "Jack").Replace("William", "Bill"));
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false);
            ExtDataService external = External(manager);
            FenvalixTransferObjects subjects = Transfers(external, "_subjectTransfers");
            Call(manager, "InitConflictProperties", false);

            long ID(string name) => manager.OtherGridItemsSet.Single(p => p.NameCol2 == name).ID;
            // AddObject for Jack, then VerifyNeedToUpdate up to OnTransferConflict.
            TransferObj jack = subjects.XferDict[ID("Jack")];
            jack.IsSelected = jack.NeedsUpdate = jack.WasVerified = true;
            SUBJECTVM john = service.GetSubject(jack.CurrentID, 0);
            jack.SubjectFSFTID = john.FSFTID;
            jack.SubjectUIDList = john.UIDLIST;
            var conflicts = (ObservableCollection<Conflict>)Call(external, "IdentifySubjectConflicts", ID("Jack"), jack.CurrentID, false, true, null);
            Assert.Contains(conflicts, c => c.FieldName == "Name");
            // TransferConflictHandler, then the dialog's "For further conflicts" buttons.
            Set(manager, "_abortTransfer", false);
            manager.Conflicts = conflicts;
            Set(manager, "_overwriteConflicts", false);
            var askEach = ViewBindingTests.Choice("DataTransferConflictView", "actionAskEach", typeof(DataTransferMgrViewModel));
            Assert.True((bool)askEach.Converter.Convert(askEach.Bound.GetValue(manager), typeof(bool?), askEach.Parameter, null));
            var keepExisting = ViewBindingTests.Choice("DataTransferConflictView", "actionKeepExisting", typeof(DataTransferMgrViewModel));
            // Its converter's ConvertBack names WPF's Binding.DoNothing (for the button the group
            // clears), whose static constructor throws here: the value it gives a check is made here.
            Assert.Throws<TypeInitializationException>(() => keepExisting.Converter.ConvertBack(true, keepExisting.Bound.PropertyType, keepExisting.Parameter, null));
            keepExisting.Bound.SetValue(manager, Enum.Parse(keepExisting.Bound.PropertyType, keepExisting.Parameter));
            manager.OverwriteExistingCommand.Execute(null); // overwriteButton_Click
            var reply = new ConflictResponse { Overwrite = (bool)Get(manager, "_overwriteConflicts"), DesiredAction = manager.ConflictAction, AbortTransfer = (bool)Get(manager, "_abortTransfer") };
            // OnTransferConflict keeps the reply's action and gives its Overwrite as Jack's update.
            Set(external, "_ConflictAction", reply.DesiredAction);
            Set(external, "_AbortTransfer", reply.AbortTransfer);
            jack.NeedsUpdate = reply.Overwrite;

            // Bill: AddObject as it runs (asking again would clear the WPF cursor, which throws here).
            Assert.False(subjects.AddObject(ID("Bill"), true, "", 0).NeedsUpdate);

            // DoSubjectsImport, then the grids are reloaded.
            service.GetDataAccess().BeginTransaction();
            foreach (var person in subjects.XferDict.Where(x => x.Value.IsNew || x.Value.NeedsUpdate))
                Assert.True((long?)Call(external, "XferInSubject", person.Key, person.Value.IsNew ? null : person.Value) > 0);
            service.GetDataAccess().CloseTransaction(true);
            Call(manager, "ResetFenvalixGridData");
            Assert.Equal(new[] { "Jack Smith", "Mary Jones", "William Smith" }, Names(manager.FenvalixGridItemsSet));
        }

        /// <summary>
        /// A GEDCOM file whose William carries his FamilySearch ID, imported and opened again
        /// unchanged. William, queued unselected (as a relative of a chosen person is), is compared
        /// with his record as AddObject's VerifyNeedToUpdate compares him: the two agree in every
        /// field, the ID among them, so no conflict is listed.
        /// </summary>
        [Fact]
        public void UnchangedPersonWithTheSameFamilySearchIDIsNotListedAsAConflict()
        {
            string tree = WriteGedcom("tree.ged", "TEST");
            File.WriteAllText(tree, File.ReadAllText(tree).Replace("1 NAME William /Smith/", "1 NAME William /Smith/\r\n1 _FSFTID LZ12-3AB"));
            Import(OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false));
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();

            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false);
            long william = manager.OtherGridItemsSet.Single(p => p.NameCol2 == "William").ID;
            TransferObj linked = Transfers(External(manager), "_subjectTransfers").XferDict[william];
            Assert.Equal("LZ12-3AB", service.GetSubject(linked.CurrentID, 0).FSFTID);
            Assert.Empty((ObservableCollection<Conflict>)Call(External(manager), "IdentifySubjectConflicts", william, linked.CurrentID, false, false, null));
        }

        /// <summary>
        /// The full merge of another Fenvalix file (FenvalixToFenvalixFullMerge, which ExecuteActualImport
        /// runs beneath its wait cursor): its progress messages pump WPF, so its stages are called
        /// here in its order, each group in its own transaction, the link records saved in the last.
        /// </summary>
        void FullMerge(ExtDataService external)
        {
            string[][] groups = {
                new[] { "ProcessPlaceParts", "ProcessEventTypes", "ProcessRoles", "ProcessGroupTypes" }, new[] { "ProcessListValues" },
                new[] { "ProcessNames 1", "ProcessNames 2", "ProcessNames 3", "ProcessNames 4" }, new[] { "ProcessResearchers", "ProcessMedia", "ProcessProjects" },
                new[] { "ProcessSubjects", "ProcessRepositories" }, new[] { "ProcessResearchObjectives", "ProcessSources" }, new[] { "ProcessInfoRecs" },
                new[] { "ProcessResearchTasks", "ProcessSourceContent", "ProcessCommonContent" }, new[] { "ProcessGroups", "ProcessFamilies", "ProcessEvents", "ProcessSearchResults" },
                new[] { "ProcessSubjDocLinks" }, new[] { "ProcessDetailContent" },
                new[] { "ProcessResearchTargets", "ProcessGroupAssertions", "ProcessFamilyAssertions", "ProcessEventAssertions", "ProcessOwnerMediaLinks" } };
            Set(external, "IsDirty", true);
            foreach (string[] group in groups)
            {
                service.GetDataAccess().BeginTransaction();
                foreach (string[] stage in group.Select(g => g.Split(' ')))
                    Assert.True((bool)Call(external, stage[0], stage.Skip(1).Select(n => (object)int.Parse(n)).ToArray()), stage[0]);
                if (group == groups.Last())
                    service.SaveExternalLinkModel((ExternalLinkModelVM)Get(external, "ExternalLinkModelVM"));
                service.GetDataAccess().CloseTransaction(true);
            }
        }

        /// <summary>
        /// Another Fenvalix file, made by CreateNewDatabase, with its researchers, a project, a research
        /// target and a picture of that target, merged whole into the open file, where the project's
        /// researcher is already known and one research target exists.
        /// </summary>
        [Fact]
        public void FullMergeOfAnotherFileKeepsTheMediaOfItsResearchTarget()
        {
            var data = service.GetDataAccess();
            long ann = data.InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Ann Baker" });
            long here = data.InsertRecord(new Fenvalix.DataAccess.RESEARCHTARGETLINK { TARGETTYPE = (int)EResearchTargetType.Subject });
            string otherFile = Path.Combine(dir, "other.clz");
            var made = new SQLiteDataService(dialogs, config, media);
            Assert.True(made.CreateNewDatabase(otherFile, false));
            var otherData = made.GetDataAccess();
            otherData.InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Tom Carter" });
            long otherAnn = otherData.InsertRecord(new Fenvalix.DataAccess.RESEARCHER { NAME = "Ann Baker" });
            otherData.InsertRecord(new Fenvalix.DataAccess.PROJECT { TITLE = "Smith family", CREATEDBYID = otherAnn, UPDATEDBYID = otherAnn });
            long target = otherData.InsertRecord(new Fenvalix.DataAccess.RESEARCHTARGETLINK { TARGETTYPE = (int)EResearchTargetType.Subject });
            long picture = otherData.InsertRecord(new Fenvalix.DataAccess.MEDIA { FILEPATH = Path.Combine(dir, "john.jpg"), TITLE = "John" });
            otherData.InsertRecord(new Fenvalix.DataAccess.OWNERMEDIALINK { ATTACHID = target, ATTACHTYPE = (long)EMediaOwnerType.ResearchTarget, MEDIAID = picture, CREATEDBYID = otherAnn });
            // Its event types are left out: SaveFenvalixLookup takes an event type for the Models
            // class of that name, so any event type stops the merge at its second stage.
            otherData.GetSQLiteConnection().Execute("DELETE FROM EVENTTYPELOOKUP");
            otherData.GetSQLiteConnection().Dispose();

            FullMerge(External(OpenTransferManager(EFileInterfaceType.Fenvalix, otherFile, false)));

            Assert.Equal(ann, data.GetAllRecords<Fenvalix.DataAccess.PROJECT>().Single().CREATEDBYID);
            Fenvalix.DataAccess.RESEARCHTARGETLINK copied = data.GetAllRecords<Fenvalix.DataAccess.RESEARCHTARGETLINK>().Single(t => t.RESEARCHTARGETID != here);
            Fenvalix.DataAccess.OWNERMEDIALINK link = data.GetAllRecords<Fenvalix.DataAccess.OWNERMEDIALINK>().Single();
            Assert.Equal(copied.RESEARCHTARGETID, link.ATTACHID);
            Assert.Equal("John", data.GetRecord<Fenvalix.DataAccess.MEDIA>(link.MEDIAID.Value).TITLE);
        }

        /// <summary>
        /// The merge of the chosen persons of another Fenvalix file with their information records
        /// (FenvalixToFenvalixPartialMerge), whose progress messages pump WPF, so its steps are called
        /// here in its transactions: the transfer lists from the selection, then projects, persons
        /// and repositories; objectives and sources; information records with their links; tasks.
        /// Its rules are those of the selected merge for persons (PerformLimitedFenvalixTransfer):
        /// the first asks for each person's information records, its first two sub-rules for their
        /// events and families, the second for media; the rule tree that Initialize builds for a
        /// Fenvalix file has another shape, so the rules are made here, with the records alone.
        /// </summary>
        void PartialMerge(DataTransferMgrViewModel manager)
        {
            var infoRecords = new RecordRule { InclusionRecordType = ESyncType.InfoRecord, IsChecked = true };
            infoRecords.SubRules.Add(new RecordRule { InclusionRecordType = ESyncType.Event, ParentRule = infoRecords });
            infoRecords.SubRules.Add(new RecordRule { InclusionRecordType = ESyncType.Family, ParentRule = infoRecords });
            var rules = new TransferRules
            {
                SelectingType = ESyncType.Subject, ExtendSubjectsAndInfoRecs = false,
                RuleSet = new ObservableCollection<RecordRule> { infoRecords, new RecordRule { InclusionRecordType = ESyncType.Media } }
            };
            ExtDataService external = External(manager);
            Set(external, "IsDirty", true);
            Assert.True(external.SetupTransferOfSelectedFenvalixItems(rules, manager.SelectedOtherGridItems));
            var data = service.GetDataAccess();
            data.BeginTransaction();
            // The repositories and sources steps start with a progress message; none are queued here.
            Assert.Empty(Transfers(external, "_repositoryTransfers").XferDict);
            Assert.Empty(Transfers(external, "_sourceTransfers").XferDict);
            Assert.True((bool)Call(external, "DoProjectsImport") && (bool)Call(external, "DoSubjectsImport", 0.0, 0.0, rules.AlwaysIncludeMedia));
            data.CloseTransaction(true);
            data.BeginTransaction();
            Assert.True((bool)Call(external, "DoResearchObjectivesImport"));
            data.CloseTransaction(true);
            data.BeginTransaction();
            Assert.True((bool)Call(external, "DoInformationRecordsImport", rules));
            data.CloseTransaction(true);
            data.BeginTransaction();
            Assert.True((bool)Call(external, "DoResearchTasksImport"));
            service.SaveExternalLinkModel((ExternalLinkModelVM)Get(external, "ExternalLinkModelVM"));
            data.CloseTransaction(true);
        }

        /// <summary>
        /// Another Fenvalix file, made by CreateNewDatabase, holding a marriage record of John and
        /// Mary Smith; Mary was then deleted from the subjects list, which keeps her link to the
        /// record. John, chosen in the transfer manager, is merged with his records: his record comes
        /// with his link, past Mary's.
        /// </summary>
        [Fact]
        public void PartialMergeBringsTheRecordLinksPastOneWhosePersonWasDeleted()
        {
            string otherFile = Path.Combine(dir, "other.clz");
            var made = new SQLiteDataService(dialogs, config, media);
            Assert.True(made.CreateNewDatabase(otherFile, false));
            var otherData = made.GetDataAccess();
            long smith = otherData.InsertRecord(new Fenvalix.DataAccess.NAME1LOOKUP { NAMETEXT = "Smith", SUBJECTTYPE = 1 });
            long john = otherData.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 1, NAMEID1 = smith, NAMEID2 = otherData.InsertRecord(new Fenvalix.DataAccess.NAME2LOOKUP { NAMETEXT = "John", SUBJECTTYPE = 1 }) });
            long mary = otherData.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 1, NAMEID1 = smith, NAMEID2 = otherData.InsertRecord(new Fenvalix.DataAccess.NAME2LOOKUP { NAMETEXT = "Mary", SUBJECTTYPE = 1 }) });
            long marriage = otherData.InsertRecord(new Fenvalix.DataAccess.DOCUMENT { DESCRIPTION = "Marriage of John and Mary Smith", YEAR = "1875" });
            otherData.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { DOCUMENTID = marriage, SUBJECTID = mary, ACTUALNAME1 = "Jones", ACTUALNAME2 = "Mary" });
            otherData.InsertRecord(new Fenvalix.DataAccess.SUBJECTDOCUMENTLINK { DOCUMENTID = marriage, SUBJECTID = john, ACTUALNAME1 = "Smith", ACTUALNAME2 = "John" });
            made.DeleteSubject(mary, "Mary Smith");
            otherData.GetSQLiteConnection().Dispose();

            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.Fenvalix, otherFile, false);
            manager.SelectedOtherGridItems.Add(manager.OtherGridItemsSet.Single(p => p.ID == john));
            PartialMerge(manager);

            var data = service.GetDataAccess();
            Fenvalix.DataAccess.DOCUMENT copied = data.GetAllRecords<Fenvalix.DataAccess.DOCUMENT>().Single(d => d.DESCRIPTION == "Marriage of John and Mary Smith");
            Assert.Contains(data.GetAllRecords<Fenvalix.DataAccess.SUBJECTDOCUMENTLINK>(), l => l.DOCUMENTID == copied.DOCUMENTID && l.ACTUALNAME2 == "John"
                && data.GetRecord<Fenvalix.DataAccess.SUBJECT>(l.SUBJECTID.Value).NAMEID2 == data.GetAllRecords<Fenvalix.DataAccess.NAME2LOOKUP>().Single(n => n.NAMETEXT == "John").NAMEID);
        }

        /// <summary>
        /// A RootsMagic event date kept as free text (its code starts with T), as the RootsMagic
        /// reader turns each stored date code into the date it lists.
        /// </summary>
        [Fact]
        public void RootsMagicFreeTextDateIsListedAsItsText()
        {
            Assert.Equal("about Easter 1850", new RMDate("Tabout Easter 1850", true).FormatedDate);
        }

        /// <summary>
        /// A GEDCOM note record of three lines (a first line and two CONT lines) linked to a person:
        /// the reader gives the whole note as the person's remarks.
        /// </summary>
        [Fact]
        public void GedcomNoteRecordKeepsEveryContinuationLine()
        {
            string path = Path.Combine(dir, "notes.ged");
            File.WriteAllText(path, string.Join("\r\n", new[] {
                "0 HEAD", "1 SOUR TEST", "1 GEDC", "2 VERS 5.5.1", "2 FORM LINEAGE-LINKED", "1 CHAR UTF-8",
                "0 @I1@ INDI", "1 NAME John /Smith/", "1 SEX M", "1 NOTE @N1@",
                "0 @N1@ NOTE Farmer at Leeds.", "1 CONT Moved to York in 1880.", "1 CONT Died there in 1901.",
                "0 TRLR", "" }));
            var reader = (cBaseDataAccess)OpenExternal(EFileInterfaceType.GEDCOM, path, false, null).GetExtOtherDataAccess();
            var john = reader.GetDTMGridData(ESyncType.Subject, true, false).Single();

            string remarks = reader.GetPersonByLinkedID(john.ID.ToString()).Remarks;
            Assert.Equal(new[] { "Farmer at Leeds.", "Moved to York in 1880.", "Died there in 1901." }, remarks.Split(new[] { Environment.NewLine }, StringSplitOptions.None));
        }

        /// <summary>
        /// A GEDCOM source with a title and an abbreviation (its label) kept at a repository: the
        /// repository chosen in the transfer manager's repository grid and imported with its sources
        /// (SetupTransferOfSelectedExtItems' repository step, ExpandExternalRepositorywithSources) queues
        /// the source under the name the source titling option asks for: its title when the option
        /// is the title, its label otherwise.
        /// </summary>
        [Fact]
        public void GedcomRepositorySourceIsNamedAsTheTitlingOptionAsks()
        {
            string path = WriteGedcom("tree.ged", "TEST");
            File.WriteAllText(path, File.ReadAllText(path).Replace("1 TITL Leeds Parish Register", "1 TITL Leeds Parish Register\r\n1 ABBR Leeds PR\r\n1 REPO @R1@")
                .Replace("0 TRLR", "0 @R1@ REPO\r\n1 NAME Leeds Archives\r\n0 TRLR"));
            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, path, false);
            Set(manager, "_rootRecordType", ESyncType.Repository);
            Call(manager, "ResetGridData");
            long repository = manager.OtherGridItemsSet.Single().ID;
            ExtDataService external = External(manager);
            FenvalixTransferObjects sources = Transfers(external, "_sourceTransfers");

            foreach (var option in new[] { ESourceTitlingMode.SourceTitle, ESourceTitlingMode.SourceLabel, ESourceTitlingMode.cByLabel })
            {
                config.GetOptions().SourceTitlingMode = option;
                sources.XferDict.Clear();
                Call(external, "ExpandExternalRepositorywithSources", false, repository);
                Assert.Equal(option == ESourceTitlingMode.SourceTitle ? "Leeds Parish Register" : "Leeds PR", sources.XferDict.Values.Single().SourceName);
            }
        }

        /// <summary>
        /// A GEDCOM file imported, Mary's birth then entered in the new file and a _UID given to her
        /// in the GEDCOM file; her link is made again in the transfer manager (its ID cell edited:
        /// Link). Her new UID is written to her record, and her birth stays, as the file has none.
        /// </summary>
        [Fact]
        public void LinkingAgainKeepsTheBirthThatTheFileDoesNotHave()
        {
            string tree = WriteGedcom("tree.ged", "TEST");
            Import(OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false));
            DevExpress.Mvvm.Messenger.Default = new DevExpress.Mvvm.Messenger();
            var data = service.GetDataAccess();
            Fenvalix.DataAccess.SUBJECT mary = data.GetAllRecords<Fenvalix.DataAccess.SUBJECT>().Single(p => p.SEX == "F");
            mary.EVENT1DATE = "1852";
            data.UpdateRecord(mary);
            File.WriteAllText(tree, File.ReadAllText(tree).Replace("1 NAME Mary /Jones/", "1 NAME Mary /Jones/\r\n1 _UID 0123456789ABCDEF0123456789ABCDEF0000"));

            DataTransferMgrViewModel manager = OpenTransferManager(EFileInterfaceType.GEDCOM, tree, false);
            Call(manager, "Link", manager.FenvalixGridItemsSet.Single(p => p.NameCol2 == "Mary"));

            mary = data.GetRecord<Fenvalix.DataAccess.SUBJECT>(mary.SUBJECTID.Value);
            Assert.Contains("0123456789ABCDEF0123456789ABCDEF", mary.UIDLIST);
            Assert.Equal("1852", mary.EVENT1DATE);
        }

        /// <summary>
        /// Another Fenvalix file, made by CreateNewDatabase, with a person and his picture, merged
        /// whole into the open file, which already holds a person: the copied person gets a new ID,
        /// and his picture comes attached to him, not to the person already there.
        /// </summary>
        [Fact]
        public void FullMergeOfAnotherFileKeepsThePictureOfItsPerson()
        {
            var data = service.GetDataAccess();
            long here = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 1 });
            string otherFile = Path.Combine(dir, "other.clz");
            var made = new SQLiteDataService(dialogs, config, media);
            Assert.True(made.CreateNewDatabase(otherFile, false));
            var otherData = made.GetDataAccess();
            long john = otherData.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = 1, NAMEID2 = otherData.InsertRecord(new Fenvalix.DataAccess.NAME2LOOKUP { NAMETEXT = "John", SUBJECTTYPE = 1 }) });
            long picture = otherData.InsertRecord(new Fenvalix.DataAccess.MEDIA { FILEPATH = Path.Combine(dir, "john.jpg"), TITLE = "John" });
            otherData.InsertRecord(new Fenvalix.DataAccess.OWNERMEDIALINK { ATTACHID = john, ATTACHTYPE = (long)EMediaOwnerType.SUBJECT, MEDIAID = picture });
            // Its event types are left out, as in the merge above.
            otherData.GetSQLiteConnection().Execute("DELETE FROM EVENTTYPELOOKUP");
            otherData.GetSQLiteConnection().Dispose();

            FullMerge(External(OpenTransferManager(EFileInterfaceType.Fenvalix, otherFile, false)));

            Fenvalix.DataAccess.SUBJECT copied = data.GetAllRecords<Fenvalix.DataAccess.SUBJECT>().Single(p => p.SUBJECTID != here);
            Assert.Equal(copied.SUBJECTID, data.GetAllRecords<Fenvalix.DataAccess.OWNERMEDIALINK>().Single().ATTACHID);
        }
    }
}
