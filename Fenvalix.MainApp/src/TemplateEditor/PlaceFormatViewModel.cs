/*
 * Backs a place format editor made of two grids: the place formats, and the links between the
 * selected format and place info types. The formats and the info type list load in the
 * constructor. The links model stays null until SelectedPlaceFormat is set, which fetches it from
 * the data service. Each grid's save and cancel commands are enabled by the IsChanged flag of its
 * change-tracking collection. AllowPlaceFormatChange is raised again after each link edit and is
 * false while the links hold unsaved changes. A shutdown message asks the user to save or discard
 * pending edits in both grids.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System;
using System.Collections.ObjectModel;
using System.Windows;

namespace Fenvalix.MainApp.TemplateEditor {

  public class PlaceFormatViewModel : FenvalixPanelViewModel {

    private IDataService _DataService;
    private IFenvalixDialogService _DialogService;
    
    private PlaceFormatsModelVM _PlaceFormatsModel;
    /// <summary>
    /// Stays null until a format is selected, and NewPlaceFormat sets it back to null; every member
    /// that reads it checks for null first.
    /// </summary>
    private PlaceTypeLinksModelVM _PlaceTypeLinksModel;
    private ObservableCollection<IndexedNameListItem> _PlaceInfoTypes;
    //local properties for view binding
    private PLACEFORMATLOOKUPVM _selectedPlaceFormat;
    private PLACEFORMATINFOTYPELINKVM _selectedPlaceTypeLink;
    private IndexedNameListItem _selectedInfoType;
    public DelegateCommand SavePlaceFormats { get; set; }
    public DelegateCommand CancelPlaceFormats { get; set; }
    public DelegateCommand SavePlaceTypeLinks { get; set; }
    public DelegateCommand CancelPlaceTypeLinks { get; set; }
    public DelegateCommand DeletePlaceFormats { get; set; }
    public DelegateCommand DeletePlaceTypeLinks { get; set; }
    public DelegateCommand AddLink { get; set; }
    public DelegateCommand RemoveLink { get; set; }

    #region properties
    public PlaceFormatsModelVM PlaceFormatsModel {
      get {
        return _PlaceFormatsModel;
      }
      set {
        _PlaceFormatsModel = value;
        RaisePropertyChanged("PlaceFormatsModel");
      }
    }
    /// <summary>
    /// Unlike PlaceTypeLinkCollection, this property has no null guard; it relies on the
    /// constructor having loaded _PlaceFormatsModel.
    /// </summary>
    public ChangeTrackingCollection<PLACEFORMATLOOKUPVM> PlaceFormatCollection {
      get {
        return _PlaceFormatsModel.PlaceFormats;
      }
      set {
        _PlaceFormatsModel.PlaceFormats = value;
        RaisePropertyChanged("PlaceFormatCollection");
      }
    }
    public PlaceTypeLinksModelVM PlaceTypeLinksModel {
      get {
        return _PlaceTypeLinksModel;
      }
      set {
        _PlaceTypeLinksModel = value;
        RaisePropertyChanged("PlaceTypeLinksModel");
      }
    }
    /// <summary>
    /// Returns null while no format is selected, so the links grid has no rows. The command checks
    /// test _PlaceTypeLinksModel before reading IsChanged through this property.
    /// </summary>
    public ChangeTrackingCollection<PLACEFORMATINFOTYPELINKVM> PlaceTypeLinkCollection {
      get {
        if (_PlaceTypeLinksModel != null) {
          return _PlaceTypeLinksModel.PlaceTypeLinks;
        }
        return null;
      }
      set {
        _PlaceTypeLinksModel.PlaceTypeLinks = value;
        RaisePropertyChanged("PlaceTypeLinkCollection");
      }
    }
    public ObservableCollection<IndexedNameListItem> PlaceInfoTypeCollection {
      get {
        return _PlaceInfoTypes;
      }
      set {
        _PlaceInfoTypes = value;
        RaisePropertyChanged("PlaceInfoTypeCollection");
      }
    }
    #endregion
    #region bindings for funny grids

    /// <summary>
    /// The selection only changes for objects whose exact runtime type is IndexedNameListItem;
    /// objects of other types, including subclasses, are ignored. No change notification is raised,
    /// so the setter only feeds CanAddLink and ExecuteAddLink.
    /// </summary>
    public object SelectedInfoType {
      get { return _selectedInfoType; }
      set {
        if (value != null && _selectedInfoType != null && _selectedInfoType == (IndexedNameListItem)value) {
          return;
        }
        if (value != null && value.GetType() == typeof(IndexedNameListItem)) {
          _selectedInfoType = (IndexedNameListItem)value;
        } else if (value == null && _selectedInfoType != null) {
          _selectedInfoType = null;
        }
      }
    }
    public object SelectedPlaceFormat {
      get { return _selectedPlaceFormat; }
      set {
        if (value != null) {
          if (_selectedPlaceFormat != null && _selectedPlaceFormat == (PLACEFORMATLOOKUPVM)value) {
            return;
          } else if (_selectedPlaceFormat == null) {
            DeletePlaceFormats.RaiseCanExecuteChanged();
          }
          // Selecting a format replaces _PlaceTypeLinksModel with that format's links from the
          // data service, without checking the old model's IsChanged. The two notifications make
          // the links grid rebind and AllowPlaceFormatChange re-evaluate.
          if (value.GetType() == typeof(PLACEFORMATLOOKUPVM)) {
            SetValue(ref _selectedPlaceFormat, (PLACEFORMATLOOKUPVM)value);
            _PlaceTypeLinksModel = _DataService.GetPlaceTypeLinks(_selectedPlaceFormat.PLACEFORMATCODE, _selectedPlaceFormat.FORMATNAME);
            RaisePropertyChanged("PlaceTypeLinkCollection");
            RaisePropertyChanged("AllowPlaceFormatChange");
          }
        } else {
          // CanExecuteChanged fires only on the change from a selection to no selection; clearing
          // an already empty selection raises nothing.
          if (_selectedPlaceFormat != null) {
            _selectedPlaceFormat = null;
            DeletePlaceFormats.RaiseCanExecuteChanged();
          } else {
            _selectedPlaceFormat = null;
          }
        }
      }
    }
    public object SelectedPlaceTypeLink {
      get { return _selectedPlaceTypeLink; }
      set {
        if (value != null) {
          if (_selectedPlaceTypeLink != null) {
            if (_selectedPlaceTypeLink == (PLACEFORMATINFOTYPELINKVM)value) {
              return;
            }
          } else {
            DeletePlaceTypeLinks.RaiseCanExecuteChanged();
          }
          if (value.GetType() == typeof(PLACEFORMATINFOTYPELINKVM)) {
            SetValue(ref _selectedPlaceTypeLink, (PLACEFORMATINFOTYPELINKVM)value);
          }
        } else {
          if (_selectedPlaceTypeLink != null) {
            _selectedPlaceTypeLink = null;
            DeletePlaceTypeLinks.RaiseCanExecuteChanged();
          } else {
            _selectedPlaceTypeLink = null;
          }
        }
      }
    }
    public bool AllowPlaceFormatChange {
      get {
        // Returns true while no links are loaded. Example: after a link is added to the selected
        // format, IsChanged becomes true, so this returns false until the links are saved or
        // cancelled.
        if (_PlaceTypeLinksModel == null) {
          return true;
        }
        return !PlaceTypeLinkCollection.IsChanged;
      }
    }
    #endregion

    public PlaceFormatViewModel(IDataService dataService, IFenvalixDialogService dialogService) {
      _DataService = dataService;
      _DialogService = dialogService;
      // load places in constructor to avoid 'flash of no content' when the tab loads
      _PlaceFormatsModel = _DataService.GetPlaceFormats();
      _PlaceInfoTypes = _DataService.PlaceInfoTypeList();
      _PlaceTypeLinksModel = null; // wait until a format has been selected to load this grid

      SavePlaceFormats = new DelegateCommand(ExecuteSavePlaceFormats, CanSavePlaceFormats);
      CancelPlaceFormats = new DelegateCommand(ExecuteCancelPlaceFormats, CanCancelPlaceFormats);
      SavePlaceTypeLinks = new DelegateCommand(ExecuteSavePlaceTypeLinks, CanSavePlaceTypeLinks);
      CancelPlaceTypeLinks = new DelegateCommand(ExecuteCancelPlaceTypeLinks, CanCancelPlaceTypeLinks);
      DeletePlaceFormats = new DelegateCommand(ExecuteDeletePlaceFormats, CanDeletePlaceFormats);
      DeletePlaceTypeLinks = new DelegateCommand(ExecuteDeletePlaceTypeLinks, CanDeletePlaceTypeLinks);
      AddLink = new DelegateCommand(ExecuteAddLink, CanAddLink);
      RemoveLink = new DelegateCommand(ExecuteRemoveLink, CanRemoveLink);

      // Registers for Action<bool> messages sent with this token; the handler reports back through
      // the action whether shutdown may continue.
      Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", false, ShutdownActionMessageMonitor);
      _selectedPlaceFormat = null;
      _selectedPlaceTypeLink = null;
      _selectedInfoType = null;
    }

    // place formats handling
    private void ExecuteSavePlaceFormats() {
      // After saving, the links of the selected format are reloaded so they match the stored
      // formats, unless the links have unsaved changes.
      _DataService.SavePlaceFormats(_PlaceFormatsModel);
      // The links are reloaded only when no unsaved link edits would be lost.
      if (_selectedPlaceFormat != null && AllowPlaceFormatChange) {
        _PlaceTypeLinksModel = _DataService.GetPlaceTypeLinks(_selectedPlaceFormat.PLACEFORMATCODE, _selectedPlaceFormat.FORMATNAME);
        RaisePropertyChanged("PlaceTypeLinkCollection");
        RaisePropertyChanged("AllowPlaceFormatChange");
      }
    }
    /// <summary>
    /// Save and cancel for formats are enabled only while the format collection reports changes.
    /// </summary>
    private bool CanSavePlaceFormats() {
      return PlaceFormatCollection.IsChanged;
    }
    private void ExecuteCancelPlaceFormats() {
      // Rejecting format edits can remove or change the selected format, so its links are reloaded
      // as well, unless the links have unsaved changes.
      PlaceFormatsModel.RejectChanges();
      if (_selectedPlaceFormat != null && AllowPlaceFormatChange) {
        _PlaceTypeLinksModel = _DataService.GetPlaceTypeLinks(_selectedPlaceFormat.PLACEFORMATCODE, _selectedPlaceFormat.FORMATNAME);
        RaisePropertyChanged("PlaceTypeLinkCollection");
        RaisePropertyChanged("AllowPlaceFormatChange");
      }
    }
    private bool CanCancelPlaceFormats() {
      return PlaceFormatCollection.IsChanged;
    }

    // Place Type Links handling
    private void ExecuteSavePlaceTypeLinks() {
      _DataService.SavePlaceTypeLinks(_PlaceTypeLinksModel);
      RaisePropertyChanged("AllowPlaceFormatChange");
    }
    private bool CanSavePlaceTypeLinks() {
      // The null check must come first, because PlaceTypeLinkCollection returns null when no
      // format is selected.
      return (_PlaceTypeLinksModel != null && PlaceTypeLinkCollection.IsChanged);
    }
    private void ExecuteCancelPlaceTypeLinks() {
      PlaceTypeLinksModel.RejectChanges();
      RaisePropertyChanged("AllowPlaceFormatChange");
    }
    private bool CanCancelPlaceTypeLinks() {
      return (_PlaceTypeLinksModel != null && PlaceTypeLinkCollection.IsChanged);
    }

    private void ExecuteDeletePlaceFormats() {
      // Removes the row only from the in-memory collection; nothing is written to the data service
      // until SavePlaceFormats runs.
      PlaceFormatCollection.Remove(_selectedPlaceFormat);
    }
    private bool CanDeletePlaceFormats() {
      return (_selectedPlaceFormat != null);
    }
    private void ExecuteDeletePlaceTypeLinks() {
      PlaceTypeLinkCollection.Remove(_selectedPlaceTypeLink);
      RaisePropertyChanged("AllowPlaceFormatChange");
    }
    private bool CanDeletePlaceTypeLinks() {
      return (_selectedPlaceTypeLink != null);
    }
    private void ExecuteAddLink() {
      // CanAddLink guarantees that both the format and the info type are selected and that a links
      // model is loaded, so both selections can be dereferenced.
      PLACEFORMATINFOTYPELINKVM aLink = new PLACEFORMATINFOTYPELINKVM(_DataService.GetPlaceTypeLink(_selectedPlaceFormat.PLACEFORMATCODE,
        _selectedInfoType.ID, _selectedInfoType.Name, true));
      PlaceTypeLinkCollection.Add(aLink);
      RaisePropertyChanged("AllowPlaceFormatChange");
    }
    private bool CanAddLink() {
      return (_selectedPlaceFormat != null && _selectedInfoType != null && _PlaceTypeLinksModel != null);
    }
    private void ExecuteRemoveLink() {
      // Does the same removal as ExecuteDeletePlaceTypeLinks, but its CanRemoveLink also requires
      // a loaded links model.
      PlaceTypeLinkCollection.Remove(_selectedPlaceTypeLink);
      RaisePropertyChanged("AllowPlaceFormatChange");
    }
    private bool CanRemoveLink() {
      return (_PlaceTypeLinksModel != null && _selectedPlaceTypeLink != null);
    }
    /// <summary>
    /// Builds the object for a new format row. Any unsaved link edits under the previous format are
    /// first saved or rejected by the user's choice in the dialog. Then the link selection and the
    /// links model are cleared, so the links grid is empty until a format is selected again.
    /// </summary>
    public PLACEFORMATLOOKUPVM NewPlaceFormat() {
      if (_PlaceTypeLinksModel != null && PlaceTypeLinkCollection.IsChanged) {
        if (_DialogService.ShowYesNoMessage(string.Format("Do you want to save changes you made to the {0} format?", _PlaceTypeLinksModel.PlaceFormatName),
          "Changes exist under the last place format...", MessageBoxButtonDefault.No, null)) {
          _DataService.SavePlaceTypeLinks(_PlaceTypeLinksModel);
        } else {
          _PlaceTypeLinksModel.RejectChanges();
        }
      }
      _selectedPlaceTypeLink = null;
      _PlaceTypeLinksModel = null;
      return new PLACEFORMATLOOKUPVM(_DataService.GetPlaceFormat(0));
    }
    /// <summary>
    /// Lets a caller outside this class make AllowPlaceFormatChange re-read IsChanged after a link
    /// value is edited.
    /// </summary>
    public void LinkValueChanged() {
      RaisePropertyChanged("AllowPlaceFormatChange");
    }

    private bool CloseActiveEdit() {
      // ret is never reassigned, so this method always returns true.
      bool ret = true;
      // During an unstable shutdown no dialogs are shown and pending edits are left as they are.
      if (ShutdownService.UnstableShutdownInProgress) {
        return ret;
      }
      // Formats are handled first because saving or rejecting them reloads the links model when it
      // has no unsaved changes; the second check then inspects the links.
      if (_PlaceFormatsModel != null && _PlaceFormatsModel.PlaceFormats.IsChanged) {
        if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Place Formats?", "Unsaved changes in Place Format Editor",
            MessageBoxButtonDefault.No, null)) {
          // Example: the user edited one format and one link, then answers No to the first dialog.
          // ExecuteCancelPlaceFormats rejects the format edits but skips the reload, because
          // AllowPlaceFormatChange is false. The second dialog then asks about the link.
          if (CanSavePlaceFormats()) {
            ExecuteSavePlaceFormats();
          }
        } else {
          ExecuteCancelPlaceFormats();
        }
      }
      if (_PlaceTypeLinksModel != null && _PlaceTypeLinksModel.PlaceTypeLinks.IsChanged) {
        if (_DialogService.ShowYesNoMessage("Do you want to save your changes to the Place Format Links?", "Unsaved changes in Place-Type Link Editor",
            MessageBoxButtonDefault.No, null)) {
          if (CanSavePlaceTypeLinks()) {
            ExecuteSavePlaceTypeLinks();
          }
        } else {
          ExecuteCancelPlaceTypeLinks();
        }
      }
      return ret;
    }
    // When shutting down, give this VM a chance to deal with unsaved data
    private void ShutdownActionMessageMonitor(Action<bool> nMsg) {
      // While an unstable shutdown is in progress the callback is never invoked. Otherwise
      // CloseActiveEdit returns true, so false is always passed and shutdown continues.
      if (!ShutdownService.UnstableShutdownInProgress) {
        if (CloseActiveEdit()) {
          nMsg(false); // continue with shutdown
        } else {
          nMsg(true); // block while data is being handled
        }
      }
    }
  } // end PlaceFormatViewModel
} // end namespace Fenvalix
