/*
 * Drives an editor for information classes and information types, shown as a navigation tree under
 * one display root with a class editor or type editor shown beside it. GetData builds the tree
 * from the data service's flat list. Each selection goes through the SelectedItem setter, which
 * first lets CloseActiveEdit save or discard pending edits, then loads the matching record into
 * InformationClass or InformationType and navigates to that editor view. The add commands create
 * an unsaved node with code 0 (held in _pendingItem) plus a record to fill in; Save writes the
 * record and copies its generated code back into the node, while Cancel rejects the edits and
 * removes the node. Move and delete change a sibling list, after which RedoSortOrder renumbers it
 * and persists the order; CurrentEditorType decides which record save, cancel and close act on.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class InfoClassViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// Which editor is active. Under Blank, neither record is being edited, so save and cancel
        /// stay disabled and CloseActiveEdit has nothing to prompt about.
        /// </summary>
        private enum InfoEditors
        {
            Blank,
            Class,
            Type
        };

        /* Private variables */
        private IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;

        private NavTreeViewModel _selectedItem;
        /// <summary>
        /// The newly added, not yet saved tree node. AddNewModelToTree sets it, and a save or
        /// cancel clears it. While it is set, CloseActiveEdit prompts even if the record itself is
        /// unchanged.
        /// </summary>
        private NavTreeViewModel _pendingItem;

        private INFOCLASSLOOKUPVM _informationClass;
        private INFORMATIONTYPEVM _informationType;

        /// <summary>
        /// After GetData, both fields refer to the same tree object: the root built from the data
        /// service's items.
        /// </summary>
        private NavTreeModel _RootInfoClassNavTree;
        private NavTreeModel _FullNavTree;
        /// <summary>
        /// The display root wrapped as a view model. AddNewModelToTree compares against it so it
        /// can accept a class under the root even though the root's code is 0.
        /// </summary>
        private NavTreeViewModel _RootViewModel;

        /// <summary>
        /// Set by ResetInfoClassEditor and ResetInfoTypeEditor and reset to Blank on delete or on a
        /// first selection. Save, cancel and CloseActiveEdit branch on it.
        /// </summary>
        private InfoEditors CurrentEditorType { get; set; }
        public ObservableCollection<NavTreeViewModel> InfoClassItemsCollection { get; set; }
        /// <summary>
        /// Set to true by any reorder, move, re-parent or add in the tree, and set back to false
        /// when GetData rebuilds the tree.
        /// </summary>
        public bool InfoClassItemsChanged { get; set; }

        public INFOCLASSLOOKUPVM InformationClass
        {
            get { return _informationClass; }
            private set
            {
                _informationClass = value;
                RaisePropertyChanged(nameof(InformationClass));
            }
        }
        public INFORMATIONTYPEVM InformationType
        {
            get { return _informationType; }
            private set
            {
                _informationType = value;
                RaisePropertyChanged(nameof(InformationType));
            }
        }

        public IFenvalixDialogService DialogService => _DialogService;

        public DelegateCommand AddInfoType { get; set; }
        public DelegateCommand DeleteInfoItem { get; set; }
        public DelegateCommand AddInfoClass { get; set; }
        public DelegateCommand MoveItemUp { get; set; }
        public DelegateCommand MoveItemDown { get; set; }
        public DelegateCommand SaveEdit { get; set; }
        public DelegateCommand CancelEdit { get; set; }
        public ObservableCollection<ViewVM> InfoEditorViews { get; set; }

        /* Constructors */
        public InfoClassViewModel(IDataService dataService, IFenvalixDialogService dialogService) : base()
        {
            _DataService = dataService;
            _DialogService = dialogService;
            // Loads the record for code 0 up front, so that InformationClass is not null before
            // any editor binds to it. InformationType stays null until a type is first opened,
            // which is why CloseActiveEdit checks it for null.
            this.InformationClass = new INFOCLASSLOOKUPVM(_DataService.GetInformationClass(0));
            LogUtil.Log("InfoClassViewModel: DataService Loaded.", ELogPriority.Information);

            AddInfoType = new DelegateCommand(() => ExecuteAddInfoType(), () => CanExecuteAddInfoType());
            DeleteInfoItem = new DelegateCommand(() => ExecuteDeleteInfoItem(), () => CanExecuteDeleteInfoItem());
            AddInfoClass = new DelegateCommand(() => ExecuteAddInfoClass(), () => CanExecuteAddInfoClass());
            MoveItemUp = new DelegateCommand(() => ExecuteMoveItemUp(), () => CanExecuteMoveItemUp());
            MoveItemDown = new DelegateCommand(() => ExecuteMoveItemDown(), () => CanExecuteMoveItemDown());
            SaveEdit = new DelegateCommand(() => ExecuteSaveEdits(), () => CanExecuteSaveEdits());
            CancelEdit = new DelegateCommand(() => ExecuteCancelEdits(), () => CanExecuteCancelEdits());

            // String messages drive refresh and close handling. The "CONFIRMING SHUTDOWN" token
            // carries a callback that is answered with whether the active edit could be closed.
            Messenger.Default.Register<string>(this, MsgMonitor);
            Messenger.Default.Register<Action<bool>>(this, "CONFIRMING SHUTDOWN", ShutdownActionMessageMonitor);

            InfoClassItemsChanged = false;

            this.RefreshData();
            this.FillComboLists();
            this.FillLookupTableList();

            // The code navigates to these entries by index: 0 is the blank view, 1 the class
            // editor and 2 the type editor. Reordering this list would send selections to the
            // wrong editor. Both editors are backed by this view model type.
            InfoEditorViews = new ObservableCollection<ViewVM>
            {
                new ViewVM {ViewDisplay = "Blank", ViewType = typeof(BlankEditView2), ViewModelType = typeof(BlankEditViewModel2)},
                new ViewVM {ViewDisplay = "InfoClassEditor", ViewType = typeof(InfoClassEditorView), ViewModelType = typeof(InfoClassViewModel)},
                new ViewVM {ViewDisplay = "InfoTypeEditor", ViewType = typeof(InfoTypeEditorView), ViewModelType = typeof(InfoClassViewModel)}
            };
            RaisePropertyChanged(nameof(InfoEditorViews));

            // Starts on the blank view, because nothing is selected yet.
            InfoEditorViews[0].NavigateExecute();
        }

        /* Event Handlers and Commands */
        private bool ReentryFlag = false;

        /// <summary>
        /// The order of the checks matters. A repeat of the current node is ignored. A different
        /// node is accepted only after the active edit closes, or when a refused close left
        /// ReentryFlag set and a pending node exists. After that, the group root shows the blank
        /// view, other groups open the class editor and leaf items open the type editor.
        /// </summary>
        public object SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                if (value != null)
                {
                    if (_selectedItem != null)
                    {
                        if (_selectedItem == (NavTreeViewModel)value)
                        {
                            return;
                        }
                        else
                        {
                            // ReentryFlag is set only after CloseActiveEdit refused a change. The
                            // next different selection clears the flag. That selection is dropped
                            // if no new node is pending; otherwise it goes through without
                            // prompting again.
                            if (ReentryFlag)
                            {
                                if (_pendingItem != null)
                                {
                                    ReentryFlag = false;
                                }
                                else
                                {
                                    ReentryFlag = false;
                                    return;
                                }
                            }
                            else if (!CloseActiveEdit())
                            {
                                // The user chose to save, but the record is invalid. The old
                                // selection is kept, and the flag marks that the next selection
                                // change comes from this refusal.
                                ReentryFlag = true;
                                return;
                            }
                        }
                    }
                    else
                    {
                        // A first selection has no prior edit to close, so the state starts fresh.
                        this.ReentryFlag = false;
                        CurrentEditorType = InfoEditors.Blank;
                    }

                    // Only an exact NavTreeViewModel is stored, through SetValue. Any other type
                    // leaves the previous _selectedItem in place for the branching below.
                    if (value.GetType() == typeof(NavTreeViewModel))
                        this.SetValue(ref _selectedItem, (NavTreeViewModel)value);

                    if (_selectedItem.NavTreeItem.IsGroupItem)
                    {
                        // The display root is the only node built with ParentItemID -1 in GetData.
                        // It has no record of its own, so the blank view is shown.
                        if (_selectedItem.NavTreeItem.ParentItemID < 0)
                        {
                            InfoEditorViews[0].NavigateExecute();

                        }
                        else
                        {
                            ResetInfoClassEditor(_selectedItem.NavTreeItem.ItemID);
                        }
                    }
                    else
                    {
                        ResetInfoTypeEditor();
                    }
                }
                else
                {
                    // Clearing the selection only swaps in the blank view. _selectedItem and the
                    // active record are left as they were.
                    InfoEditorViews[0].NavigateExecute();
                }
            }
        }
        
        /// <summary>
        /// Loads the class record for iclassID into InformationClass and switches to the class
        /// editor, returning true. With no selection it shows the blank view, loads code 0 and
        /// returns false. Callers such as ExecuteAddInfoClass add a tree node only on true.
        /// </summary>
        private bool ResetInfoClassEditor(long iclassID)
        {
            if (_selectedItem == null)
            {
                InfoEditorViews[0].NavigateExecute();
                InformationClass = new INFOCLASSLOOKUPVM(_DataService.GetInformationClass(0));
                return false;
            }
            // Any code of 0 or below loads the record for code 0. CanExecuteCancelEdits treats
            // CLASSCODE 0 as an unsaved record.
            if(iclassID > 0)
            {
                InformationClass = new INFOCLASSLOOKUPVM(_DataService.GetInformationClass(iclassID));
            } else
            {
                InformationClass = new INFOCLASSLOOKUPVM(_DataService.GetInformationClass(0));
            }
            // Each change to the record's state re-queries Save and Cancel, so their buttons
            // follow IsChanged and IsValid while the user types.
            InformationClass.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(InformationClass.IsChanged) || e.PropertyName == nameof(InformationClass.IsValid))
                {
                    this.InvalidateCommands();
                }
                this.InvalidateCommands();
            };
            CurrentEditorType = InfoEditors.Class;
            InfoEditorViews[1].NavigateExecute();
            return true;
        }
        /// <summary>
        /// With no newParentID, this reloads the selected type by its own code and class. With a
        /// newParentID, it loads code 0 under that class, ready for a new type. It returns false
        /// and shows the blank view when nothing is selected.
        /// </summary>
        private bool ResetInfoTypeEditor(long? newParentID = null)
        {
            if (_selectedItem == null)
            {
                InfoEditorViews[0].NavigateExecute();
                InformationType = new INFORMATIONTYPEVM(_DataService.GetInformationType(0, 0, false, false, false));
                return false;
            }
            if (newParentID == null)
            {
                InformationType = new INFORMATIONTYPEVM(_DataService.GetInformationType(_selectedItem.NavTreeItem.ItemID, _selectedItem.NavTreeItem.ParentItemID));
            } else
            {
                InformationType = new INFORMATIONTYPEVM(_DataService.GetInformationType(0, (long)newParentID));
            }

            InformationType.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(InformationType.IsChanged) || e.PropertyName == nameof(InformationType.IsValid))
                {
                    this.InvalidateCommands();
                }
                this.InvalidateCommands();
            };
            CurrentEditorType = InfoEditors.Type;
            InfoEditorViews[2].NavigateExecute();

            return true;
        }
        

        /// <summary>
        /// "DB OPEN" reloads the data. "APPLICATION CLOSING" offers to save pending edits, but its
        /// result is ignored, so closing is not blocked here.
        /// </summary>
        private void MsgMonitor(string nMsg)
        {
            switch (nMsg)
            {
                case "DB OPEN":
                    RefreshData();
                    break;
                case "APPLICATION CLOSING":
                    CloseActiveEdit();
                    break;
            }
        }

        /// <summary>
        /// Answers the shutdown query: it passes false when the active edit closed and true when
        /// the user chose to save but the record was invalid. During an unstable shutdown the
        /// callback is not invoked at all.
        /// </summary>
        private void ShutdownActionMessageMonitor(Action<bool> nMsg)
        {
            if (!ShutdownService.UnstableShutdownInProgress)
            {
                if (CloseActiveEdit())
                {
                    nMsg(false);
                }
                else
                {
                    nMsg(true);
                }
            }
        }
        
        

        /// <summary>
        /// Makes bound Save and Cancel controls re-evaluate their CanExecute methods.
        /// </summary>
        private void InvalidateCommands()
        {
            SaveEdit.RaiseCanExecuteChanged();
            CancelEdit.RaiseCanExecuteChanged();
        }
        /// <summary>
        /// Re-queries the tree commands after the selection or the tree shape changes, because
        /// their CanExecute depends on the selected node, its sort order and its sibling count.
        /// </summary>
        private void InvalidateTreeCommands()
        {
            AddInfoClass.RaiseCanExecuteChanged();
            DeleteInfoItem.RaiseCanExecuteChanged();
            AddInfoType.RaiseCanExecuteChanged();
            MoveItemUp.RaiseCanExecuteChanged();
            MoveItemDown.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Renumbers the children 0, 1, 2… in their current collection order and marks each one,
        /// and the parent, as changed. For example, after moving A below B, [B, A, C] gets B=0, A=1
        /// and C=2.
        /// </summary>
        public void ReorderSubGroups(NavTreeViewModel parentItem)
        {
            int SortOrder = 0;
            foreach (NavTreeViewModel childItem in parentItem.SubGroups)
            {
                childItem.SortOrder = SortOrder;
                SortOrder = SortOrder + 1;
                childItem.IsChanged = true;
            }
            parentItem.IsChanged = true;
            InfoClassItemsChanged = true;
        }
        

        /// <summary>
        /// Returns true when the editor may be left, and false only when the user asked to save but
        /// CanExecuteSaveEdits refuses. Answering No rejects the edits and removes any pending
        /// node. In the Blank state, nothing is prompted.
        /// </summary>
        private bool CloseActiveEdit()
        {
            bool returnValue = true;

            // During an unstable shutdown it skips every prompt and lets the caller proceed.
            if (ShutdownService.UnstableShutdownInProgress)
            {
                return true;
            }

            if (this.CurrentEditorType == InfoEditors.Class)
            {
                // A pending node counts as a change even when the record is untouched, so a new
                // but unedited class still triggers the prompt.
                if (InformationClass != null && (this.InformationClass.IsChanged || (_pendingItem != null)))
                {
                    if (_DialogService.ShowYesNoMessage("Do you want to save your changes?", "Exiting Information Class Editor", MessageBoxButtonDefault.No))
                    {
                        if (CanExecuteSaveEdits())
                        {
                            ExecuteSaveEdits();
                        } else
                        {
                            _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                            // The edits and any pending node stay in place, so the user can
                            // correct them.
                            returnValue = false;
                        }
                        
                    }
                    else
                    {
                        // Rejects the record's edits and removes the pending node from the tree.
                        ExecuteCancelEdits();
                    }
                }
            } else if (this.CurrentEditorType == InfoEditors.Type)
            {
                if (InformationType != null)
                {
                    if(InformationType.IsChanged || (_pendingItem != null))
                    {
                        if (_DialogService.ShowYesNoMessage("Do you want to save your changes?", "Exiting Information Type Editor", MessageBoxButtonDefault.No))
                        {
                            if (CanExecuteSaveEdits())
                            {
                                ExecuteSaveEdits();
                            } else
                            {
                                _DialogService.ShowErrorMessage("Correct any invalid entries before saving.", "Invalid Data Entry");
                                returnValue = false;
                            }
                            
                        }
                        else
                        {
                            ExecuteCancelEdits();
                        }
                    }
                }
            }
            // Save and cancel availability may have changed after a save or reject.
            InvalidateCommands();
            return returnValue;
        }
        /// <summary>
        /// Closes the current edit first; if that is refused, nothing is added. The new type goes
        /// under the selected class, or under the selected type's class.
        /// </summary>
        private void ExecuteAddInfoType()
        {
            if (!this.CloseActiveEdit())
            {
                return;
            }
            NavTreeViewModel ParentNode = _selectedItem;

            NavTreeViewModel ParentItem;
            long? newParentID;
            // A group is its own parent for the new type. For a type, its ParentItemID supplies
            // the class code and Parent supplies the tree node.
            if (ParentNode.NavTreeItem.IsGroupItem)
            {
                newParentID = ParentNode.NavTreeItem.ItemID;
                ParentItem = ParentNode;
            } else
            {
                newParentID = ParentNode.NavTreeItem.ParentItemID;
                ParentItem = ParentNode.Parent;
            }
            if (ResetInfoTypeEditor(newParentID))
            {
                // Level -1 marks a type node throughout this class. ItemID 0 marks it unsaved
                // until ExecuteSaveEdits writes the generated code. A SortOrder equal to the
                // sibling count places it last; for example, with 3 siblings it gets 3.
                NavTreeModel newItem = new NavTreeModel
                {
                    IsGroupItem = false,
                    Caption = InformationType.LABEL,
                    Level = -1,
                    SortOrder = ParentItem.SubGroups.Count,
                    ImageFilename = "",
                    ItemID = 0,
                    ParentItemID = InformationType.CLASSCODE.GetValueOrDefault()
                };
                this.AddNewModelToTree(newItem, ParentItem);
            }
        }
        /// <summary>
        /// Enabled for any group, the root included, or for a type whose class code is above 0.
        /// </summary>
        private Boolean CanExecuteAddInfoType()
        {
            if (_selectedItem == null)
            {
                return (false);
            }
            else if (_selectedItem.NavTreeItem.IsGroupItem)
            {
                return (true);
            }
            else if (_selectedItem.NavTreeItem.ParentItemID > 0)
            {
                return (true);
            }
            else
            {
                return (false);
            }
        }
        /// <summary>
        /// After a confirmed delete, the record is removed from the database only when it has a
        /// code above 0. The node is then detached from its parent, and the remaining siblings are
        /// renumbered and persisted.
        /// </summary>
        private void ExecuteDeleteInfoItem()
        {
            if (_DialogService.ShowYesNoMessage("Do you really want to delete the selected item?", "Delete Selected Item", MessageBoxButtonDefault.No))
            {
                if (_selectedItem.NavTreeItem.ItemID > 0)
                {
                    if (_selectedItem.NavTreeItem.IsGroupItem)
                    {
                        _DataService.DeleteInformationClass(_selectedItem.NavTreeItem.ItemID);
                    }
                    else
                    {
                        _DataService.DeleteInformationType(_selectedItem.NavTreeItem.ItemID);
                    }
                }
                NavTreeViewModel ParentItem = _selectedItem.Parent;
                // With IsNewParent and ReorderOnly both false, UpdateGroupOrder removes the node
                // from ParentItem and renumbers the siblings that are left.
                UpdateGroupOrder(_selectedItem, ParentItem, false, false, -1);
                // The field is cleared directly, so the setter's prompt-and-navigate logic does
                // not run. The lines after it reset the editor by hand.
                _selectedItem = null;
                CurrentEditorType = InfoEditors.Blank;
                InfoEditorViews[0].NavigateExecute();
                InvalidateCommands();
                InvalidateTreeCommands();

            }
        }
        /// <summary>
        /// Deletion needs a saved node, since the root and unsaved nodes have code 0. A class must
        /// also have no children.
        /// </summary>
        private Boolean CanExecuteDeleteInfoItem()
        {
            if (_selectedItem == null)
            {
                return (false);
            }
            else if (_selectedItem.NavTreeItem.ItemID == 0)
            {
                return (false);
            }
            else if (_selectedItem.NavTreeItem.IsGroupItem && _selectedItem.SubGroups.Count > 0)
            {
                return false;
            }
            else
            {
                return (true);
            }
        }
        /// <summary>
        /// Like ExecuteAddInfoType: closes the current edit first, then adds a class under the
        /// selected group or under the selected type's parent.
        /// </summary>
        private void ExecuteAddInfoClass()
        {
            
            if (!this.CloseActiveEdit())
            {
                return;
            }

            NavTreeModel ParentModel = _selectedItem.NavTreeItem;
            NavTreeViewModel ParentNode;

            if (ParentModel.IsGroupItem)
            {
                ParentNode = _selectedItem;
            }
            else
            {
                ParentNode = _selectedItem.Parent;
            }

            if (ResetInfoClassEditor(0))
            {
                // The new class sits one level below its parent and at the end of the parent's
                // children. Its ParentItemID is 0, the same value ExecuteSaveEdits writes for
                // classes.
                NavTreeModel newItem = new NavTreeModel
                {
                    IsGroupItem = true,
                    Caption = InformationClass.CLASSNAME,
                    Level = ParentNode.Level + 1,
                    SortOrder = ParentNode.SubGroups.Count,
                    ImageFilename = "",
                    ItemID = 0,
                    ParentItemID = 0
                };
                this.AddNewModelToTree(newItem, ParentNode);
            }
        }
        /// <summary>
        /// Same rule as CanExecuteAddInfoType: any group, or a type whose class code is above 0.
        /// </summary>
        private Boolean CanExecuteAddInfoClass()
        {
            if (_selectedItem == null)
            {
                return (false);
            }
            else if (_selectedItem.NavTreeItem.IsGroupItem)
            {
                return (true);
            }
            else if (_selectedItem.NavTreeItem.ParentItemID > 0)
            {
                return (true);
            }
            else
            {
                return (false);
            }
        }
        /// <summary>
        /// Requires at least two siblings and a node that is not already first. The node swaps
        /// places with the sibling above it; everything is then renumbered, and the order is
        /// persisted through UpdateGroupOrder in reorder-only mode.
        /// </summary>
        private void ExecuteMoveItemUp()
        {
            NavTreeViewModel ParentItem = _selectedItem.Parent;
            if (ParentItem.SubGroups.Count > 1)
            {
                int SelectedIndex = ParentItem.SubGroups.IndexOf(_selectedItem);
                if (SelectedIndex > 0)
                {
                    // For example, index 2 moves to 1 and the former index-1 node shifts to 2.
                    ParentItem.SubGroups.Move(SelectedIndex, SelectedIndex - 1);
                    this.ReorderSubGroups(ParentItem);
                    UpdateGroupOrder(_selectedItem, ParentItem, false, true, -1);
                }
            }
        }
        /// <summary>
        /// Uses SortOrder in place of the collection index. ReorderSubGroups and RedoSortOrder keep
        /// SortOrder equal to the index.
        /// </summary>
        private Boolean CanExecuteMoveItemUp()
        {
            return (_selectedItem != null && _selectedItem.SortOrder > 0);
        }
        private void ExecuteMoveItemDown()
        {
            NavTreeViewModel ParentItem = _selectedItem.Parent;

            if (ParentItem.SubGroups.Count > 1)
            {
                int SelectedIndex = ParentItem.SubGroups.IndexOf(_selectedItem);
                if (SelectedIndex < ParentItem.SubGroups.Count - 1)
                {
                    ParentItem.SubGroups.Move(SelectedIndex, SelectedIndex + 1);
                    this.ReorderSubGroups(ParentItem);
                    UpdateGroupOrder(_selectedItem, ParentItem, false, true, -1);
                }
            }
        }
        /// <summary>
        /// Disabled for the last sibling; with 3 siblings, a node with SortOrder 2 cannot move
        /// down.
        /// </summary>
        private Boolean CanExecuteMoveItemDown()
        {
            return (_selectedItem != null && _selectedItem.Parent != null && _selectedItem.SortOrder < (_selectedItem.Parent.SubGroups.Count - 1));
        }
        
        /// <summary>
        /// For a pending new node, its tree sort order is copied into the record before saving so
        /// the stored order matches the tree. After the save, the generated code is copied back
        /// into the node, and ReentryFlag is cleared so the next selection change is handled
        /// normally.
        /// </summary>
        private void ExecuteSaveEdits()
        {
            if (this.CurrentEditorType == InfoEditors.Class)
            {
                if (_pendingItem != null)
                {
                    this.InformationClass.Model.SORTORDER = _pendingItem.NavTreeItem.SortOrder;
                    _DataService.SaveInformationClass(InformationClass);
                    InformationClass.AcceptChanges();
                    _pendingItem.Caption = this.InformationClass.Model.CLASSNAME;
                    _pendingItem.NavTreeItem.ItemID = this.InformationClass.Model.CLASSCODE;
                    _pendingItem.NavTreeItem.IsGroupItem = true;
                    _pendingItem.NavTreeItem.ImageFilename = "";
                    _pendingItem.NavTreeItem.ParentItemID = 0;
                    _pendingItem.IsChanged = false;
                    ReentryFlag = false;
                    _pendingItem = null;
                }
                else
                {
                    // An existing record: the selected node's caption and code are refreshed from
                    // the saved record.
                    _DataService.SaveInformationClass(InformationClass);
                    InformationClass.AcceptChanges();
                    _selectedItem.Caption = this.InformationClass.Model.CLASSNAME;
                    _selectedItem.NavTreeItem.ItemID = this.InformationClass.Model.CLASSCODE;
                    _selectedItem.NavTreeItem.IsGroupItem = true;
                    _selectedItem.NavTreeItem.ImageFilename = "";
                    _selectedItem.NavTreeItem.ParentItemID = 0;
                    _selectedItem.IsChanged = false;
                }
            } else if (this.CurrentEditorType == InfoEditors.Type)
            {
                if(_pendingItem != null)
                {
                    this.InformationType.SORTORDER = _pendingItem.NavTreeItem.SortOrder;
                    _DataService.SaveInformationType(InformationType);
                    InformationType.AcceptChanges();
                    _pendingItem.Caption = this.InformationType.Model.LABEL;
                    _pendingItem.NavTreeItem.ItemID = this.InformationType.Model.INFOTYPECODE;
                    _pendingItem.NavTreeItem.IsGroupItem = false;
                    _pendingItem.NavTreeItem.ImageFilename = "";
                    _pendingItem.NavTreeItem.Level = -1;
                    // The type's class code and sort order are read back from the saved record, so
                    // the node matches what was stored.
                    _pendingItem.NavTreeItem.ParentItemID = this.InformationType.Model.CLASSCODE.GetValueOrDefault();
                    _pendingItem.NavTreeItem.SortOrder = this.InformationType.Model.SORTORDER;
                    _pendingItem.IsChanged = false;
                    ReentryFlag = false;
                    _pendingItem = null;
                }
                else
                {
                    _DataService.SaveInformationType(InformationType);
                    InformationType.AcceptChanges();
                    _selectedItem.Caption = this.InformationType.Model.LABEL;
                    _selectedItem.NavTreeItem.ItemID = this.InformationType.Model.INFOTYPECODE;
                    _selectedItem.NavTreeItem.IsGroupItem = false;
                    _selectedItem.NavTreeItem.ImageFilename = "";
                    _selectedItem.NavTreeItem.Level = -1;
                    _selectedItem.NavTreeItem.ParentItemID = this.InformationType.Model.CLASSCODE.GetValueOrDefault();
                    _selectedItem.NavTreeItem.SortOrder = this.InformationType.Model.SORTORDER;
                    _selectedItem.IsChanged = false;
                }
            }
        }
        /// <summary>
        /// True only when the active record is both changed and valid. In the Blank state it is
        /// always false.
        /// </summary>
        private bool CanExecuteSaveEdits()
        {
            bool returnValue = false;
            if (this.CurrentEditorType == InfoEditors.Class)
            {
                if (InformationClass.IsChanged && InformationClass.IsValid)
                {
                    returnValue = true;
                }
            } else if(this.CurrentEditorType == InfoEditors.Type)
            {
                if (InformationType.IsChanged && InformationType.IsValid)
                {
                    returnValue = true;
                }
            }
            return returnValue;
        }
        /// <summary>
        /// Rejects edits on the active record. A pending node is then removed from its parent's
        /// children, which discards an add that was never saved.
        /// </summary>
        private void ExecuteCancelEdits()
        {
            if (this.CurrentEditorType == InfoEditors.Class)
            {
                this.InformationClass.RejectChanges();
            }
            else if (this.CurrentEditorType == InfoEditors.Type)
            {
                this.InformationType.RejectChanges();
            }
            if (_pendingItem != null)
            {
                _pendingItem.Parent.SubGroups.Remove(_pendingItem);
                _pendingItem = null;
            }

        }
        /// <summary>
        /// A record with code 0 is new and unsaved, so Cancel stays available to discard it even
        /// before any field is edited.
        /// </summary>
        private bool CanExecuteCancelEdits()
        {
            bool returnValue = false;
            if (this.CurrentEditorType == InfoEditors.Class)
            {
                if (InformationClass.IsChanged || (InformationClass.CLASSCODE == 0))
                {
                    returnValue = true;
                }
            }
            else if (this.CurrentEditorType == InfoEditors.Type)
            {
                if (InformationType.IsChanged || (InformationType.INFOTYPECODE == 0))
                {
                    returnValue = true;
                }
            }
            return returnValue;
        }
        
        /// <summary>
        /// Writes SortOrder and Level only when they differ, marking the node changed for each
        /// change. A different parent code re-parents the node and updates its ParentItemID.
        /// InfoClassItemsChanged is set in every case.
        /// </summary>
        private void UpdateModel(NavTreeViewModel itemModel, int sortOrder, int level, NavTreeViewModel parent)
        {
            if (itemModel.SortOrder != sortOrder)
            {
                itemModel.SortOrder = sortOrder;
                itemModel.IsChanged = true;
            }
            if (itemModel.Level != level)
            {
                itemModel.Level = level;
                itemModel.IsChanged = true;
            }
            // Parents are compared by ItemID, so two unsaved parents, both with code 0, count as
            // the same parent.
            if (itemModel.Parent.NavTreeItem.ItemID != parent.NavTreeItem.ItemID)
            {
                itemModel.Parent = parent;
                itemModel.NavTreeItem.ParentItemID = parent.NavTreeItem.ItemID;
                itemModel.IsChanged = true;
            }
            InfoClassItemsChanged = true;
        }
        
        /// <summary>
        /// Unless ReorderOnly is set, this first inserts ChildNode into GroupNode when IsNewParent
        /// is true, or removes it when false. It then renumbers and persists the group's children,
        /// expands the group when it gained a child or was reordered, and refreshes the tree
        /// commands.
        /// </summary>
        public void UpdateGroupOrder(NavTreeViewModel ChildNode, NavTreeViewModel GroupNode, Boolean IsNewParent, Boolean ReorderOnly, int DropIndex)
        {
            if (!ReorderOnly)
            {
                if (IsNewParent)
                {
                    // An out-of-range DropIndex appends. For example, with 3 children, -1 or 3
                    // adds at the end, while 1 inserts before the current second child.
                    if (DropIndex > -1 && DropIndex < GroupNode.SubGroups.Count)
                    {
                        GroupNode.SubGroups.Insert((int)DropIndex, ChildNode);
                    }
                    else
                    {
                        GroupNode.SubGroups.Add(ChildNode);
                    }
                }
                else
                {
                    GroupNode.SubGroups.Remove(ChildNode);
                }
            }
            if (GroupNode.SubGroups != null)
            {
                this.RedoSortOrder(GroupNode);
            }
            if (IsNewParent | ReorderOnly)
            {
                // Expand new container
                GroupNode.IsExpanded = true;
            }
            InvalidateTreeCommands();
            RaisePropertiesChanged("NavItemsCollection");
        }

        /// <summary>
        /// Walks the children in collection order, giving each one its index as sort order and its
        /// level, then persists the whole sibling list. A failure is logged and shown, not
        /// rethrown, and in-memory updates made before the failure remain.
        /// </summary>
        public void RedoSortOrder(NavTreeViewModel GroupNode)
        {
            try
            {
                for (int i = 0; i < GroupNode.SubGroups.Count; i++)
                {
                    NavTreeViewModel ModelItem = GroupNode.SubGroups[i];
                    // Groups sit one level below their parent and types always use -1. For
                    // example, a class under the level-1 root becomes level 2.
                    int Level = -1;
                    if (ModelItem.IsGroupItem)
                    {
                        Level = GroupNode.Level + 1;
                    }
                    this.UpdateModel(ModelItem, i, Level, GroupNode);
                }
                LogUtil.Log(String.Format("Info Item  Drop Event. {0} Model items updated in {1}", GroupNode.SubGroups.Count.ToString(), GroupNode.Caption), ELogPriority.Information);
                // Saves the order of every sibling in one call, not only the ones that changed.
                _DataService.UpdateICNavTreeOrder(GroupNode.SubGroups);

            }
            catch (Exception ex)
            {
                // The message names UpdateGroupOrder because that method is the usual caller.
                LogUtil.Log("Error: InfoClassViewModel.UpdateGroupOrder", ELogPriority.Error);
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("Attempted update of navigation tree positioning failed.", "Contact Fenvalix support.", ex.Message, true);
            }
        }
        

        /// <summary>
        /// Logs a node, then the sort order and caption of each child, then recurses depth-first
        /// into child groups.
        /// </summary>
        private void DumpTree (NavTreeViewModel parent)
        {
            LogUtil.Log(String.Format("Level {0} Sort# {1} - {2}", parent.Level.ToString(), parent.SortOrder.ToString(), parent.Caption), ELogPriority.Information);
            foreach (NavTreeViewModel child in parent.SubGroups) 
            {
                LogUtil.Log(String.Format("{0} - {1}", child.SortOrder.ToString(), child.Caption), ELogPriority.Information);
            }
            foreach (NavTreeViewModel child in parent.SubGroups)
            {
                if (child.IsGroupItem)
                {
                    DumpTree(child);
                }
            }
        }

        /// <summary>
        /// Depth-first search: it checks item itself, then each child subtree in order. It returns
        /// the first match through itemModel, or sets itemModel to null when nothing in the subtree
        /// matches.
        /// </summary>
        private Boolean TestItemForMatch(NavTreeModel item, long ID, ref NavTreeModel itemModel)
        {
            if (item.ItemID == ID)
            {
                itemModel = item;
                return (true);
            }
            else
            {
                NavTreeModel testItem = null;
                foreach (NavTreeModel child in item.SubGroups)
                {
                    if (TestItemForMatch(child, ID, ref testItem))
                    {
                        itemModel = testItem;
                        return (true);
                    }
                }
                itemModel = null;
                return (false);
            }
        }
        /// <summary>
        /// Searches only beneath the root's children, so the root itself, with code 0, never
        /// matches.
        /// </summary>
        protected NavTreeModel FindItemByID(long itemID)
        {
            if (itemID > 0)
            {
                foreach (NavTreeModel item in _FullNavTree.SubGroups)
                {
                    NavTreeModel navItem = null;
                    if (TestItemForMatch(item, itemID, ref navItem))
                    {
                        return (navItem);
                    }
                }
            }
            // Returns an empty model instead of null when nothing matches or itemID is not
            // positive, so callers test ItemID, as GetData does.
            return (new NavTreeModel());
        }

        private Boolean TestTreeItemForMatch(NavTreeViewModel item, long ID, ref NavTreeViewModel itemModel)
        {
            if (item.NavTreeItem.ItemID == ID)
            {
                itemModel = item;
                return (true);
            }
            else
            {
                NavTreeViewModel testItem = null;
                foreach (NavTreeViewModel child in item.SubGroups)
                {
                    if (TestTreeItemForMatch(child, ID, ref testItem))
                    {
                        itemModel = testItem;
                        return (true);
                    }
                }
                itemModel = null;
                return (false);
            }
        }
        /// <summary>
        /// The same search over the displayed view models, starting from InfoClassItemsCollection.
        /// Unlike FindItemByID, it returns null when nothing is found.
        /// </summary>
        protected NavTreeViewModel FindTreeItemByID(long itemID)
        {
            if (itemID > 0)
            {
                foreach (NavTreeViewModel item in InfoClassItemsCollection)
                {
                    NavTreeViewModel navItem = null;
                    if (TestTreeItemForMatch(item, itemID, ref navItem))
                    {
                        return (navItem);
                    }
                }
            }
            return (null);
        }
        /// <summary>
        /// A class at level 1 goes straight into the top collection. Any other node is added only
        /// when its parent already has a database code or, for a class, is the display root, so
        /// nothing is added under an unsaved parent. In both cases the new node becomes _pendingItem.
        /// </summary>
        protected void AddNewModelToTree(NavTreeModel newNavTreeItem, NavTreeViewModel parentModel = null)
        {
            
            if (newNavTreeItem.IsGroupItem && newNavTreeItem.Level == 1)
            {
                // Top of the information class tree - add to collection, and create pending item

                NavTreeViewModel newNavTreeViewModel = new NavTreeViewModel(newNavTreeItem);
                // An empty caption gets a placeholder, so the new node is visible in the tree.
                if (newNavTreeItem.Caption == "")
                {
                    newNavTreeViewModel.Caption = "New Information Class";
                }
                InfoClassItemsCollection.Add(newNavTreeViewModel);
                _pendingItem = newNavTreeViewModel;
                

            }
            else
            {
                
                NavTreeViewModel newNavTreeViewModel = new NavTreeViewModel(newNavTreeItem, parentModel);
                // When the parent's code is 0 and it is not the display root receiving a class,
                // the node is created but never attached and _pendingItem is not set.
                if (parentModel.NavTreeItem.ItemID > 0 || (newNavTreeItem.IsGroupItem && parentModel == _RootViewModel))
                {
                    newNavTreeViewModel.IsChanged = true;
                    // Appends after the existing children. For example, with 4 children it gets
                    // SortOrder 4.
                    newNavTreeViewModel.SortOrder = parentModel.SubGroups.Count;
                    if (newNavTreeItem.IsGroupItem)
                    {
                        if (newNavTreeItem.Caption == "")
                        {
                            newNavTreeViewModel.Caption = "New Information Class";
                        }
                        newNavTreeViewModel.Level = parentModel.Level + 1;
                    }
                    else
                    {
                        if (newNavTreeItem.Caption == "")
                        {
                            newNavTreeViewModel.Caption = "New Information Type";
                        }
                        newNavTreeViewModel.Level = -1;
                    }
                    // The order and level are copied into the underlying model, which
                    // ExecuteSaveEdits reads when it saves a pending node.
                    newNavTreeViewModel.NavTreeItem.SortOrder = newNavTreeViewModel.SortOrder;
                    newNavTreeViewModel.NavTreeItem.Level = newNavTreeViewModel.Level;
                    // Expands the parent so the new child is visible.
                    parentModel.IsExpanded = true;
                    parentModel.SubGroups.Add(newNavTreeViewModel);
                    InfoClassItemsChanged = true;
                    _pendingItem = newNavTreeViewModel;
                }
            }
        }

        public override void GetData()
        {
            // When the database is not ready, the existing tree and collection are kept unchanged.
            if (!_DataService.FenvalixDBReady())
            {
                return;
            }
            // Create separate navigation tree for adding and moving nodes, using
            //  only the nodes under Information Classes - filtering out the
            //  "other" items.
            this._FullNavTree = new NavTreeModel();
            // The flat item list is turned into a tree in a single pass.
            var ppNavTreeItems = _DataService.GetInfoClassNavTreeItems(true);

            foreach (NavTreeModel navTreeItem in ppNavTreeItems)
            {
                // Level-2 groups hang directly under the root. Every other item is attached only
                // when its parent was already added earlier in the list; an item whose parent is
                // not found is dropped.
                if (navTreeItem.IsGroupItem && navTreeItem.Level == 2)
                {
                    this._FullNavTree.SubGroups.Add(navTreeItem);
                }
                else
                {
                    // FindItemByID returns an empty model when there is no match, so the ItemID
                    // check below filters out missing parents.
                    NavTreeModel parentItem = FindItemByID(navTreeItem.ParentItemID);
                    if (parentItem.ItemID > 0)
                    {
                        if (navTreeItem.IsGroupItem)
                        {
                            navTreeItem.Level = parentItem.Level + 1;
                            parentItem.SubGroups.Add(navTreeItem);
                        }
                        else
                        {
                            navTreeItem.Level = -1;
                            int sortIndex = 0;
                            if (parentItem.SubGroups.Count > 0)
                            {
                                    // Scans from the last sibling backward for the last one whose
                                    // SortOrder is no greater than the new type's, and inserts
                                    // after it; if none is found, the type goes first. For
                                    // example, with sibling orders [0, 2, 5] and a new order of 3,
                                    // ix=3 fails, ix=2 matches, and the type lands at index 2,
                                    // between 2 and 5.
                                    for (int ix = parentItem.SubGroups.Count; ix > 0; ix--)
                                {
                                    if (navTreeItem.SortOrder >= parentItem.SubGroups[ix - 1].SortOrder)
                                    {
                                        // if SortOrder is less, continue which will decrement this and then try the next field
                                        sortIndex = ix;
                                        break;
                                    }
                                }


                            }
                            parentItem.SubGroups.Insert(sortIndex, navTreeItem);
                        }

                    }
                }
            }

            // Create a root node for display
            this._FullNavTree.Caption = "Information Classes";
            // A ParentItemID of -1 is what the SelectedItem setter checks to show the blank view
            // for the root.
            this._FullNavTree.ParentItemID = (long)-1;
            this._FullNavTree.Level = 1;
            this._FullNavTree.IsGroupItem = true;
            // Code 0 keeps the root out of delete and FindItemByID. AddNewModelToTree accepts
            // classes under it only through the _RootViewModel check.
            this._FullNavTree.ItemID = (long)0;
            this._RootInfoClassNavTree = this._FullNavTree;
            this._RootViewModel = new NavTreeViewModel(this._RootInfoClassNavTree);

            // The displayed collection holds just the single root, and everything else hangs
            // beneath it.
            InfoClassItemsCollection = new ObservableCollection<NavTreeViewModel>{ _RootViewModel};
            RaisePropertiesChanged("NavItemsCollection");
            InfoClassItemsChanged = false;
        }

        public List<EnumLabelBinder> LanguageTypes { get; set; }
        public List<EnumLabelBinder> ValueTypes { get; set; }
        public List<EnumLabelBinder> ControlTypes { get; set; }
        public List<EnumLabelBinder> TextAlignmentTypes { get; set; }
        public List<EnumLabelBinder> ReportPriorityTypes { get; set; }
        public List<EnumLabelBinder> SortValueTypes { get; set; }
        public List<EnumLabelBinder> ContentTypes { get; set; }
        public List<EnumLabelBinder> UsageCategories { get; set; }

        /// <summary>
        /// Fills each lookup list for the editors from the data service. The constructor calls this
        /// once.
        /// </summary>
        public void FillComboLists()
        {
            LanguageTypes = _DataService.GetLanguageTypes();
            ValueTypes = _DataService.GetInfoValueTypes();
            ControlTypes = _DataService.GetInfoControlTypes();
            TextAlignmentTypes = _DataService.GetTextAlignmentTypes();
            ReportPriorityTypes = _DataService.GetReportPriorityTypes();
            SortValueTypes = _DataService.GetSortTypes();
            UsageCategories = _DataService.GetUsageCategories();
            ContentTypes = _DataService.GetContentTypes();
        }
        public ObservableCollection<TABLENAMELOOKUP> LookupTableList { get; set; }
        public void FillLookupTableList()
        {
            // Copies the data service's table names into a new observable collection, replacing
            // the previous one.
            LookupTableList = new ObservableCollection<TABLENAMELOOKUP>(_DataService.GetTableNameList());

        }
        public void Cleanup()
        {

        }
    }
}
