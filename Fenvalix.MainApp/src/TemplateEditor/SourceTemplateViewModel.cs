/*
 * Backs an editor panel for source templates, their field descriptors, and the source type,
 * category and category form lookup lists, all loaded from the injected data service in the
 * constructor. Each list has a Save and Cancel command pair whose can-execute checks read the
 * model's change tracking. Each also has a Delete command that only removes the selected row from
 * the in-memory collection until Save runs. Selecting a template loads its format model, and the
 * descriptor commands edit that model's collection. AllowSourceTemplateChange reports whether that
 * collection is free of unsaved edits. A shutdown message registered in the constructor runs
 * save-or-discard prompts for templates and then descriptors before the application closes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class SourceTemplateViewModel : FenvalixPanelViewModel
    {
        private IDataService _DataService;
        IFenvalixDialogService _DialogService;
        /// <summary>
        /// Holds the template list; SourceTemplateCollection reads and writes straight through it,
        /// so this must be set before that property is touched.
        /// </summary>
        private Fenvalix.DataService.Wrappers.SourceTemplatesModelVM _SourceTemplatesModel;
        /// <summary>
        /// Format model of the selected template, null until a template is selected and reset to
        /// null by NewSourceTemplate. Several members assign this field directly, so those
        /// assignments raise no SourceTemplateFormatModel notification.
        /// </summary>
        private SourceTemplateFormatModelVM _SourceTemplateFormatModel;
        /// <summary>
        /// Info types offered when adding a descriptor, exposed to the view as
        /// CiteFieldTypeCollection.
        /// </summary>
        private ObservableCollection<IndexedNameListItem> _SourceFields;
        private SourceCategoriesVM _CategoriesModel;
        private SourceCategoryFormsVM _CategoryFormsModel;
        private SourceTypesModelVM _SourceTypesModel;

        /// <summary>
        /// Save and Cancel pairs exist per list; the CFieldDescs pair acts on the descriptors of
        /// the loaded format model rather than on the template list.
        /// </summary>
        public DelegateCommand SaveSourceTemplate { get; set; }
        public DelegateCommand CancelSourceTemplate { get; set; }
        public DelegateCommand SaveCFieldDescs { get; set; }
        public DelegateCommand CancelCFieldDescs { get; set; }
        public DelegateCommand DeleteSourceFieldDesc { get; set; }
        public DelegateCommand DeleteSourceTemplate { get; set; }
        public DelegateCommand DeleteCategory { get; set; }
        public DelegateCommand DeleteCategoryForm { get; set; }
        public DelegateCommand DeleteSourceType { get; set; }
        /// <summary>
        /// AddDescriptor and RemoveDescriptor edit the descriptor collection of the loaded format
        /// model.
        /// </summary>
        public DelegateCommand AddDescriptor { get; set; }
        public DelegateCommand RemoveDescriptor { get; set; }
        public DelegateCommand SaveCategories { get; set; }
        public DelegateCommand SaveCategoryForms { get; set; }
        public DelegateCommand SaveSourceTypes { get; set; }
        public DelegateCommand CancelCategories { get; set; }
        public DelegateCommand CancelCategoryForms { get; set; }
        public DelegateCommand CancelSourceTypes { get;  set; }

        /// <summary>
        /// The selected template follows the grid, while _currentSourceTemplate is set from it on
        /// selection but left unchanged when the selection is cleared. Descriptor saves therefore
        /// still attach to the last selected template.
        /// </summary>
        private SOURCETEMPLATEVM _selectedSourceTemplate;
        private SOURCETEMPLATEVM _currentSourceTemplate;
        private SOURCEFIELDDESCRIPTORVM _selectedSourceFieldDesc;
        private IndexedNameListItem _selectedInfoType;
        private SOURCECATEGORYLOOKUPVM _selectedCategory;
        private SOURCECATEGORYFORMLOOKUPVM _selectedCategoryForm;
        private SOURCETYPELOOKUPVM _selectedSourceType;
        private List<EnumLabelBinder> _LanguageList;
        /// <summary>
        /// Filled by GetLists, which writes this field without a change notification.
        /// </summary>
        private ObservableCollection<IndexedNameListItem> _v3FieldList;

        public Fenvalix.DataService.Wrappers.SOURCETEMPLATEVM CurrentSourceTemplate
        {
            get { return _currentSourceTemplate; }
            set
            {
                _currentSourceTemplate = value;
                RaisePropertyChanged("CurrentSourceTemplate");
            }
        }
        public SourceTemplatesModelVM SourceTemplatesModel
        {
            get { return _SourceTemplatesModel; }
            set
            {
                _SourceTemplatesModel = value;
                RaisePropertyChanged("SourceTemplatesModel");
            }
        }

        /// <summary>
        /// Both accessors dereference _SourceTemplatesModel without a null check, so they require a
        /// loaded template model.
        /// </summary>
        public ChangeTrackingCollection<SOURCETEMPLATEVM> SourceTemplateCollection
        {
            get
            {
                return _SourceTemplatesModel.SourceTemplates;
            }
            set
            {
                _SourceTemplatesModel.SourceTemplates = value;
                RaisePropertyChanged("SourceTemplateCollection");
            }
        }

        public SourceTemplateFormatModelVM SourceTemplateFormatModel
        {
            get { return _SourceTemplateFormatModel; }
            set
            {
                _SourceTemplateFormatModel = value;
                RaisePropertyChanged("SourceTemplateFormatModel");
            }
        }

        /// <summary>
        /// Returns null while no format model is loaded, so a bound grid shows nothing; the setter,
        /// unlike the getter, requires a loaded format model.
        /// </summary>
        public ChangeTrackingCollection<SOURCEFIELDDESCRIPTORVM> SourceFieldDescCollection
        {
            get
            {
                if (_SourceTemplateFormatModel != null)
                    return _SourceTemplateFormatModel.CFieldDescriptors;
                return null;
            }
            set
            {
                _SourceTemplateFormatModel.CFieldDescriptors = value;
                RaisePropertyChanged("SourceFieldDescCollection");
            }
        }

        public ObservableCollection<IndexedNameListItem> CiteFieldTypeCollection
        {
            get { return _SourceFields; }
            set
            {
                _SourceFields = value;
                RaisePropertyChanged("CiteFieldTypeCollection");
            }
        }

        public SourceCategoriesVM CategoriesModel
        {
            get { return _CategoriesModel; }
            set
            {
                _CategoriesModel = value;
                RaisePropertyChanged("CategoriesModel"); ;
            }
        }
        public SourceCategoryFormsVM CategoryFormsModel
        {
            get { return _CategoryFormsModel; }
            set
            {
                _CategoryFormsModel = value;
                RaisePropertyChanged("CategoryFormsModel"); ;
            }
        }

        public SourceTypesModelVM SourceTypesModel
        {
            get { return _SourceTypesModel; }
            set
            {
                _SourceTypesModel = value;
                RaisePropertyChanged("SourceTypesModel"); ;
            }
        }
        public ObservableCollection<IndexedNameListItem> V3FieldList
        {
            get { return _v3FieldList; }
            set
            {
                _v3FieldList = value;
                RaisePropertyChanged("V3FieldList");
            }
        }

        public List<EnumLabelBinder> LanguageList
        {
            get { return _LanguageList; }
            set
            {
                _LanguageList = value;
                RaisePropertyChanged("LanguageList");
            }
        }

        #region Selected Items

        /// <summary>
        /// Stores only values whose runtime type is exactly IndexedNameListItem and silently
        /// ignores others. It raises no property or command notification, so AddDescriptor is not
        /// refreshed from here.
        /// </summary>
        public object SelectedInfoType
        { 
            get { return _selectedInfoType; }
            set
            {
                if (value != null)
                {
                    // Reference comparison: selecting the same item again returns before any work.
                    if (_selectedInfoType != null && _selectedInfoType == value as IndexedNameListItem)
                        return;
                    if (value.GetType() == typeof(IndexedNameListItem))
                        _selectedInfoType = (IndexedNameListItem)value;
                }
                else
                {
                    if (_selectedInfoType != null)
                        _selectedInfoType = null;
                }
            }
        }

        /// <summary>
        /// Setting a new template loads its format model and makes it current. Clearing writes null
        /// directly, so no SelectedSourceTemplate notification is raised in that case.
        /// </summary>
        public object SelectedSourceTemplate { 
            get { return _selectedSourceTemplate; }
            set
            {
                if (value != null)
                {
                    if (_selectedSourceTemplate != null)
                    {
                        if (_selectedSourceTemplate == value as SOURCETEMPLATEVM)
                            return;
                    }
                    else
                    {
                        // Raised only on the change from no selection to some selection, and
                        // before the new value is stored below.
                        this.DeleteSourceTemplate.RaiseCanExecuteChanged();
                    }
                    // Exact type match; a value of any other type, including a derived one, leaves
                    // the selection unchanged.
                    if (value.GetType() == typeof(SOURCETEMPLATEVM))
                    {
                        SetValue(ref _selectedSourceTemplate, (SOURCETEMPLATEVM)value, "SelectedSourceTemplate");
                        this.CurrentSourceTemplate = _selectedSourceTemplate;
                        // Loads the descriptors for the new template by code and name and replaces
                        // the previous format model, whatever state its descriptors were in.
                        _SourceTemplateFormatModel = _DataService.GetSourceTemplateFormat(_selectedSourceTemplate.SOURCETEMPLATECODE, _selectedSourceTemplate.SOURCETEMPLATENAME);
                        // Both notifications are needed because the format model field was
                        // assigned directly; bindings re-read the descriptor grid and the change
                        // permission.
                        RaisePropertyChanged("SourceFieldDescCollection");
                        RaisePropertyChanged("AllowSourceTemplateChange");
                    }
                }
                else
                {
                    // The delete command is refreshed only when a selection actually existed
                    // before clearing.
                    if (_selectedSourceTemplate != null)
                    {
                        _selectedSourceTemplate = null;
                        this.DeleteSourceTemplate.RaiseCanExecuteChanged();
                    }
                    else
                        _selectedSourceTemplate = null;
                }
            }
        }

        /// <summary>
        /// Same selection pattern as SelectedSourceTemplate, but selecting a descriptor loads
        /// nothing and only refreshes DeleteSourceFieldDesc on the change from none to some.
        /// </summary>
        public object SelectedSourceFieldDesc { 
            get { return _selectedSourceFieldDesc; }
            set
            {
                if (value != null)
                {
                    if (_selectedSourceFieldDesc != null)
                    {
                        if (_selectedSourceFieldDesc == (SOURCEFIELDDESCRIPTORVM)value)
                            return;
                    }
                    else
                    {
                        this.DeleteSourceFieldDesc.RaiseCanExecuteChanged();
                    }
                    if (value.GetType() == typeof(SOURCEFIELDDESCRIPTORVM))
                        SetValue(ref _selectedSourceFieldDesc, (SOURCEFIELDDESCRIPTORVM)value, "SelectedSourceFieldDesc");
                }
                else
                {
                    if (_selectedSourceFieldDesc != null)
                    {
                        _selectedSourceFieldDesc = null;
                        this.DeleteSourceFieldDesc.RaiseCanExecuteChanged();
                    }
                    else
                        _selectedSourceFieldDesc = null;
                }
            }
        }
        /// <summary>
        /// Category, category form and source type selections follow the same pattern, each
        /// refreshing only its own Delete command.
        /// </summary>
        public object SelectedCategory
        {
            get { return _selectedCategory; }
            set
            {
                if (value != null)
                {
                    if (_selectedCategory != null)
                    {
                        if (_selectedCategory == (SOURCECATEGORYLOOKUPVM)value)
                            return;
                    }
                    else
                    {
                        this.DeleteCategory.RaiseCanExecuteChanged();
                    }
                    if (value.GetType() == typeof(SOURCECATEGORYLOOKUPVM))
                        SetValue(ref _selectedCategory, (SOURCECATEGORYLOOKUPVM)value, "SelectedCategory");
                }
                else
                {
                    if (_selectedCategory != null)
                    {
                        _selectedCategory = null;
                        this.DeleteCategory.RaiseCanExecuteChanged();
                    }
                    else
                        _selectedCategory = null;
                }
            }
        }
        /// <summary>
        /// Refreshes DeleteCategoryForm on the change from none to some and on clearing an existing
        /// selection.
        /// </summary>
        public object SelectedCategoryForm
        {
            get { return _selectedCategoryForm; }
            set
            {
                if (value != null)
                {
                    if (_selectedCategoryForm != null)
                    {
                        if (_selectedCategoryForm == (SOURCECATEGORYFORMLOOKUPVM)value)
                            return;
                    }
                    else
                    {
                        this.DeleteCategoryForm.RaiseCanExecuteChanged();
                    }
                    if (value.GetType() == typeof(SOURCECATEGORYFORMLOOKUPVM))
                        SetValue(ref _selectedCategoryForm, (SOURCECATEGORYFORMLOOKUPVM)value, "SelectedCategoryForm");
                }
                else
                {
                    if (_selectedCategoryForm != null)
                    {
                        _selectedCategoryForm = null;
                        this.DeleteCategoryForm.RaiseCanExecuteChanged();
                    }
                    else
                        _selectedCategoryForm = null;
                }
            }
        }
        /// <summary>
        /// Refreshes DeleteSourceType on the change from none to some and on clearing an existing
        /// selection.
        /// </summary>
        public object SelectedSourceType
        {
            get { return _selectedSourceType; }
            set
            {
                if (value != null)
                {
                    if (_selectedSourceType != null)
                    {
                        if (_selectedSourceType == (SOURCETYPELOOKUPVM)value)
                            return;
                    }
                    else
                    {
                        this.DeleteSourceType.RaiseCanExecuteChanged();
                    }
                    if (value.GetType() == typeof(SOURCETYPELOOKUPVM))
                        SetValue(ref _selectedSourceType, (SOURCETYPELOOKUPVM)value, "SelectedSourceType");
                }
                else
                {
                    if (_selectedSourceType != null)
                    {
                        _selectedSourceType = null;
                        this.DeleteSourceType.RaiseCanExecuteChanged();
                    }
                    else
                        _selectedSourceType = null;
                }
            }
        }
        #endregion

        /// <summary>
        /// Returns true while no format model is loaded. Otherwise it is the negation of the
        /// descriptor collection's IsChanged. Example: with no template selected this is true; once
        /// a loaded model's descriptors report IsChanged, it turns false until they are saved or
        /// rejected.
        /// </summary>
        public bool AllowSourceTemplateChange
        {
            get
            {
                if (_SourceTemplateFormatModel == null )
                    return true;
                // IsChanged is not observed by this class, so every descriptor edit path re-raises
                // this property by hand.
                return !SourceFieldDescCollection.IsChanged;
            }
        }        
        

        #region ViewModel Contructor

        /// <summary>
        /// Loads the template list, info types, source types, categories and category forms up
        /// front; the format model stays null until a template is selected.
        /// </summary>
        public SourceTemplateViewModel(IDataService dataService, IFenvalixDialogService dialogService)
            : base()
        {
            _DataService = dataService;
            _DialogService = dialogService;

            _SourceTemplatesModel = _DataService.GetSourceTemplates();
            _SourceFields = _DataService.SourceFieldInfoTypeList();
            _SourceTypesModel = _DataService.GetSourceTypes();
            _CategoriesModel = _DataService.GetSourceCategories();
            _CategoryFormsModel = _DataService.GetSourceCategoryForms();
            _SourceTemplateFormatModel = null;

            SaveSourceTemplate = new DelegateCommand(this.ExecuteSaveSourceTemplates, this.CanSaveSourceTemplates);
            CancelSourceTemplate = new DelegateCommand(this.ExecuteCancelSourceTemplates, this.CanCancelSourceTemplates);
            SaveCFieldDescs = new DelegateCommand(this.ExecuteSaveSourceFieldDescs, this.CanSaveSourceFieldDescs);
            CancelCFieldDescs = new DelegateCommand(this.ExecuteCancelSourceFieldDescs, this.CanCancelSourceFieldDescs);
            SaveCategoryForms = new DelegateCommand(this.ExecuteSaveCategoryForms, this.CanSaveCategoryForms);
            CancelCategoryForms = new DelegateCommand(this.ExecuteCancelCategoryForms, this.CanCancelCategoryForms);
            SaveCategories = new DelegateCommand(this.ExecuteSaveCategories, this.CanSaveCategories);
            CancelCategories = new DelegateCommand(this.ExecuteCancelCategories, this.CanCancelCategories);
            SaveSourceTypes = new DelegateCommand(this.ExecuteSaveSourceTypes, this.CanSaveSourceTypes);
            CancelSourceTypes = new DelegateCommand(this.ExecuteCancelSourceTypes, this.CanCancelSourceTypes);

            DeleteSourceTemplate = new DelegateCommand(this.ExecuteDeleteSourceTemplate, this.CanDeleteSourceTemplate);
            DeleteSourceFieldDesc = new DelegateCommand(this.ExecuteDeleteSourceFieldDesc, this.CanDeleteSourceFieldDesc);
            DeleteCategory = new DelegateCommand(this.ExecuteDeleteCategory, this.CanDeleteCategory);
            DeleteCategoryForm = new DelegateCommand(this.ExecuteDeleteCategoryForm, this.CanDeleteCategoryForm);
            DeleteSourceType = new DelegateCommand(this.ExecuteDeleteSourceType, this.CanDeleteSourceType);

            AddDescriptor = new DelegateCommand(this.ExecuteAddDescriptor, this.CanAddDescriptor);
            RemoveDescriptor = new DelegateCommand(this.ExecuteRemoveDescriptor, this.CanRemoveDescriptor);
            // Subscribes this instance to Action<bool> messages sent with the CONFIRMING SHUTDOWN
            // token; the false argument keeps derived message types from being delivered.
            DevExpress.Mvvm.Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, this.ShutdownActionMessageMonitor);
            // GetLists writes backing fields directly, which suffices here because bindings read
            // them after construction.
            this.GetLists();
            _selectedSourceTemplate = null;
            _selectedSourceFieldDesc = null;
            _selectedInfoType = null;
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Writes the backing fields without raising notifications, so calling it after the view
        /// has bound does not refresh the V3FieldList or LanguageList bindings.
        /// </summary>
        public void GetLists()
        {
            _v3FieldList = _DataService.C3FieldList();
            _LanguageList = _DataService.GetLanguageTypes();
        }
        #endregion

        #region Command Methods
        /// <summary>
        /// Once the templates are saved, the format model for the selected template is reloaded,
        /// unless the descriptors have unsaved changes. This makes the descriptors reflect the
        /// stored state.
        /// </summary>
        private void ExecuteSaveSourceTemplates()
        {
            _DataService.SaveSourceTemplates(_SourceTemplatesModel);
            if(_selectedSourceTemplate != null && AllowSourceTemplateChange)
            { 
                _SourceTemplateFormatModel = _DataService.GetSourceTemplateFormat(_selectedSourceTemplate.SOURCETEMPLATECODE, _selectedSourceTemplate.SOURCETEMPLATENAME);
                RaisePropertyChanged("SourceFieldDescCollection");
                RaisePropertyChanged("AllowSourceTemplateChange");
            }
        }

        /// <summary>
        /// Requires changed templates; a loaded format model is not needed, so template edits can
        /// be saved while no template is selected.
        /// </summary>
        private bool CanSaveSourceTemplates()
        {
            return (_SourceTemplatesModel != null) && SourceTemplateCollection.IsChanged;
        }
        /// <summary>
        /// Rejects template list changes and then reloads the format model for the selected
        /// template, unless the descriptors have unsaved changes.
        /// </summary>
        private void ExecuteCancelSourceTemplates()
        {
            SourceTemplatesModel.RejectChanges();
            if (_selectedSourceTemplate != null && AllowSourceTemplateChange)
            {
                _SourceTemplateFormatModel = _DataService.GetSourceTemplateFormat(_selectedSourceTemplate.SOURCETEMPLATECODE, _selectedSourceTemplate.SOURCETEMPLATENAME);
                RaisePropertyChanged("SourceFieldDescCollection");
                RaisePropertyChanged("AllowSourceTemplateChange");
            }
        }

        /// <summary>
        /// Uses the same condition as saving, so Save and Cancel for templates enable and disable
        /// together.
        /// </summary>
        private bool CanCancelSourceTemplates()
        {
            return (_SourceTemplatesModel != null) && SourceTemplateCollection.IsChanged;
        }

        /// <summary>
        /// Stamps the format model with CurrentSourceTemplate before saving so the descriptors are
        /// stored under that template. The permission is re-raised so the view can re-read it after
        /// the save.
        /// </summary>
        private void ExecuteSaveSourceFieldDescs()
        {
            _SourceTemplateFormatModel.CurrentSourceTemplate = _currentSourceTemplate;
            _DataService.SaveSourceTemplateFormat( _SourceTemplateFormatModel );
            RaisePropertyChanged("AllowSourceTemplateChange");
        }

        /// <summary>
        /// The null check must come first because SourceFieldDescCollection returns null when no
        /// format model is loaded.
        /// </summary>
        private bool CanSaveSourceFieldDescs()
        {
            return (_SourceTemplateFormatModel != null) && SourceFieldDescCollection.IsChanged;
        }

        /// <summary>
        /// Source types, categories and category forms each use a RejectChanges and Save pair on
        /// their own model, enabled only while that model reports IsChanged.
        /// </summary>
        private void ExecuteCancelSourceTypes()
        {
            this.SourceTypesModel.RejectChanges();
        }

        private bool CanCancelSourceTypes()
        {
            return (SourceTypesModel != null) && SourceTypesModel.IsChanged;
        }

        /// <summary>
        /// Sends the whole source type model, including rows removed by DeleteSourceType, to the
        /// data service.
        /// </summary>
        private void ExecuteSaveSourceTypes()
        {
            _DataService.SaveSourceTypes(SourceTypesModel);
        }

        private bool CanSaveSourceTypes()
        {
            return (SourceTypesModel != null) && SourceTypesModel.IsChanged;
        }
        private void ExecuteCancelCategories()
        {
            this.CategoriesModel.RejectChanges();
        }

        private bool CanCancelCategories()
        {
            return (CategoriesModel != null) && CategoriesModel.IsChanged;
        }

        /// <summary>
        /// Sends the whole category model, including rows removed by DeleteCategory, to the data
        /// service.
        /// </summary>
        private void ExecuteSaveCategories()
        {
            _DataService.SaveSourceCategories(CategoriesModel);
        }

        private bool CanSaveCategories()
        {
            return (CategoriesModel != null) && CategoriesModel.IsChanged;
        }
        private void ExecuteCancelCategoryForms()
        {
            this.CategoryFormsModel.RejectChanges();
        }

        private bool CanCancelCategoryForms()
        {
            return (CategoryFormsModel != null) && CategoryFormsModel.IsChanged;
        }

        /// <summary>
        /// Sends the whole category form model, including rows removed by DeleteCategoryForm, to
        /// the data service.
        /// </summary>
        private void ExecuteSaveCategoryForms()
        {
            _DataService.SaveSourceCategoryForms(CategoryFormsModel);
        }

        private bool CanSaveCategoryForms()
        {
            return (CategoryFormsModel != null) && CategoryFormsModel.IsChanged;
        }

        /// <summary>
        /// Rejects changes on the whole format model, then re-raises the permission so views
        /// re-read it after the rollback.
        /// </summary>
        private void ExecuteCancelSourceFieldDescs()
        {
            this.SourceTemplateFormatModel.RejectChanges();
            RaisePropertyChanged("AllowSourceTemplateChange");
        }

        private bool CanCancelSourceFieldDescs()
        {
            return (_SourceTemplateFormatModel != null) && SourceFieldDescCollection.IsChanged;
        }

        /// <summary>
        /// Removes only from the in-memory collection; the data service receives the model holding
        /// that collection when SaveSourceTemplate runs. The selection field still refers to the
        /// removed item until the view assigns a new selection.
        /// </summary>
        private void ExecuteDeleteSourceTemplate()
        {
            this.SourceTemplateCollection.Remove(_selectedSourceTemplate);
        }

        private bool CanDeleteSourceTemplate()
        {
            return (_selectedSourceTemplate != null);
        }

        /// <summary>
        /// Same body as ExecuteRemoveDescriptor; CanDeleteSourceFieldDesc checks only the
        /// selection, while CanRemoveDescriptor also requires a loaded format model.
        /// </summary>
        private void ExecuteDeleteSourceFieldDesc()
        {
            this.SourceFieldDescCollection.Remove(_selectedSourceFieldDesc);
            RaisePropertyChanged("AllowSourceTemplateChange");
        }

        private bool CanDeleteSourceFieldDesc()
        {
            return (_selectedSourceFieldDesc != null);
        }

        private bool CanDeleteSourceType()
        {
            return (_selectedSourceType != null);
        }
        /// <summary>
        /// Removes from the model's SourceTypes list only; nothing reaches the data service until
        /// SaveSourceTypes runs.
        /// </summary>
        private void ExecuteDeleteSourceType()
        {
            this.SourceTypesModel.SourceTypes.Remove(_selectedSourceType);
        }

        private bool CanDeleteCategoryForm()
        {
            return (_selectedCategoryForm != null);
        }
        /// <summary>
        /// Removes from the model's CategoryForms list only; nothing reaches the data service until
        /// SaveCategoryForms runs.
        /// </summary>
        private void ExecuteDeleteCategoryForm()
        {
            this.CategoryFormsModel.CategoryForms.Remove(_selectedCategoryForm);
        }
        private bool CanDeleteCategory()
        {
            return (_selectedCategory != null);
        }
        /// <summary>
        /// Removes from the model's Categories list only; nothing reaches the data service until
        /// SaveCategories runs.
        /// </summary>
        private void ExecuteDeleteCategory()
        {
            this.CategoriesModel.Categories.Remove(_selectedCategory);
        }

        /// <summary>
        /// Asks the data service for a descriptor keyed by the selected template's code and the
        /// selected info type's ID and Name, wraps it and appends it to the loaded descriptors.
        /// </summary>
        private void ExecuteAddDescriptor()
        {
            SOURCEFIELDDESCRIPTORVM nuDesc = new SOURCEFIELDDESCRIPTORVM(_DataService.GetSourceFieldDescriptor(_selectedSourceTemplate.SOURCETEMPLATECODE, _selectedInfoType.ID, _selectedInfoType.Name, true));
            this.SourceFieldDescCollection.Add(nuDesc);
            RaisePropertyChanged("AllowSourceTemplateChange");
        }

        /// <summary>
        /// All three references dereferenced by ExecuteAddDescriptor must be set, which makes
        /// adding impossible before a template is selected and its format model loaded.
        /// </summary>
        private bool CanAddDescriptor()
        {
            return (_selectedSourceTemplate != null) && (_selectedInfoType != null) && (_SourceTemplateFormatModel != null);
        }

        private void ExecuteRemoveDescriptor()
        {
            this.SourceFieldDescCollection.Remove(_selectedSourceFieldDesc);
            RaisePropertyChanged("AllowSourceTemplateChange");
        }

        private bool CanRemoveDescriptor()
        {
            return (_SourceTemplateFormatModel != null ) && (_selectedSourceFieldDesc != null);
        }

        /// <summary>
        /// Presets new Source Template entity and clears the active source field descriptor model.
        /// First checks if current descriptors should be cancelled or saved.
        /// </summary>
        public SOURCETEMPLATEVM NewSourceTemplate()
        {
            if (( _SourceTemplateFormatModel != null ) && SourceTemplateFormatModel.CFieldDescriptors.IsChanged)
            {
                // The prompt names the template that owns the pending descriptors. Yes saves them
                // under CurrentSourceTemplate, and any other answer rolls the format model back.
                if (_DialogService.ShowYesNoMessage("Do you want to save changes you made to the " + _SourceTemplateFormatModel.SourceTemplateName + " source template?", "Changes exist under the last source template...", MessageBoxButtonDefault.Button3))
                {
                    _SourceTemplateFormatModel.CurrentSourceTemplate = _currentSourceTemplate;
                    _DataService.SaveSourceTemplateFormat(_SourceTemplateFormatModel);
                }
                else
                    _SourceTemplateFormatModel.RejectChanges();
                                
            }
            // flush descriptor selection and active model
            _selectedSourceFieldDesc = null;
            // Dropping the format model makes AllowSourceTemplateChange true and
            // SourceFieldDescCollection null, though neither change is announced here.
            _SourceTemplateFormatModel = null;
            // The returned template is not added to any collection here; the caller decides where
            // it goes.
            return new SOURCETEMPLATEVM(_DataService.GetSourceTemplate(0));
        }
        /// <summary>
        /// Unlike NewSourceTemplate, these factories leave the format model loaded and only drop
        /// the descriptor selection, without a notification.
        /// </summary>
        public SOURCETYPELOOKUPVM NewSourceType()
        {
            // flush descriptor selection
            _selectedSourceFieldDesc = null;
            return new SOURCETYPELOOKUPVM(_DataService.GetSourceType(0));
        }
        public SOURCECATEGORYLOOKUPVM NewCategory()
        {
            _selectedSourceFieldDesc = null;
            return new SOURCECATEGORYLOOKUPVM(_DataService.GetSourceCategory(0));
        }
        public SOURCECATEGORYFORMLOOKUPVM NewCatForm()
        {
            _selectedSourceFieldDesc = null;
            return new SOURCECATEGORYFORMLOOKUPVM(_DataService.GetSourceCategoryForm(0));
        }

        /// <summary>
        /// Public hook for the view to call after a descriptor value edit, because such edits
        /// inside the collection reach no notification in this class.
        /// </summary>
        public void DescValueChanged()
        {
            this.RaisePropertyChanged("AllowSourceTemplateChange");
        }
        /// <summary>
        /// Offers to save or discard unsaved template changes and then unsaved descriptor changes,
        /// in that order. The template save or discard keeps unsaved descriptor edits, so they are
        /// asked about next.
        /// </summary>
        private bool CloseActiveEdit()
        {
            // During an unstable shutdown no prompts are shown and pending edits are left
            // untouched.
            if (ShutdownService.UnstableShutdownInProgress)
                return true;

            // Nothing sets okToContinue to false, so the method returns true on every path.
            bool okToContinue = true;
            if ((_SourceTemplatesModel != null) && _SourceTemplatesModel.SourceTemplates.IsChanged)
            { 
                // The template prompt comes first, before any descriptor prompt.
                if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Source Template?", "Unsaved changes in Source Template Editor", MessageBoxButtonDefault.Button3))
                {
                    // Answering Yes saves only when the Can check passes.
                    if (this.CanSaveSourceTemplates())
                        this.ExecuteSaveSourceTemplates();
                }
                else
                {
                    // This path calls RejectChanges on the template list model.
                    this.ExecuteCancelSourceTemplates();
                }
            }

            // Checked after templates because ExecuteSaveSourceTemplates and
            // ExecuteCancelSourceTemplates reload the format model only when descriptors are
            // unchanged. Pending descriptor edits therefore survive to this second prompt.
            if ((_SourceTemplateFormatModel != null) && _SourceTemplateFormatModel.CFieldDescriptors.IsChanged)
            {
                if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Source Fields?", "Unsaved changes in Source Field Editor", MessageBoxButtonDefault.Button3))
                {
                    if (this.CanSaveSourceFieldDescs())
                        this.ExecuteSaveSourceFieldDescs();
                }
                else
                {
                    // Answering No rolls back the whole format model through
                    // ExecuteCancelSourceFieldDescs, not just the descriptor collection.
                    this.ExecuteCancelSourceFieldDescs();
                }
            }
            return okToContinue;
        }

        /// <summary>
        /// Replies through the callback carried in the message: true when CloseActiveEdit returns
        /// false, and false when it returns true, which it does on every path. During an unstable
        /// shutdown the callback is not invoked at all.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (!ShutdownService.UnstableShutdownInProgress)
            {
                if (!this.CloseActiveEdit())
                    nMsg(true);
                else
                    nMsg(false);
            }
        }

        #endregion

    }
}
