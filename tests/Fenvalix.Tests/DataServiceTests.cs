using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using Xunit;

namespace Fenvalix.Tests
{
    public class DataServiceTests
    {
        private static SOURCE NewSource()
        {
            return new SOURCE
            {
                SOURCEID = 7,
                SOURCETITLE = "Parish register",
                Repository = new REPOSITORY { REPOSITORYID = 3, REPOSITORYNAME = "County archive", ReposMediaLinks = new List<MediaLinkModel>(), Tasks = new List<TaskPanelRecord>() },
                SourceContentRecs = new List<SOURCEFIELDCONTENT> { new SOURCEFIELDCONTENT { FIELDID = 1, FIELDVALUE = "Vol. 2" } },
                SourceMediaLinks = new List<MediaLinkModel>(),
                Tasks = new List<TaskPanelRecord>()
            };
        }

        [Fact]
        public void SourceWrapperTracksAnEditUntilAcceptedOrRejected()
        {
            SOURCE model = NewSource();
            var source = new SOURCEVM(model);
            Assert.False(source.IsChanged);

            source.SOURCETITLE = "Census 1851";
            Assert.True(source.IsChanged);
            Assert.True(source.SOURCETITLEIsChanged);
            Assert.Equal("Parish register", source.SOURCETITLEOriginalValue);
            Assert.Equal("Census 1851", model.SOURCETITLE);

            source.RejectChanges();
            Assert.False(source.IsChanged);
            Assert.Equal("Parish register", model.SOURCETITLE);

            source.SOURCETITLE = "Census 1851";
            source.AcceptChanges();
            Assert.False(source.IsChanged);
            Assert.Equal("Census 1851", source.SOURCETITLEOriginalValue);

            // Setting a value back to its original is no change.
            source.SOURCETITLE = "Census 1861";
            source.SOURCETITLE = "Census 1851";
            Assert.False(source.IsChanged);
        }

        [Fact]
        public void RepositoryEditCountsForItsSourceAndIsRejectedWithIt()
        {
            SOURCE model = NewSource();
            var source = new SOURCEVM(model);

            source.Repository.REPOSITORYNAME = "State library";
            Assert.True(source.IsChanged);

            source.RejectChanges();
            Assert.False(source.IsChanged);
            Assert.Equal("County archive", model.Repository.REPOSITORYNAME);
        }

        [Fact]
        public void SourceContentRecordsTrackAddedModifiedAndRemovedAndKeepTheModelListInStep()
        {
            SOURCE model = NewSource();
            var source = new SOURCEVM(model);
            var records = source.SourceContentRecs;

            records.Add(new SOURCEFIELDCONTENTVM(new SOURCEFIELDCONTENT { FIELDID = 2, FIELDVALUE = "Page 14" }));
            Assert.Single(records.AddedItems);
            Assert.Equal(2, model.SourceContentRecs.Count);
            Assert.True(source.IsChanged);

            records[0].FIELDVALUE = "Vol. 3";
            Assert.Single(records.ModifiedItems);

            records.RemoveAt(0);
            Assert.Single(records.RemovedItems);
            Assert.Empty(records.ModifiedItems);
            Assert.Equal(new long[] { 2 }, model.SourceContentRecs.Select(r => r.FIELDID));

            records.RejectChanges();
            Assert.False(records.IsChanged);
            Assert.False(source.IsChanged);
            Assert.Equal("Vol. 2", model.SourceContentRecs.Single().FIELDVALUE);
        }

        [Fact]
        public void SourceWithoutItsRepositoryCannotBeWrapped()
        {
            SOURCE model = NewSource();
            model.Repository = null;
            Assert.Throws<ArgumentException>(() => new SOURCEVM(model));
        }

        [Fact]
        public void ObjectiveNeedsItsProjectAndIsHiddenWhenTheProjectIs()
        {
            var objective = new RESEARCHOBJECTIVEVM(new RESEARCHOBJECTIVE { TITLE = "Find the marriage" });
            Assert.False(objective.IsValid);
            Assert.Contains("PROJECTID", objective.Errors.Keys);

            objective.PROJECTID = 5;
            Assert.True(objective.IsValid);

            objective.Project = new PROJECT { PROJECTID = 5, HIDDEN = true };
            objective.Validate();
            Assert.False(objective.IsValid);
            Assert.Contains("HIDDEN", objective.Errors.Keys);

            objective.HIDDEN = true;
            Assert.True(objective.IsValid);
        }

        [Fact]
        public void GedcomHeaderIsReadInTheCharacterSetItDeclares()
        {
            // An ANSI (Windows-1252) file: "é" is the single byte 0xE9, which UTF-8 cannot read.
            string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fenvalix-" + Guid.NewGuid().ToString("N") + ".ged");
            string text = "0 HEAD\r\n1 SOUR GENEA\r\n2 NAME G\u00e9n\u00e9alogie\r\n2 VERS 3.1\r\n1 CHAR ANSI\r\n1 GEDC\r\n2 VERS 5.5.1\r\n0 @I1@ INDI\r\n1 NAME Ren\u00e9 /Dupr\u00e9/\r\n0 TRLR\r\n";
            System.IO.File.WriteAllBytes(path, System.Text.Encoding.GetEncoding(1252).GetBytes(text));
            try
            {
                var header = new Fenvalix.DataService.cGEDHeader(path);
                Assert.Equal("ANSI", header.CharEncoding);
                Assert.Equal("GENEA", header.Source);
                Assert.Equal("G\u00e9n\u00e9alogie", header.Name);
                Assert.Equal("3.1", header.Version);
                Assert.Equal("5.5.1", header.GedcomVers);
            }
            finally
            {
                System.IO.File.Delete(path);
            }
        }
    }

