using System.Collections;
using System.Linq;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp.TemplateEditor;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The template editor's list tabs (issue 33), on a new file made by CreateNewDatabase, from the
    /// view models their views get from ViewModelLocator (PlaceFormatEditor, SourceTemplateEditor),
    /// made as SimpleIoc makes them.
    /// </summary>
    [Collection("DataAccess")]
    public class TemplateEditorJobTests : NewFileTests
    {
        // The view models stay registered with the messenger; Dispose gives it a new one.
        public TemplateEditorJobTests() : base("fenvalix-templates-", "family.clz", freshMessenger: true) { }

        /// <summary>The list a view's grid shows: its ItemsSource path on the view model.</summary>
        static IList Rows(object model, string view, string grid) =>
            (IList)ViewBindingTests.Bound(ViewBindingTests.Element(view, grid), "ItemsSource").Split('.').Aggregate(model, (m, name) => m.GetType().GetProperty(name).GetValue(m));

        /// <summary>Text typed into a view's grid column: written where the column's FieldName goes on the row.</summary>
        static void TypeInto(object row, string view, string column, string text) =>
            row.GetType().GetProperty((string)ViewBindingTests.Element(view, column).Attribute("FieldName")).SetValue(row, text);

        /// <summary>
        /// Two place formats and a citation category, each typed into a new grid row and saved by its
        /// tab's OK button, then read from the file by the tabs' view models made afresh. The new row
        /// is WPF's (the grid's AddingNewRow and its editor): the calls beneath it are made in their
        /// order (the view's handler asks the view model for the row, the grid adds it to the list it
        /// shows, the name is typed into its column).
        /// </summary>
        [Fact]
        public void TwoPlaceFormatsAndACitationCategoryAreSavedByTheirOKButtons()
        {
            var places = new PlaceFormatViewModel(service, dialogs);
            foreach (string name in new[] { "Town, County", "Parish, Town, County" })
            {
                PLACEFORMATLOOKUPVM row = places.NewPlaceFormat();
                Rows(places, "TemplateEditor/PlaceFormatView", "PlaceFormatGrid").Add(row);
                TypeInto(row, "TemplateEditor/PlaceFormatView", "PlaceFormatColumn", name);
            }
            EditorJoinTests.Button(places, "TemplateEditor/PlaceFormatView", "PFormatOKBtn").Execute(null);

            var sources = new SourceTemplateViewModel(service, dialogs);
            SOURCECATEGORYLOOKUPVM category = sources.NewCategory();
            Rows(sources, "TemplateEditor/CitationCategoriesView", "CategoryGrid").Add(category);
            TypeInto(category, "TemplateEditor/CitationCategoriesView", "CategoryColumn", "Church records");
            EditorJoinTests.Button(sources, "TemplateEditor/CitationCategoriesView", "CatOKBtn").Execute(null);

            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));
            // The master database has no place formats or categories; the data service lists them by name.
            Assert.Equal(new[] { "Parish, Town, County", "Town, County" }, new PlaceFormatViewModel(service, dialogs).PlaceFormatCollection.Select(f => f.FORMATNAME));
            Assert.Equal(new[] { "Church records" }, new SourceTemplateViewModel(service, dialogs).CategoriesModel.Categories.Select(c => c.CATEGORY));
        }
    }
}
