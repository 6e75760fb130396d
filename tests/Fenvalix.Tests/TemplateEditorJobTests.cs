using System.Collections;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp.TemplateEditor;
using Xunit;

namespace Fenvalix.Tests
{
    /// <summary>
    /// The template editor's list tabs, on a new file made by CreateNewDatabase, from the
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

        /// <summary>A value typed into a view's grid column: written where the column's FieldName goes on the row.</summary>
        static void TypeInto(object row, string view, string column, object text) =>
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

        /// <summary>
        /// A step of the information class tab whose last call shows one of its editors: that is a WPF
        /// view (ViewVM.NavigateExecute names UserControl, whose WPF bases Mono cannot load), so it
        /// throws there, all before it done.
        /// </summary>
        static void ShowsAnEditor(System.Action step)
        {
            System.Exception e = Record.Exception(step);
            while (e is TargetInvocationException) e = e.InnerException;
            Assert.IsType<System.TypeLoadException>(e);
        }

        /// <summary>
        /// Two place parts linked to a new place format with their levels (Add Link refused
        /// before a part is chosen), a source type and a category form named, a field added to the
        /// Book source type with its column and label width, each saved by its button; an information
        /// type added to the general fields and applied, then moved up on the tab made afresh; each
        /// read back. New rows and cells are WPF's: their calls are made as in the test above. The
        /// information class tab's constructor, selections and Add Type end by showing an editor
        /// (ShowsAnEditor): Add Type's calls are made in its order, the new row added after its editor
        /// is shown. Move Up looks its item up in the class, which Mono cannot (NavTreeViewModel is a
        /// DependencyObject, whose Equals Mono's WindowsBase leaves unimplemented): its calls are made
        /// with the item's index.
        /// </summary>
        [Fact]
        public void PlaceTypeLinksSourceTypesFormsFieldsAndInformationTypesAreMadeAndSaved()
        {
            const string placeView = "TemplateEditor/PlaceFormatView", formsView = "TemplateEditor/CitationCategoriesView", sourceView = "TemplateEditor/SourceTemplateView", classView = "TemplateEditor/InfoClassView";
            var places = new PlaceFormatViewModel(service, dialogs);
            PLACEFORMATLOOKUPVM format = places.NewPlaceFormat();
            Rows(places, placeView, "PlaceFormatGrid").Add(format);
            TypeInto(format, placeView, "PlaceFormatColumn", "Parish, County");
            EditorJoinTests.Button(places, placeView, "PFormatOKBtn").Execute(null);
            ScreenJoinTests.Set(places, placeView, "PlaceFormatGrid", "SelectedItem", format);
            Assert.False(EditorJoinTests.Button(places, placeView, "AddLinkBtn").CanExecute(null));
            foreach (var (part, level) in new[] { ("Parish", 2), ("County", 1) })
            {
                ScreenJoinTests.Set(places, placeView, "PlaceInfoTypeGrid", "SelectedItem", places.PlaceInfoTypeCollection.Single(t => t.Name == part));
                EditorJoinTests.Button(places, placeView, "AddLinkBtn").Execute(null);
                TypeInto(Rows(places, placeView, "PlaceLinkGrid").Cast<object>().Last(), placeView, "PTLLevel", (int?)level);
            }
            EditorJoinTests.Button(places, placeView, "PTLinksOKBtn").Execute(null);

            var sources = new SourceTemplateViewModel(service, dialogs);
            SOURCETYPELOOKUPVM type = sources.NewSourceType();
            Rows(sources, formsView, "SourceTypeGrid").Add(type);
            TypeInto(type, formsView, "SourceTypeColumn", "Parish register");
            EditorJoinTests.Button(sources, formsView, "STypeOKBtn").Execute(null);
            SOURCECATEGORYFORMLOOKUPVM form = sources.NewCatForm();
            Rows(sources, formsView, "CatFormGrid").Add(form);
            TypeInto(form, formsView, "CatFormColumn", "Transcript");
            EditorJoinTests.Button(sources, formsView, "CatFormOKBtn").Execute(null);
            SOURCETEMPLATEVM book = sources.SourceTemplateCollection.Single(t => t.SOURCETEMPLATENAME == "Book");
            ScreenJoinTests.Set(sources, sourceView, "SourceTypesGrid", "SelectedItem", book);
            IndexedNameListItem field = sources.CiteFieldTypeCollection.First(t => !sources.SourceFieldDescCollection.Any(d => d.INFOTYPECODE == t.ID));
            ScreenJoinTests.Set(sources, sourceView, "SourceFieldsGrid", "SelectedItem", field);
            EditorJoinTests.Button(sources, sourceView, "AddDescriptorBtn").Execute(null);
            TypeInto(sources.SourceFieldDescCollection.Last(), sourceView, "ColNo", 2L);
            TypeInto(sources.SourceFieldDescCollection.Last(), sourceView, "LabelWidth", 120L);
            EditorJoinTests.Button(sources, sourceView, "CFDescsOKBtn").Execute(null);

            InfoClassViewModel InfoClasses()
            {
                var model = (InfoClassViewModel)FormatterServices.GetUninitializedObject(typeof(InfoClassViewModel));
                ShowsAnEditor(() => typeof(InfoClassViewModel).GetConstructors().Single().Invoke(model, new object[] { service, dialogs }));
                return model;
            }
            void Select(InfoClassViewModel model, NavTreeViewModel item) => ShowsAnEditor(() => ScreenJoinTests.Set(model, classView, "NavInfoClassTree", "SelectedItem", item));
            NavTreeViewModel Class(InfoClassViewModel model, string name) => model.InfoClassItemsCollection[0].SubGroups.Single(c => c.Caption == name);
            var classes = InfoClasses();
            NavTreeViewModel general = Class(classes, "General fields");
            Select(classes, general);
            Assert.True(EditorJoinTests.Button(classes, classView, "AddButton").CanExecute(null));
            Assert.True((bool)ScreenJoinTests.Call(classes, "CloseActiveEdit"));
            ShowsAnEditor(() => ScreenJoinTests.Call(classes, "ResetInfoTypeEditor", (long?)general.NavTreeItem.ItemID));
            ScreenJoinTests.Call(classes, "AddNewModelToTree", new NavTreeModel { Caption = classes.InformationType.LABEL, Level = -1, SortOrder = general.SubGroups.Count,
                ImageFilename = "", ParentItemID = classes.InformationType.CLASSCODE.GetValueOrDefault() }, general);
            ScreenJoinTests.Set(classes, "TemplateEditor/InfoTypeEditorView", "infodescName", "EditValue", "Occupation");
            EditorJoinTests.Button(classes, "TemplateEditor/InfoTypeEditorView", "infotypeApplyBtn").Execute(null);
            classes = InfoClasses();
            general = Class(classes, "General fields");
            int last = general.SubGroups.Count - 1;
            Select(classes, general.SubGroups[last]);
            Assert.True(EditorJoinTests.Button(classes, classView, "MoveUpButton").CanExecute(null));
            general.SubGroups.Move(last, last - 1);
            ScreenJoinTests.Call(classes, "ReorderSubGroups", general);
            ScreenJoinTests.Call(classes, "UpdateGroupOrder", general.SubGroups[last - 1], general, false, true, -1);

            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));
            Assert.Equal(new[] { "County 1", "Parish 2" }, service.GetPlaceTypeLinks(format.PLACEFORMATCODE).PlaceTypeLinks.Select(l => l.InfoTypeName + " " + l.LEVEL).OrderBy(l => l));
            sources = new SourceTemplateViewModel(service, dialogs);
            Assert.Contains("Parish register", sources.SourceTypesModel.SourceTypes.Select(t => t.SOURCETYPENAME));
            Assert.Equal(new[] { "Transcript" }, sources.CategoryFormsModel.CategoryForms.Select(f => f.CATEGORYFORM));
            ScreenJoinTests.Set(sources, sourceView, "SourceTypesGrid", "SelectedItem", sources.SourceTemplateCollection.Single(t => t.SOURCETEMPLATENAME == "Book"));
            SOURCEFIELDDESCRIPTORVM added = sources.SourceFieldDescCollection.Single(d => d.INFOTYPECODE == field.ID);
            Assert.Equal((2L, 120L), (added.COLUMNNO, added.LABELWIDTH));
            classes = InfoClasses();
            var types = Class(classes, "General fields").SubGroups.Select(t => t.Caption).ToList();
            Assert.Equal("Occupation", types[types.Count - 2]);
            // The master numbers each class's types, so Move Up is enabled on a second one.
            Select(classes, Class(classes, "Place fields").SubGroups[1]);
            Assert.True(EditorJoinTests.Button(classes, classView, "MoveUpButton").CanExecute(null));
        }

        /// <summary>
        /// A source template typed into a new row of the source types grid, with no template selected
        /// yet, is saved by the grid's OK button.
        /// </summary>
        [Fact]
        public void NewSourceTemplateIsSavedByItsOKButtonWithNoTemplateSelected()
        {
            const string sourceView = "TemplateEditor/SourceTemplateView";
            var sources = new SourceTemplateViewModel(service, dialogs);
            SOURCETEMPLATEVM template = sources.NewSourceTemplate();
            Rows(sources, sourceView, "SourceTypesGrid").Add(template);
            TypeInto(template, sourceView, "SourceTemplateColumn", "Parish magazine");
            Assert.True(EditorJoinTests.Button(sources, sourceView, "STypeOKBtn").CanExecute(null));
            EditorJoinTests.Button(sources, sourceView, "STypeOKBtn").Execute(null);

            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));
            Assert.Contains("Parish magazine", new SourceTemplateViewModel(service, dialogs).SourceTemplateCollection.Select(t => t.SOURCETEMPLATENAME));
        }

        /// <summary>
        /// A link added under a saved place format, then the format renamed and saved by the formats'
        /// OK button: the link is still in the links grid, and the links' OK button stores it.
        /// </summary>
        [Fact]
        public void UnsavedPlaceTypeLinkIsKeptWhenThePlaceFormatsAreSaved()
        {
            const string placeView = "TemplateEditor/PlaceFormatView";
            var places = new PlaceFormatViewModel(service, dialogs);
            PLACEFORMATLOOKUPVM format = places.NewPlaceFormat();
            Rows(places, placeView, "PlaceFormatGrid").Add(format);
            TypeInto(format, placeView, "PlaceFormatColumn", "Town, County");
            EditorJoinTests.Button(places, placeView, "PFormatOKBtn").Execute(null);
            ScreenJoinTests.Set(places, placeView, "PlaceFormatGrid", "SelectedItem", format);
            ScreenJoinTests.Set(places, placeView, "PlaceInfoTypeGrid", "SelectedItem", places.PlaceInfoTypeCollection.Single(t => t.Name == "County"));
            EditorJoinTests.Button(places, placeView, "AddLinkBtn").Execute(null);
            TypeInto(format, placeView, "PlaceFormatColumn", "Town, Shire");
            EditorJoinTests.Button(places, placeView, "PFormatOKBtn").Execute(null);

            Assert.Single(Rows(places, placeView, "PlaceLinkGrid"));
            EditorJoinTests.Button(places, placeView, "PTLinksOKBtn").Execute(null);
            Assert.True(dialogProxy.Calls.Count == 0, string.Join("\n", dialogProxy.Calls));
            Assert.Equal(new[] { "County" }, service.GetPlaceTypeLinks(format.PLACEFORMATCODE).PlaceTypeLinks.Select(l => l.InfoTypeName));
        }

        /// <summary>
        /// A role deleted on the roles list and the deletion cancelled (its Delete and Cancel
        /// buttons), then the role renamed: the Save button is enabled and writes the new name.
        /// </summary>
        [Fact]
        public void RoleRestoredByCancelThenRenamedIsSavedByTheRolesSaveButton()
        {
            var editor = new EventsRolesViewModel(service, dialogs);
            ROLELOOKUPVM role = editor.RolesCollection.First();
            long code = role.ROLECODE;
            editor.SelectedRole = role;
            editor.DeleteRole.Execute(null);
            editor.CancelRoles.Execute(null);
            Assert.Contains(role, editor.RolesCollection);

            role.ROLEDESCRIPTOR = "Godparent";
            Assert.True(editor.SaveRoles.CanExecute(null));
            editor.SaveRoles.Execute(null);
            Assert.Equal("Godparent", new EventsRolesViewModel(service, dialogs).RolesCollection.Single(r => r.ROLECODE == code).ROLEDESCRIPTOR);
        }

        /// <summary>
        /// The template editor's tabs with no template open, shown for an administrator and then for a
        /// user who is not one. TemplatesMainView's SetTabVisibility is WPF: its steps (the Show list
        /// made visible, then the Hide list collapsed) are made here on the set of visible tabs.
        /// </summary>
        [Fact]
        public void ListTabsShownForANonAdministratorLeaveOutInfoAndNews()
        {
            var visible = new System.Collections.Generic.HashSet<TEScreenTypes>();
            DevExpress.Mvvm.Messenger.Default.Register<Fenvalix.MainApp.SetTEScreenVisibilityMessage>(this, m => { visible.UnionWith(m.Show); visible.ExceptWith(m.Hide); });
            var tabs = new TemplatesMainViewModel(service, config);
            tabs.ShowTemplateDesigners(false);
            tabs.ShowTemplateDesigners(false, false);

            Assert.Equal(new[] { TEScreenTypes.Template, TEScreenTypes.Events, TEScreenTypes.Places, TEScreenTypes.Sources, TEScreenTypes.CiteCategories }.OrderBy(t => t), visible.OrderBy(t => t));
        }
    }
}