    /// <summary>
    /// The data service that ViewModelLocator registers, on a new file made by CreateNewDatabase.
    /// </summary>
    [Collection("DataAccess")]
    public class DataServiceFileTests : NewFileTests
    {
        public DataServiceFileTests() : base("fenvalix-dsvc-", "family.clz") { }

        /// <summary>
        /// A person cloned (the subjects list's clone command calls CloneSubject) while the caller
        /// holds a transaction: the clone joins it, so the caller's rollback takes the clone back.
        /// </summary>
        [Fact]
        public void SubjectClonedInACallersTransactionIsUndoneByItsRollback()
        {
            Fenvalix.DataAccess.SQLiteDataAccess data = service.GetDataAccess();
            long subject = data.InsertRecord(new Fenvalix.DataAccess.SUBJECT { SUBJECTTYPE = (int)Fenvalix.Common.ESubjectType.Person });
            int count = data.GetAllRecords<Fenvalix.DataAccess.SUBJECT>().Count();
            data.BeginTransaction();

            Assert.True(service.CloneSubject(subject));
            Assert.True(data.HasTransaction());
            data.CloseTransaction(false);

            Assert.Equal(count, data.GetAllRecords<Fenvalix.DataAccess.SUBJECT>().Count());
        }

        /// <summary>
        /// A Parish field of a new marriage record typed and saved (the information record editor's
        /// save, SaveCurrentDocument), then cleared and saved, then typed anew and saved: the file
        /// holds the value typed last. The field's row is the one NewCommonContent builds for a
        /// field added to the template (building the template's field list needs WPF here), and its
        /// value is set as UnloadCommonContent sets it from the editor's grid.
        /// </summary>
        [Fact]
        public void RecordFieldClearedAndTypedAnewIsStoredByTheNextSave()
        {
            var record = service.CreateNewDocument(Fenvalix.Common.Constants.DOC_MARRIAGE_TEMPLATECODE);
            var field = new DOCUMENTCOMMONCONTENTVM(new DOCUMENTCOMMONCONTENT { CONTENTID = -1, INFODESCCODE = 1, INFOTYPECODE = Fenvalix.Common.Constants.LOC_PARISH_INFOTYPECODE,
                SORTVALUE = "", VALUE = "", VALUETYPE = Fenvalix.Common.EInfoValueType.String, ISCONTENT = true });
            record.CommonContentRecs.Add(field);
            foreach (string value in new[] { "St Mary", "", "St John" })
            {
                field.VALUE = value;
                service.SaveCurrentDocument();
            }

            Assert.Empty(dialogProxy.Calls.Where(c => !c.Contains("System.Windows.Thickness")));
            Assert.Equal("St John", service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.DOCUMENTCOMMONCONTENT>().Single().VALUE);
        }

        /// <summary>
        /// A source's field typed and saved (the source editor's save, SaveCurrentSource), then
        /// cleared and saved, then typed anew and saved: the file holds the value typed last. The
        /// field's row is the one the source's template gives (building it needs WPF here).
        /// </summary>
        [Fact]
        public void SourceFieldClearedAndTypedAnewIsStoredByTheNextSave()
        {
            var source = service.CreateNewCurrentSource(Fenvalix.Common.Constants.ALL_SOURCES);
            var field = new SOURCEFIELDCONTENTVM(new SOURCEFIELDCONTENT { FIELDID = -1, FIELDDESCCODE = 1, SORTVALUE = "", FIELDVALUE = "",
                VALUETYPE = Fenvalix.Common.EInfoValueType.String, ISCONTENT = true });
            source.SourceContentRecs.Add(field);
            foreach (string value in new[] { "Vol. 2", "", "Vol. 3" })
            {
                field.FIELDVALUE = value;
                service.SaveCurrentSource();
            }

            Assert.Equal("Vol. 3", service.GetDataAccess().GetAllRecords<Fenvalix.DataAccess.SOURCEFIELDCONTENT>().Single().FIELDVALUE);
        }

        /// <summary>
        /// A transfer's link model whose file was never saved (GetExternalLinksModel's new model, ID
        /// -1), with no path: the transfer manager's Save Links and its close delete such a model
        /// (DeleteExternalLinkModel). There is no stored file to delete, and no error.
        /// </summary>
        [Fact]
        public void UnsavedExternalFileLinksWithNoPathAreDeletedWithoutError()
        {
            var links = new ExternalLinkModelVM(service.GetExternalLinksModel());
            Assert.Equal("", links.ExternalFile.SYNCFILEPATH);

            service.DeleteExternalLinkModel(links);

            Assert.Empty(service.GetAllExternalFiles());
            Assert.Empty(dialogProxy.Calls);
        }
    }
}
