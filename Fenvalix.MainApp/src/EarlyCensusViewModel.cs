/*
 * Drives an early-census panel in which the user lazily expands a three-level census tree, checks
 * census-head records, and turns those checks into analysis layouts and a family tree. The census
 * list comes from the analysis service through ReLoadCensusList; expanding a node calls
 * ExecuteLoadCensusHeadsCommand to fetch its children on demand. Applying selections gathers the
 * checked level-2 records into SelectedObjects, rebuilds the layouts, and then calls
 * RebuildFamilyTreeViewSource. SelectedObjects is the shared state behind both the layouts and the
 * family tree, so the tree options and the list setter all rebuild from it. The splitter sizes
 * come from user settings, and any change to them marks DirtyHgtSettings.
 */
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService;
using DevExpress.Data.TreeList;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
  public class EarlyCensusViewModel : FenvalixPanelViewModel
  {
    #region Private Data
    private readonly IDataService _DataService;
    private readonly IFenvalixDialogService _DialogService;
    private readonly IConfigService _ConfigService;
    private readonly IAnalysisService _AnalysisService;
    /// <summary>
    /// Set only while a tree node's children are loading; CanExecuteLoadCensusHeadsCommand returns
    /// false while it is set, so a second expand cannot start during a load.
    /// </summary>
    private bool _actionInProgress;
    private bool usFreeWhiteEnabled;
    private bool usFreeColoredEnabled;
    private bool usSlavesEnabled;
    private bool lowerCanadaEnabled;
    private bool novaScotiaEnabled;
    private bool pEIEnabled;
    private int selectedTabIndex;
    private bool applySelectionsEnabled;
    private GridLength _SubjTreeHgt;
    private GridLength _SidePanelWidth;
    private bool _inclExternal;
    private bool _inclAssociates;
    private ObservableCollection<EarlyCensusObject> _CensusListSource;
    private ObservableCollection<FamilyTreeViewModel> _FamilyTreeViewSource;
    /// <summary>
    /// Null when the data service reports no primary external file; ExternalEnabled is derived from
    /// it.
    /// </summary>
    private long? _PrimaryExternalFileID;
    private ObservableCollection<EarlyCensusObject> _SelectedObjects;
    /// <summary>
    /// Holds column models keyed by id; they are exposed for binding through ColumnDataSource.
    /// </summary>
    private Dictionary<long, List<CensusColumnModel>> _ColumnDataSource;
    #endregion
    #region Public Data/Properties

    #region Commands

    public DelegateCommand<object> LoadCensusHeadsCommand { get; set; }
    public DelegateCommand<object> ApplySelectionsCommand { get; set; }
    public DelegateCommand<object> ClearSelectionsCommand { get; set; }
    public DelegateCommand WorkbookLoadCommand { get; set; }
    public DelegateCommand WorkbookSaveCommand { get; set; }
    public DelegateCommand WorkbookSaveAsCommand { get; set; }
    public DelegateCommand WorkbookExportCommand { get; set; }

    #endregion

    public bool ApplySelectionsEnabled
    {
      get => applySelectionsEnabled;
      set
      {
        applySelectionsEnabled = value;
        RaisePropertiesChanged(nameof(ApplySelectionsEnabled));
      }
    }

    /// <summary>
    /// Census records selected in the early censuses list
    /// </summary>
    public ObservableCollection<EarlyCensusObject> SelectedObjects
    {
      get => _SelectedObjects;
      set
      {
        _SelectedObjects = value;
        RaisePropertiesChanged(nameof(SelectedObjects));
      }
    }

    public Dictionary<long, List<CensusColumnModel>> ColumnDataSource 
    { 
      get => _ColumnDataSource; 
      set 
      {
        _ColumnDataSource = value;
        RaisePropertiesChanged(nameof(ColumnDataSource));
      } 
    }

    public ObservableCollection<FamilyTreeViewModel> FamilyTreeViewSource
    {
      get { return _FamilyTreeViewSource; }
      set
      {
        _FamilyTreeViewSource = value;
        RaisePropertiesChanged(nameof(FamilyTreeViewSource));
      }
    }
    public bool DirtyHgtSettings { get; set; }

    public bool USFreeWhiteEnabled
    {
      get
      {
        return usFreeWhiteEnabled;
      }
      set
      {
        usFreeWhiteEnabled = value;
        RaisePropertiesChanged(nameof(USFreeWhiteEnabled));
      }
    }
    public bool USFreeColoredEnabled
    {
      get
      {
        return usFreeColoredEnabled;
      }
      set
      {
        usFreeColoredEnabled = value;
        RaisePropertiesChanged(nameof(USFreeColoredEnabled));
      }
    }
    public bool USSlavesEnabled
    {
      get
      {
        return usSlavesEnabled;
      }
      set
      {
        usSlavesEnabled = value;
        RaisePropertiesChanged(nameof(USSlavesEnabled));
      }
    }
    public bool LowerCanadaEnabled
    {
      get
      {
        return lowerCanadaEnabled;
      }
      set
      {
        lowerCanadaEnabled = value;
        RaisePropertiesChanged(nameof(LowerCanadaEnabled));
      }
    }
    public bool NovaScotiaEnabled
    {
      get
      {
        return novaScotiaEnabled;
      }
      set
      {
        novaScotiaEnabled = value;
        RaisePropertiesChanged(nameof(NovaScotiaEnabled));
      }
    }
    public bool PEIEnabled
    {
      get
      {
        return pEIEnabled;
      }
      set
      {
        pEIEnabled = value;
        RaisePropertiesChanged(nameof(PEIEnabled));
      }
    }

    /// <summary>
    /// This is computed, so it raises no change itself; every place that reassigns
    /// _PrimaryExternalFileID raises "ExternalEnabled" by hand.
    /// </summary>
    public bool ExternalEnabled { get => _PrimaryExternalFileID.HasValue; }

    public int SelectedTabIndex
    {
      get { return selectedTabIndex; }
      set { SetValue(ref selectedTabIndex, value); }
    }
    /// <summary>
    /// Grid length of the tree height in the side panel. This is bound to in the
    /// main window xaml (see the splitter grid)
    /// </summary>
    public GridLength SubjTreeHgt
    {
      get { return _SubjTreeHgt; }
      set
      {
        _SubjTreeHgt = value;
        // Any assignment marks the sizes dirty, even one that sets the same value, including the
        // first assignment from the constructor.
        DirtyHgtSettings = true;
        RaisePropertyChanged(nameof(SubjTreeHgt));
      }
    }

    /// <summary>
    /// Grid length of the side panel. This is bound to the in max window xaml
    /// </summary>
    public GridLength SidePanelWidth
    {
      get { return _SidePanelWidth; }
      set
      {
        _SidePanelWidth = value;
        DirtyHgtSettings = true;
        RaisePropertyChanged(nameof(SidePanelWidth));
      }
    }

    public bool InclExternal
    {
      get => _inclExternal;
      set
      {
        _inclExternal = value;
        // The family tree is built with the include flags, so changing a flag rebuilds it at once
        // from the current SelectedObjects.
        RebuildFamilyTreeViewSource();
        RaisePropertiesChanged(nameof(InclExternal));
      }
    }

    public bool InclAssociates
    {
      get => _inclAssociates;
      set
      {
        _inclAssociates = value;
        RebuildFamilyTreeViewSource();
        RaisePropertiesChanged(nameof(InclAssociates));
      }
    }

    /// <summary>
    /// Source for the early censuses list
    /// </summary>
    public ObservableCollection<EarlyCensusObject> CensusListSource
    {
      get
      {
        return _CensusListSource;
      }
      set
      {
        _CensusListSource = value;
        if (_CensusListSource != null)
        {
          // The rebuild uses SelectedObjects, not the new list; a null list clears the tree
          // instead.
          RebuildFamilyTreeViewSource();
        }
        else FamilyTreeViewSource = null;
        RaisePropertiesChanged(nameof(CensusListSource));
      }
    }


    #endregion Public properties/data

    #region Constructor
    public EarlyCensusViewModel(IDataService dataService, IFenvalixDialogService dialogService,
      IConfigService configService, IAnalysisService analysisService) :
      base()
    {
      _DataService = dataService;
      _DialogService = dialogService;
      _ConfigService = configService;
      _AnalysisService = analysisService;

      // All six census-type filters start enabled.
      USFreeWhiteEnabled = USFreeColoredEnabled = USSlavesEnabled = LowerCanadaEnabled = 
        NovaScotiaEnabled = PEIEnabled = true;
      SelectedObjects = new ObservableCollection<EarlyCensusObject>();

      LoadCensusHeadsCommand = new DelegateCommand<object>(ExecuteLoadCensusHeadsCommand, CanExecuteLoadCensusHeadsCommand);
      ApplySelectionsCommand = new DelegateCommand<object>(ExecuteApplySelectionsCommand, CanExecuteApplySelectionsCommand);
      ClearSelectionsCommand = new DelegateCommand<object>(ExecuteClearSelectionsCommand, CanExecuteClearSelectionsCommand);
      WorkbookLoadCommand = new DelegateCommand(ExecuteLoadCommand, CanExecuteLoadCommand);
      WorkbookSaveCommand = new DelegateCommand(ExecuteSaveCommand, CanExecuteSaveCommand);
      WorkbookSaveAsCommand = new DelegateCommand(ExecuteSaveAsCommand, CanExecuteSaveAsCommand);
      WorkbookExportCommand = new DelegateCommand(ExecuteExportCommand, CanExecuteExportCommand);

      // For initializing the social network tree
      _PrimaryExternalFileID = _DataService.GetPrimaryExternalID();
      // ExternalEnabled reads _PrimaryExternalFileID, so the view has to be told to re-read it
      // after the assignment.
      RaisePropertiesChanged("ExternalEnabled");
      // Get grid splitter settings from user (or defaults if none saved)
      SidePanelWidth = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.EarlyCensusSplitWidth, null);
      SubjTreeHgt = XTools.ConvertSettingsStrToGL(Properties.Settings.Default.EarlyCensusSplitHgt, null);
      SelectedTabIndex = 0;
    }
    #endregion

    private bool CanExecuteExportCommand()
    {
      return false;
    }

    private void ExecuteExportCommand()
    {
    }

    private bool CanExecuteSaveAsCommand()
    {
      return false;
    }

    private void ExecuteSaveAsCommand()
    {
    }

    private bool CanExecuteSaveCommand()
    {
      return false;
    }

    private void ExecuteSaveCommand()
    {
    }

    private bool CanExecuteLoadCommand()
    {
      return false;
    }

    private void ExecuteLoadCommand()
    {
    }

    private bool CanExecuteClearSelectionsCommand(object arg)
    {
      return _CensusListSource != null;
    }

    /// <summary>
    /// Unchecks the whole subtree depth-first, descending only into entries whose ChildCount is
    /// positive.
    /// </summary>
    private void ClearChildSelections(ObservableCollection<EarlyCensusObject> censusobjects)
    {
      foreach (EarlyCensusObject child in censusobjects)
      {
        child.Checked = false;
        if (child.ChildCount > 0)
        {
          ClearChildSelections(child.Children);
        }
      }
    }

    private void ExecuteClearSelectionsCommand(object obj)
    {
      foreach (EarlyCensusObject eco in _CensusListSource)
      {
        eco.Checked = false;
        if (eco.ChildCount > 0)
        {
          ClearChildSelections(eco.Children);
        }
      }
      // Only the check marks are cleared; SelectedObjects and the built layouts stay as they were
      // until selections are applied again.
      RaisePropertiesChanged(nameof(CensusListSource));
    }

    private bool CanExecuteApplySelectionsCommand(object arg)
    {
      return _CensusListSource != null && _CensusListSource.Count > 0;
    }

    private void ExecuteApplySelectionsCommand(object obj)
    {
      if (SelectedObjects == null) 
      {
        SelectedObjects = new ObservableCollection<EarlyCensusObject>();
      }
      else SelectedObjects.Clear();

      // The walk is exactly three levels deep (root, then its children, then their children). Only
      // level-2 entries that are checked are collected; other entries at that depth are skipped.
      foreach(EarlyCensusObject eco in _CensusListSource)
      {
        foreach(EarlyCensusObject eco2 in eco.Children)
        {
          foreach(EarlyCensusObject eco3 in eco2.Children)
          {
            if (eco3.Level == 2)
            {
              if (eco3.Checked == true)
              {
                SelectedObjects.Add(eco3);
              }
            }
          }
        }
      }
      // Delete any existing early census layouts (should be only one)
      _AnalysisService.ResetEarlyCensusLayouts();
      // Rebuild the layouts based on current criteria and selections
      if (SelectedObjects.Count > 0)
      {
        // Sorting by Year means the layouts and the per-record column layouts are built in
        // chronological order.
        var ordered = _SelectedObjects.OrderBy(c => c.Year).ToList();
        // Verify at least one of the selections has early census checked, else exit
        if (!HasEarlyCensusCheck(ordered, true)) return;
        try
        {
          _AnalysisService.BuildEarlyCensusLayouts(ordered);
          // Now build the layouts for each selected early census record
          foreach(var selectedObj in ordered)
          {
            _AnalysisService.BuildCensusColumnLayouts(selectedObj); 
          }
          // build the family tree view model
          RebuildFamilyTreeViewSource();
        }
        catch (Exception ex)
        {
          LogUtil.LogException(ex);
          _DialogService.ShowExceptionMessage("An error occurred while building the early census layout.",
            "Contact Fenvalix support.", ex.Message);
        }
      }
      else
      {
        _DialogService.ShowAlertMessage("No Subject-Census records were selected.", "No Selections Made");
        return;
      }
    }

    /// <summary>
    /// Works through a fallback chain: the last saved path, then the Excel export option if nothing
    /// is saved. If the path is not an existing folder and it already equals the Excel option
    /// (compared case-insensitively), it gives up. Otherwise it tries the general export option.
    /// Any path that still does not exist becomes "". For example, a saved folder that has since
    /// been deleted falls through to the Excel option and then to the export option.
    /// </summary>
    public string GetStartingExportPath()
    {
      string startPath = _DataService.GetDataAccess().GetExcelExportPath();
      if (string.IsNullOrEmpty(startPath)) startPath = _ConfigService.GetOptions().StartingExcelExportFolderPath;
      // check if saved startpath is no longer valid
      try
      {
        if (!string.IsNullOrEmpty(startPath) && !Directory.Exists(startPath))
        {
          if (string.Compare(startPath, _ConfigService.GetOptions().StartingExcelExportFolderPath, true) == 0)
          {
            // no more fall backs
            startPath = "";
          }
          else startPath = _ConfigService.GetOptions().StartingExportFolderPath;
        }
        if (!string.IsNullOrEmpty(startPath) && !Directory.Exists(startPath))
        {
          startPath = "";
        }
      }
      catch (Exception)
      {
        // On any exception the saved path is also cleared, so the next call starts from the
        // options again.
        _DialogService.ShowWarningMessage("The starting folder location in your Fenvalix options (or last path used) for Excel exports is invalid or could not be found.",
          "Invalid Starting Folder Option");
        _DataService.GetDataAccess().SetExcelExportPath(string.Empty);
        startPath = "";
      }
      return startPath;
    }

    public void SaveLastExportPath(string exportPath)
    {
      _DataService.GetDataAccess().SetExcelExportPath(exportPath);
    }

    /// <summary>
    /// The showWarning flag lets callers test silently; with a warning, an all-extended list
    /// produces one alert before returning false.
    /// </summary>
    public bool HasEarlyCensusCheck(List<EarlyCensusObject> censuses, bool showWarning)
    {
      bool extendedExists = false;
      // The flag ends up true if any record is a non-extended (early) year. An empty list leaves
      // it false.
      foreach(var cen in censuses) extendedExists |= !cen.ExtendedYear;
      if (!extendedExists)
      {
        if (showWarning)
        {
          _DialogService.ShowAlertMessage("No early census years were selected.",
            "No Early Census Selection Made");
        }
        return false;
      }
      return true;
    }

    private void RebuildFamilyTreeViewSource()
    {
      if (_SelectedObjects == null) return;
      // Families are keyed by SubjectID, so the first occurrence in year order decides the
      // earlyCensus flag. For example, subject 7 selected for both 1820 (early) and 1850
      // (extended) is built once, with earlyCensus true from the 1820 record.
      var ordered = _SelectedObjects.OrderBy(c => c.Year).ToList();
      var primaryFamilies = new Dictionary<long, ExtendedFamily>();
      foreach(EarlyCensusObject eco in ordered)
      {
        bool earlyCensus = !eco.ExtendedYear;
        if (!primaryFamilies.ContainsKey(eco.SubjectID))
        {
          primaryFamilies.Add(eco.SubjectID,
            _AnalysisService.BuildExtendedFamily(eco.SubjectID, eco.Name, 
              _inclExternal, _inclAssociates, earlyCensus));
        }
      }
      // Assigning null first makes the setter raise a change for an empty source before the new
      // collection is bound.
      FamilyTreeViewSource = null;
      FamilyTreeViewSource = new ObservableCollection<FamilyTreeViewModel>();
      foreach (var comp in primaryFamilies)
      {
        FamilyTreeViewModel ftvm = new FamilyTreeViewModel()
        {
          Name = comp.Value.PrimarySubjectName,
          Role = comp.Value.ShowAsHead ? "Head of Household" : "Household Member",
          IsExternal = false
        };
        foreach (var node in comp.Value.CompositeFamily.Subjects)
        {
          ftvm.Children.Add(new FamilyTreeViewModel()
          {
            Name = node.Value.Name,
            Role = node.Value.RoleDesc,
            IsExternal = node.Value.SubjectID == -1,
          });

        }
        FamilyTreeViewSource.Add(ftvm);
      }
    }

    #region Async control methods
    bool CanExecuteLoadCensusHeadsCommand(object arg)
    {
      if (_actionInProgress) return false;
      // Only allow if selected item has children
      var eco = (arg as DevExpress.Xpf.Grid.TreeListNode)?.Content as EarlyCensusObject;
      return eco != null && eco.ChildCount > 0;
    }

    void ExecuteLoadCensusHeadsCommand(object obj)
    {
      _actionInProgress = true;
      try
      {
        var node = obj as DevExpress.Xpf.Grid.TreeListNode;
        Mouse.OverrideCursor = Cursors.Wait;
        var censusObject = node.Content as EarlyCensusObject;
        ObservableCollection<EarlyCensusObject> children = null;

        // Level 0 nodes load info-record entries and level 1 nodes load census heads. Any other
        // level leaves children null, so the node simply ends up with no child nodes.
        if (censusObject.Level == 0) 
          children = _AnalysisService.GetEarlyCensusInfoRecList(censusObject);
        if (censusObject.Level == 1)
          children = _AnalysisService.GetCensusHeads(censusObject);
        // Existing child nodes are removed before adding, so expanding a node again replaces its
        // children rather than duplicating them.
        node.Nodes.Clear();
        if (children != null)
        {
          censusObject.Children = children;
          foreach (var child in censusObject.Children)
          {
            // A child that reports children gets one empty entry in its Children list. This means
            // it holds something before its own children are loaded, and its expand button is
            // shown from ChildCount.
            if (child.ChildCount > 0) child.Children.Add(new EarlyCensusObject());
            node.Nodes.Add(new DevExpress.Xpf.Grid.TreeListNode()
            {
              Content = child,
              IsExpandButtonVisible = child.ChildCount > 0 ? DevExpress.Utils.DefaultBoolean.True : DevExpress.Utils.DefaultBoolean.False,
            });
          }
        }
      }
      catch (Exception ex)
      {
        LogUtil.LogException(ex);
        _DialogService.ShowExceptionMessage("Error adding items to Early Censuses List.", "Contact Fenvalix Support", ex);
      }
      // This runs after the try/catch, so the cursor and the in-progress flag are restored whether
      // the load succeeded or failed.
      Mouse.OverrideCursor = null;
      _actionInProgress = false;
    }

    /// <summary>
    /// Only the three tree commands are re-queried here, because their CanExecute depends on the
    /// list, the selected node and the in-progress flag.
    /// </summary>
    public void InvalidateCommands()
    {
      ApplySelectionsCommand.RaiseCanExecuteChanged();
      ClearSelectionsCommand.RaiseCanExecuteChanged();
      LoadCensusHeadsCommand.RaiseCanExecuteChanged();
    }

    public bool ReLoadCensusList(List<long> subjectIDs)
    {
      _PrimaryExternalFileID = _DataService.GetPrimaryExternalID();
      RaisePropertiesChanged("ExternalEnabled");
      // Setting null first clears the family tree through the setter before the new list is
      // assigned.
      CensusListSource = null;
      CensusListSource = _AnalysisService.GetEarlyCensusesList(subjectIDs);
      // The return value and ApplySelectionsEnabled both report whether the new list has any rows.
      ApplySelectionsEnabled = CensusListSource != null && CensusListSource.Count > 0;
      return CensusListSource.Count > 0;
    }

    /// <summary>
    /// Gets a list of all the SUBJECTID found in infoRec
    /// </summary>
    public List<long> GetSubjectsForInfoRec(long infoRecID)
    {
      List<long> subs = new List<long>();
      var subData = _DataService.GetDataAccess().GetSubjectIDsInInfoRec(infoRecID);
      // Each row is read dynamically through its SUBJECTID member; rows are added in the order
      // returned, duplicates included.
      foreach(dynamic sub in subData)
      {
        subs.Add(sub.SUBJECTID);
      }
      return subs;
    }

    public List<CensusYearRange> GetCensusYearRanges(ECensusType censusType)
    {
      switch (censusType)
      {
        case ECensusType.FreeWhite:
          return _AnalysisService.GetFreeWhiteYearRanges();
        case ECensusType.FreeColored:
          return _AnalysisService.GetFreeColoredYearRanges();
        case ECensusType.Slaves:
          return _AnalysisService.GetSlavesYearRanges();
        default:
          // Only the free white, free colored and slaves types have year ranges; every other type
          // yields an empty list rather than null.
          return new List<CensusYearRange>();
      }
    }
    #endregion Async control methods

    public void WindowClosing()
    {
      // The tree is released first, and SelectedObjects is nulled before the list. Because of
      // this, the CensusListSource setter takes its null branch, and any later rebuild returns
      // early.
      FamilyTreeViewSource = null;
      SelectedObjects = null;
      CensusListSource = null;
    }


  }
}
