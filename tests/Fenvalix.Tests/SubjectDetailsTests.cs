using System.Collections.Generic;
using System.Linq;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.MainApp;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>A subject's names typed into the subject editor's details and the record side panel's subject panel.</summary>
    public partial class EditorJoinTests
    {
        /// <summary>
        /// A person opened in the subject editor, with the name lists OpenSubject gives it: the
        /// person panel's Surname box offers the file's surnames; a surname and given names typed
        /// into its boxes are saved by the Save button. Its handler first keeps the tab panels' WPF
        /// column layouts (SaveColumnDetails): its other calls are made here in their order.
        /// </summary>
        [Fact]
        public void NamesTypedIntoTheSubjectEditorsPersonPanelAreSavedByItsSaveButton()
        {
            NewPerson("Smith");
            long person = NewPerson("Jones");
            var editor = SubjectEditor(person, ("SaveSubjectCommand", "ExecuteSaveSubject", "CanSaveSubject"));
            editor.DropListCollection = service.GetSubjectAutoFillLists(new List<ESubjectType> { editor.CurrentSubjectType });
            Assert.Equal(new[] { "Jones", "Smith" }, ((List<string>)Get(editor, ViewBindingTests.Bound(PersonBox("SubjectEditorView", "Surname"), "ItemsSource"))).OrderBy(n => n));
            Enter(editor, "Surname", "Brown", "SubjectEditorView");
            Enter(editor, "Given names", "Mary Ann", "SubjectEditorView");
            Assert.True(Button(editor, "SubjectEditorView", "saveBtn").CanExecute(null));
            service.GetCurrentSubject().SUBJECT.ReapplyValidation();
            Assert.False(service.GetCurrentSubject().SUBJECT.HasErrors);
            service.SaveCurrentSubject(null);

            Assert.Empty(dialogProxy.Calls);
            var stored = service.GetSubject(person);
            Assert.Equal("Brown Mary Ann", stored.Name1 + " " + stored.Name2);
        }

        /// <summary>
        /// On a new record naming a person (RecordSidePanel), chosen in the record's subjects grid:
        /// the subject panel's person boxes show the row's name parts; a surname and given names typed
        /// into them (written to the row's members their EditValue binds, as WPF writes them), then
        /// NameBox_LostFocus's call for a person, UpdateFullName with the boxes' texts (finding the
        /// boxes in the template needs WPF). The editor's save writes them to the person, read back.
        /// </summary>
        [Fact]
        public void NamesTypedIntoTheRecordSidePanelsSubjectPanelAreSavedWithTheRecord()
        {
            var panel = RecordSidePanel(out _, out _, out long[] persons, "Jones");
            Messenger.Default.Send(new ChangeSubjDocMessage { CurrentSubjDocLink = service.GetCurrentDocument().DetailContent.Records[0] });
            var row = (ExpandoVM)panel.SelectedSubject;
            string Box(string label) => ViewBindingTests.Bound(PersonBox("SubjectPanel", label), "EditValue");
            Assert.Equal("Jones", row[Box("Surname")]);
            row[Box("Surname")] = "Brown";
            row[Box("Given names")] = "Mary Ann";
            panel.UpdateFullName((string)row[Box("Surname")], (string)row[Box("Given names")], (string)row[Box("Prefix")], (string)row[Box("Suffix")]);
            service.UpdateDocSubjectsContent(service.GetCurrentDocument());
            service.SaveCurrentDocument();

            Assert.All(dialogProxy.Calls, c => Assert.Contains("System.Windows.Thickness", c));
            var stored = service.GetSubject(persons[0]);
            Assert.Equal("Brown Mary Ann", stored.Name1 + " " + stored.Name2);
        }
    }
}
