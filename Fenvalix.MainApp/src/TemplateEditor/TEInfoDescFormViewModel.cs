/*
 * Drives a template editor form panel that shows the visible fields of the current template layout
 * as positioned form controls. The constructor wires commands and registers three messenger
 * handlers. A template status change message clears the panel and, for the matching level, calls
 * LoadData. LoadData binds FieldsCollection to the data service's layout field list and calls
 * ReloadFormFields, which rebuilds FormFields and one sample content row. Grid edits, add and
 * delete commands and field set messages all change the shared layout list and then call
 * ReloadFormFields again; a shutdown message blocks reloads until the next LoadData.
 */
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows;
using System.Windows.Media;
using DevExpress.Mvvm;
using DevExpress.Mvvm.Xpf;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.MainApp.TemplateEditor
{
  /*******************************/
  /** V I E W   M O D E L     ***/
  public class TEInfoDescFormViewModel : FenvalixPanelViewModel
  {
    #region Constructors and Destructor

    /// <summary>
    /// Services are stored before any call that uses them: GetLists reads _DataService, and the
    /// handlers and reloads use the others.
    /// </summary>
    public TEInfoDescFormViewModel(IDataService dataService, IConfigService configService, IFenvalixDialogService dialogService, IMediaService mediaService)
    {
      _DataService = dataService;
      _ConfigService = configService;
      _DialogService = dialogService;
      _MediaService = mediaService;
      RefreshData();

      AddNewField = new DelegateCommand(ExecuteAddNewField, CanExecuteAddNewField);
      DeleteField = new DelegateCommand(ExecuteDeleteField, CanExecuteDeleteField);
      ValidateCellCommand = new DelegateCommand<RowCellValidationArgs>(ExecuteValidateCellCommand, CanExecuteValidateCell);

      // The three registrations route status changes, field set requests and the token-matched
      // shutdown callback to this instance. Inherited message types are not received for the
      // shutdown token.
      Messenger.Default.Register<TemplateStatusChangeMessage>(this, ScreenUpdate);
      Messenger.Default.Register<GridFieldSetModMessage>(this, FieldSetModRequests);

      Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);

      // _DynDataSet is created here and never replaced, so ReloadFormFields and
      // FillTestContentData can always clear and refill its Records.
      _DynDataSet = new DynDataSet();

      GetLists();

      _formFields = new ObservableCollection<FormFieldModel>();

      LogUtil.Log("InfoDescGridViewModel created.", ELogPriority.Information);
    }

    private void InvalidateCommands()
    {
    }

    #endregion Constructors and Destructor

    #region Domain Commands

    public DelegateCommand AddNewField { get; set; }
    public DelegateCommand DeleteField { get; set; }

    #endregion Domain Commands

    private readonly IDataService _DataService;
    private readonly IFenvalixDialogService _DialogService;
    private readonly IConfigService _ConfigService;
    private readonly IMediaService _MediaService;

    public DelegateCommand<RowCellValidationArgs> ValidateCellCommand { get; set; }

    private NavTreeViewModel _selectedInfoTypeItem;
    private INFORMATIONTYPEVM _informationType;
    private IndexedNameListItem _selectedC3Field;

    public Typeface Typeface { get; set; }
    public double TypeFontSize { get; set; }
    public double DpiScale { get; set; }

    public ETemplateLevelType ViewModelLevel { get; set; }

    /// <summary>
    /// Holds the same list object the data service keeps for the current layout, so adding,
    /// removing or editing an item here changes the layout itself.
    /// </summary>
    private ChangeTrackingCollection <FieldModelVM>  _fieldsCollection;

    public ChangeTrackingCollection<FieldModelVM> FieldsCollection
    {
      get { return _fieldsCollection; }
      set
      {
        _fieldsCollection = value;
        RaisePropertyChanged("FieldsCollection");
      }
    }

    /// <summary>
    /// Rebuilt as a new collection on every ReloadFormFields, one entry per visible field in
    /// FieldsCollection order.
    /// </summary>
    private ObservableCollection<FormFieldModel> _formFields;
    public ObservableCollection<FormFieldModel> FormFields
    {
      get { return _formFields; }
      set
      {
        _formFields = value;
        RaisePropertyChanged("FormFields");
      }
    }


    /// <summary>
    /// Set by the shutdown message and reset only by LoadData; while true, ReloadFormFields returns
    /// without doing anything.
    /// </summary>
    private bool ShutdownMode = false;

    private DynDataSet _DynDataSet;

    private DynChangeTrackingCollection<object> _contentData;
    public DynChangeTrackingCollection<object> ContentDataSet
    {
      get { return _contentData; }
      set
      {
        _contentData = value;
        RaisePropertyChanged("ContentDataSet");
      }
    }

    private ObservableCollection<IndexedNameListItem> _infoTypeList;
    public ObservableCollection<IndexedNameListItem> InfoTypeList
    {
      get { return _infoTypeList; }
      set
      {
        _infoTypeList = value;
        RaisePropertyChanged("InfoTypeList");
      }
    }

    private List<EnumLabelBinder> _subjTypeList;
    public List<EnumLabelBinder> SubjTypeList
    {
      get { return _subjTypeList; }
      set
      {
        _subjTypeList = value;
        RaisePropertyChanged("SubjTypeList");
      }
    }

    private ObservableCollection<IndexedNameListItem> _roleList;
    public ObservableCollection<IndexedNameListItem> RoleList
    {
      get { return _roleList; }
      set
      {
        _roleList = value;
        RaisePropertyChanged("RoleList");
      }
    }

    private ObservableCollection<IndexedNameListItem> _v3FieldList;
    public ObservableCollection<IndexedNameListItem> V3FieldList
    {
      get { return _v3FieldList; }
      set
      {
        _v3FieldList = value;
        RaisePropertyChanged("V3FieldList");
      }
    }

    private ObservableCollection<IndexedNameListItem> _v3LookupTablesList;
    public ObservableCollection<IndexedNameListItem> V3LookupTableList
    {
      get { return _v3LookupTablesList; }
      set
      {
        _v3LookupTablesList = value;
        RaisePropertyChanged("V3LookupTableList");
      }
    }

    private List<EnumLabelBinder> _LanguageList;
    public List<EnumLabelBinder> LanguageList
    {
      get { return _LanguageList; }
      set
      {
        _LanguageList = value;
        RaisePropertyChanged("LanguageList");
      }
    }

    public bool IsCaseSensitiveAutoFill { get; set; }

    /// <summary>
    /// Only a non-null value whose runtime type is exactly FieldModelVM (not a subclass) is stored;
    /// the property change is raised whatever value was passed.
    /// </summary>
    public object SelectedFieldModel
    {
      get { return _selectedFieldModel; }
      set
      {
        if (value != null)
        {
          if (value.GetType() == typeof(FieldModelVM))
          {
            SetValue<FieldModelVM>(ref _selectedFieldModel, (FieldModelVM)value);
          }

          InvalidateCommands();
        }
        RaisePropertiesChanged("SelectedFieldModel");
      }
    }
    private FieldModelVM _selectedFieldModel;

    private Dictionary<string, int> _columnSettingsList;

    NavTreeModel _RootInfoClassNavTree;
    NavTreeViewModel _RootViewModel;

    /// <summary>
    /// Typeface, TypeFontSize and DpiScale must be set before this is called, because FormattedText
    /// is built from them. DpiScale is passed as pixels per DIP, and the width and height come back
    /// in device-independent units.
    /// </summary>
    private Size MeasureString(string candidate)
    {
      var formattedText = new FormattedText(
          candidate,
          CultureInfo.CurrentCulture,
          FlowDirection.LeftToRight,
          Typeface,
          TypeFontSize,
          Brushes.Black,
          DpiScale);

      return new Size(formattedText.Width, formattedText.Height);
    }

    private void SetColumnSettingsList()
    {
      // Maps column names to indexes 0 to 20, each index used once; the entries are not listed in
      // index order (HINT is 9, listed before CONTROLHEIGHT at 7).
      _columnSettingsList = new Dictionary<string, int>
      {
        { "YPOSITION", 0},
        { "XPOSITION", 1},
        { "HEADERLABEL", 2},
        { "LABELWIDTH", 3},
        { "INFOTYPECODE", 4},
        { "ROLECODE", 5},
        { "SUBJECTTYPE", 6},
        { "HINT", 9},
        { "CONTROLHEIGHT", 7},
        { "CONTROLWIDTH", 8},
        { "REQUIRED", 10},
        { "IMPORTANTFIELD", 11},
        { "INMAINGRID", 12},
        { "COPYNEXT", 13},
        { "INCREMENT", 14},
        { "ISVISIBLE", 15},
        { "AUTOCAPS", 16},
        { "PRESETVALUE", 17},
        { "C3FIELDID", 18},
        { "C3TABLENAMEID", 19},
        { "LANGUAGE", 20}
      };
    }

    /// <summary>
    /// Writes the backing fields directly, so no property change is raised; it runs in the
    /// constructor, before any view reads these lists.
    /// </summary>
    public void GetLists()
    {
      _infoTypeList = _DataService.InfoTypeList();

      _roleList = _DataService.StandardRoleList();
      _v3FieldList = _DataService.C3FieldList();
      _v3LookupTablesList = _DataService.C3TablenameList();
      _LanguageList = _DataService.GetLanguageTypes();

      _subjTypeList = _DataService.GetSubjectTypes();
    }

    /// <summary>
    /// Returns the field's INFODESCCODE as text, the same key FillTestContentData uses for the
    /// sample row and the suffix of ControlName. Null records, other types and hidden fields give
    /// an empty string.
    /// </summary>
    public string GetMappingName(object record)
    {
      string mappingName = "";
      if (record != null && record.GetType() == typeof(FieldModelVM) && ((FieldModelVM)record).ISVISIBLE == true)
      {
        mappingName = ((FieldModelVM)record).INFODESCCODE.ToString();
      }
      return mappingName;
    }

    /// <summary>
    /// Only entries in FormFields are searched, and ReloadFormFields puts only visible fields
    /// there. FieldModel is the same object as the layout item, so the change reaches the layout
    /// before the rebuild.
    /// </summary>
    public void ResetFieldVisibility(object record, object newvalue)

    {
      FieldModelVM fm = (FieldModelVM)record;
      foreach (FormFieldModel fd in FormFields)
      {
        if (fd.FieldModel.INFODESCCODE == fm.INFODESCCODE)
        {
          fd.FieldModel.ISVISIBLE = (bool)newvalue;
          // ReloadFormFields replaces FormFields, so the loop must stop here rather than keep
          // walking the old collection.
          ReloadFormFields();
          break;
        }
      }
    }

    /// <summary>
    /// newvalue must be a boxed double for the casts to succeed. The rebuilt entry takes its width
    /// from FieldModel.LABELWIDTH, so setting the model value is what lasts past ReloadFormFields.
    /// </summary>
    public void ResetFieldLabelWidth(object record, object newvalue)
    {
      FieldModelVM fm = (FieldModelVM)record;
      foreach (FormFieldModel fd in FormFields)
      {
        if (fd.FieldModel.INFODESCCODE == fm.INFODESCCODE)
        {
          fd.FieldModel.LABELWIDTH = (double)newvalue;
          fd.LabelWidth = (double)newvalue;
          ReloadFormFields();
          break;
        }
      }
    }

    /// <summary>
    /// Same flow as ResetFieldLabelWidth, for CONTROLWIDTH; a width of 0 lets ReloadFormFields
    /// measure a preset value instead.
    /// </summary>
    public void ResetFieldControlWidth(object record, object newvalue)
    {
      FieldModelVM fm = (FieldModelVM)record;
      foreach (FormFieldModel fd in FormFields)
      {
        if (fd.FieldModel.INFODESCCODE == fm.INFODESCCODE)
        {
          fd.FieldModel.CONTROLWIDTH = (double)newvalue;
          fd.ControlWidth = (double)newvalue;
          ReloadFormFields();
          break;
        }
      }
    }

    /// <summary>
    /// The label comparison skips the rebuild when the text has not changed, so re-committing the
    /// same value does not reload the form.
    /// </summary>
    public void ResetFieldLabelText(object record, object newvalue)
    {
      FieldModelVM fm = (FieldModelVM)record;
      foreach (FormFieldModel fd in FormFields)
      {
        if (fd.FieldModel.INFODESCCODE == fm.INFODESCCODE && fd.FieldModel.HEADERLABEL != (string)newvalue)
        {
          fd.FieldModel.HEADERLABEL = (string)newvalue;
          ReloadFormFields();
          break;
        }
      }
    }

    private ObservableCollection<MainGridColumnSettings> _formListColumns = new ObservableCollection<MainGridColumnSettings>();

    public ObservableCollection<MainGridColumnSettings> FormListColumns
    {
      get { return _formListColumns; }
      set
      {
        _formListColumns = value;
        RaisePropertiesChanged("FormListColumns");
      }
    }

    #region GetNewRecords
    /// <summary>
    /// New fields go at the end of the layout: with 4 fields already on the list, XPOSITION becomes
    /// 4. Details level uses Pages[0], so at least one page must exist. With addRec false the field
    /// is built and positioned but not added.
    /// </summary>
    public object GetNewColumnRecord(Int64 infoTypeCode, bool addRec = true)
    {
      FieldModelVM newField;

      if (ViewModelLevel == ETemplateLevelType.Details)
      {
        newField = _DataService.GetNewField(ETemplateLevelType.Details, _DataService.CurrentTemplateCode(), infoTypeCode);
        newField.PAGE = 0;
        newField.YPOSITION = 0;
        newField.XPOSITION = _DataService.GetCurrentDetailsLayout().Pages[0].Fields.Count;
        if (addRec)
        {
          _DataService.GetCurrentDetailsLayout().Pages[0].Fields.Add(newField);
        }
      }
      else
      {
        newField = _DataService.GetNewField(ETemplateLevelType.Document, _DataService.CurrentTemplateCode(), infoTypeCode);
        newField.PAGE = 0;
        newField.YPOSITION = 0;
        newField.XPOSITION = _DataService.GetCurrentCommonLayout().Fields.Count;
        if (addRec)
        {
          _DataService.GetCurrentCommonLayout().Fields.Add(newField);
        }
      }



      return newField;
    }

    /// <summary>
    /// Builds a field with info type code 0, linked by C3FIELDID, and always adds it. ISVISIBLE is
    /// false, so ReloadFormFields leaves it out of FormFields until it is made visible.
    /// </summary>
    public object GetNewColumnRecordWithC3Fie3ld(Int64 C3Field)
    {
      FieldModelVM newField;

      if (ViewModelLevel == ETemplateLevelType.Details)
      {
        newField = _DataService.GetNewField(ETemplateLevelType.Details, _DataService.CurrentTemplateCode(), 0);
        newField.PAGE = 0;
        newField.C3FIELDID = C3Field;
        newField.ISVISIBLE = false;
        newField.YPOSITION = 0;
        newField.XPOSITION = _DataService.GetCurrentDetailsLayout().Pages[0].Fields.Count;
        _DataService.GetCurrentDetailsLayout().Pages[0].Fields.Add(newField);
      }
      else
      {
        newField = _DataService.GetNewField(ETemplateLevelType.Document, _DataService.CurrentTemplateCode(), 0);
        newField.PAGE = 0;
        newField.C3FIELDID = C3Field;
        newField.ISVISIBLE = false;
        newField.YPOSITION = 0;
        newField.XPOSITION = _DataService.GetCurrentCommonLayout().Fields.Count;
        _DataService.GetCurrentCommonLayout().Fields.Add(newField);
      }

      return newField;
    }


    #endregion GetNewRecords

    /// <summary>
    /// idxField indexes the layout field list directly, so an index outside the list throws; the
    /// info type change itself is done by the data service.
    /// </summary>
    public void SetInfoType(Int64 infoTypeCode, int idxField)
    {
      FieldModelVM field;
      if (ViewModelLevel == ETemplateLevelType.Details)
      {
        field = _DataService.GetCurrentDetailsLayout().Pages[0].Fields[idxField];
      }
      else
      {
        field = _DataService.GetCurrentCommonLayout().Fields[idxField];
      }

      _DataService.AddInfoTypeToField(field, infoTypeCode);
    }


    /// <summary>
    /// Only Form format messages are handled. For a new field, InfoTypeInfo is checked before
    /// C3FieldInfo, so a message carrying both adds an info type field only.
    /// </summary>
    private void FieldSetModRequests(GridFieldSetModMessage msg)
    {
      if (msg.FormatType != ETemplateFormatType.Form)
      {
        return;
      }

      try
      {
        // Adding changes the layout list, so the form is rebuilt. The assignment branch below
        // changes the selected field in place and does not reload.
        if (msg.AddasNew)
        {
          if (msg.InfoTypeInfo != null)
          {
            Int64 fieldCode = msg.InfoTypeInfo.NavTreeItem.ItemID;
            GetNewColumnRecord(fieldCode);
            ReloadFormFields();
          }
          else if (msg.C3FieldInfo != null)
          {
            Int64 c3FieldCode = msg.C3FieldInfo.ID;
            GetNewColumnRecordWithC3Fie3ld(c3FieldCode);
            ReloadFormFields();
          }
        }
        else
        {
          // If we're not adding a new, then we must have selected a field already
          if (msg.InfoTypeInfo != null && SelectedFieldModel != null)
          {
            Int64 fieldCode = msg.InfoTypeInfo.NavTreeItem.ItemID;
            ((FieldModelVM)SelectedFieldModel).INFOTYPECODE = fieldCode;
          }
          else if (msg.C3FieldInfo != null && SelectedFieldModel != null)
          {
            Int64 c3FieldCode = msg.C3FieldInfo.ID;
            ((FieldModelVM)SelectedFieldModel).C3FIELDID = c3FieldCode;
          }
        }
      }
      catch (Exception ex)
      {
        LogUtil.LogException(ex);
        _DialogService.ShowExceptionMessage("An error occurred while setting mod requests.", "Report this to Fenvalix support.", ex.Message, true);
      }
    }

    #region InfoType
    /// <summary>
    /// Adds a field with a fixed info type code at the end of the current layout and rebuilds the
    /// form.
    /// </summary>
    public void ExecuteAddNewField()
    {
      // Add to model and layout
      GetNewColumnRecord(50922524713751600);
      ReloadFormFields();
    }
    public bool CanExecuteAddNewField()
    {
      return true;
    }

    /// <summary>
    /// Removes the selected field from the list matching ViewModelLevel. The command is enabled
    /// only while a field is selected (CanExecuteDeleteField).
    /// </summary>
    public void ExecuteDeleteField()
    {
      // Remove from model and layout

      FieldModelVM fieldVM = (FieldModelVM)SelectedFieldModel;
      if (ViewModelLevel == ETemplateLevelType.Details)
      {
        _DataService.GetCurrentDetailsLayout().Pages[0].Fields.Remove(fieldVM);
      }
      else
      {
        _DataService.GetCurrentCommonLayout().Fields.Remove(fieldVM);
      }

      SelectedFieldModel = null;

      ReloadFormFields();
    }
    public bool CanExecuteDeleteField()
    {
      return _selectedFieldModel != null;
    }
    #endregion InfoType


    private bool CanExecuteValidateCell(RowCellValidationArgs args)
    {
      return true;
    }

    /// <summary>
    /// Dispatches on the edited column. ISVISIBLE is matched but does nothing, and columns not
    /// listed are ignored; the three handlers each rebuild the form.
    /// </summary>
    private void ExecuteValidateCellCommand(RowCellValidationArgs args)
    {
      string fieldName = args.FieldName;
      switch (fieldName)
      {
        case "LABELWIDTH":
          ResetFieldLabelWidth(args.Item, args.NewValue);
          break;
        case "CONTROLWIDTH":
          ResetFieldControlWidth(args.Item, args.NewValue);
          break;
        case "HEADERLABEL":
          ResetFieldLabelText(args.Item, args.NewValue);
          break;
        case "ISVISIBLE":
          break;
      }

    }

    /// <summary>
    /// Clears the form, the field list and the selection before anything is loaded, so a negative
    /// TemplateCode leaves the panel empty. _formFields is replaced without a change notification.
    /// </summary>
    private void ScreenUpdate(TemplateStatusChangeMessage msg)
    {
      LogUtil.Log($"InfoDescFormViewModel ScreenUpdate ({msg.TemplateCode.ToString()}) Level {msg.TemplateFormatType.ToString()}", ELogPriority.Information);
      _formFields = new ObservableCollection<FormFieldModel>();
      FieldsCollection = null;

      _fieldsCollection = null;
      _selectedFieldModel = null;

      InvalidateCommands();
      if (msg.TemplateCode >= 0)
      {
        // && binds tighter than ||, so Document level loads for any format type while Details
        // level loads only for Form; for example, Document level with a non-Form format still
        // calls LoadData.
        if (msg.TemplateFormatType == ETemplateFormatType.Form && ViewModelLevel == ETemplateLevelType.Details || ViewModelLevel == ETemplateLevelType.Document)
        {
          LoadData(ViewModelLevel, msg.IsCloning);
        }
      }
    }

    /// <summary>
    /// Reads GetCurrentTemplate for the log line, so a current template must exist. A level other
    /// than Details or Document leaves FieldsCollection as it was before the reload.
    /// </summary>
    public void LoadData(ETemplateLevelType level, bool isCloning)
    {      
      LogUtil.Log($"Loading data in InfoDescFormViewModel  ({_DataService.GetCurrentTemplate().TEMPLATECODE.ToString()}) Level {level.ToString()}", ELogPriority.Information);
      // Clearing the flag here lets ReloadFormFields run again after a shutdown request was
      // answered.
      ShutdownMode = false;
      if (level == ETemplateLevelType.Details)
      {
        FieldsCollection = _DataService.GetCurrentDetailsLayout().Pages[0].Fields;
      }
      else if (level == ETemplateLevelType.Document)
      {
        FieldsCollection = _DataService.GetCurrentCommonLayout().Fields;
      }

      ReloadFormFields();
      // Template status is set only when not cloning; a clone load rebuilds the form without it.
      if (!isCloning)
      {
        _DataService.SetTemplateStatus(true);
      }
    }

    public void ReloadFormFields()
    {
      if (ShutdownMode == true)
      {
        return;
      }
      // Clearing first makes Records empty, which is the condition FillTestContentData needs to
      // build a fresh sample row.
      _DynDataSet.Records.Clear();

      // FillTestContentData runs before the null check below and builds no sample row while
      // FieldsCollection is null.
      FillTestContentData();

      FormFields = new ObservableCollection<FormFieldModel>();
      if (FieldsCollection == null) return;

      foreach (FieldModelVM fm in FieldsCollection)
      {
        if (fm.ISVISIBLE)
        {
          FormFieldModel field = new FormFieldModel(new ValidatingExpandoVM(new Dictionary<string, object>()))
          {
            FieldModel = fm,
          };

          // A zero label width with a header is auto-sized: if "Name" measures 30.5 wide,
          // LabelWidth becomes 33.5 (3 added). A nonzero width, or a zero width with no header, is
          // copied as is.
          if (field.FieldModel.LABELWIDTH == 0.0d && !string.IsNullOrEmpty(field.FieldModel.HEADERLABEL))
          {
            field.LabelWidth = MeasureString(field.FieldModel.HEADERLABEL).Width + 3.0;
          }
          else
          {
            field.LabelWidth = field.FieldModel.LABELWIDTH;
          }
          field.ControlWidth = field.FieldModel.CONTROLWIDTH;

          FieldDataModel d = new FieldDataModel();
          if (!String.IsNullOrEmpty(field.FieldModel.PRESETVALUE))
          {
            // A country preset in the four-character bracketed form is replaced by the country
            // name from config. PRESETVALUE is then cleared on the shared model, so the next
            // rebuild takes the no-preset path for this field.
            if (field.FieldModel.INFOTYPECODE == Constants.PLACE_INFOTYPE_COUNTRY && field.FieldModel.PRESETVALUE.StartsWith("[") && field.FieldModel.PRESETVALUE.Length == 4)    // Country
            {
              string countryName = _ConfigService.GetDefaultCountryName(field.FieldModel.PRESETVALUE);
              d.StrValue = countryName;
              field.FieldModel.PRESETVALUE = string.Empty;
            }
            else
            {
              // Any other preset is shown as fixed data; a zero control width is sized to the
              // measured text, and the control is named with L and the field code.
              field.Data = field.FieldModel.PRESETVALUE;
              if (field.ControlWidth == 0)
              {
                field.ControlWidth = MeasureString(field.Data.ToString()).Width;
              }
              field.ControlName = "L" + fm.INFODESCCODE.ToString();
            }
          }
          else
          {
            // Without a preset, the control name is a type letter plus INFODESCCODE; Editbox and
            // unlisted types get none. A COMBO is named with T only when it is not constrained and
            // autofill or history is on.
            switch (field.FieldModel.CONTROLTYPE)
            {
              case EInfoControlType.Editbox:
                break;
              case EInfoControlType.DIRECT:
                field.ControlName = "T" + fm.INFODESCCODE.ToString();
                if (field.FieldModel.AUTOFILL || field.FieldModel.HISTORY)
                {
                  field.FillAutoCompletionSource(_DataService);
                }
                break;
              case EInfoControlType.COMBO:
                if (field.FieldModel.CONSTRAINEDIT || !(field.FieldModel.AUTOFILL || field.FieldModel.HISTORY))
                {
                  field.ControlName = "C" + fm.INFODESCCODE.ToString();
                }
                else
                {
                  field.ControlName = "T" + fm.INFODESCCODE.ToString();
                }
                if (field.FieldModel.AUTOFILL || field.FieldModel.HISTORY)
                {
                  field.FillAutoCompletionSource(_DataService);
                }
                break;
              case EInfoControlType.DROPDOWN:
                field.ControlName = "K" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.STATE:
                field.ControlName = "M" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.ERROR:
                field.ControlName = "L" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.TXTREADONLY:
                field.ControlName = "M" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.Checkbox:
                field.ControlName = "B" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.DateEditor:
                field.ControlName = "D" + fm.INFODESCCODE.ToString();
                break;
              case EInfoControlType.READONLYNUM:
                field.ControlName = "R" + fm.INFODESCCODE.ToString();
                break;
              default:
                break;
            }
          }
          FormFields.Add(field);
        }
      }

      string msgtext = "REFRESH THE DOCUMENT HEADER VIEW";
      // The text is the message itself; handlers registered for string messages receive it after
      // each full rebuild.
      Messenger.Default.Send(msgtext);
    }

    /// <summary>
    /// Builds one sample row only when Records is empty and a field list exists, so a second call
    /// without clearing does nothing. Keys are INFODESCCODE strings, matching GetMappingName.
    /// </summary>
    public void FillTestContentData()
    {
      if (_DynDataSet.Records.Count == 0 && FieldsCollection != null)
      {
        Dictionary<string, object> rowvalues = new Dictionary<string, object>();
        foreach (FieldModelVM fm in FieldsCollection)
        {
          string fieldname = fm.INFODESCCODE.ToString();
          object fieldvalue = null;
          // Sample values by type: String uses SAMPLEINPUT, Integer 0, Boolean true, ISODATE the
          // current time. Button and unlisted types stay null.
          switch (fm.VALUETYPE)
          {
            case EInfoValueType.String:
              fieldvalue = fm.SAMPLEINPUT;
              break;
            case EInfoValueType.Integer:
              fieldvalue = 0;
              break;
            case EInfoValueType.INTDATE:
              // 19600901 is a date integer used for testing
              fieldvalue = 19600901;
              break;
            case EInfoValueType.Boolean:
              fieldvalue = true;
              break;
            case EInfoValueType.ISODATE:
              fieldvalue = DateTime.Now;
              break;
            case EInfoValueType.Button:
              break;
          }

          // Fields with code 0 are left out of the row. Dictionary.Add throws if two fields share
          // an INFODESCCODE.
          if (fieldname != "0")
                {
                  rowvalues.Add(fieldname, fieldvalue);
                }
         }
         _DynDataSet.AddNewRecord(rowvalues);

         // Reassigning ContentDataSet raises its change notification so bound views pick up the
         // new row.
         ContentDataSet = _DynDataSet.Records;
       }
      }

    /// <summary>
    /// Sets ShutdownMode so later reloads do nothing, then invokes the sender's callback with
    /// false.
    /// </summary>
    private void ShutdownActionMessageMonitor(Action<bool> nMsg)
    {
      ShutdownMode = true;
      nMsg(false);
    }
  }
}
