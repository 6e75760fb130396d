/*
 * View model for the info class side panel. It holds a tree of information types, a list of C3
 * fields and four commands that ask the form grid to add or change a field. Other views feed it
 * through the messenger: page and field selection messages record the current page index, format
 * type and field model. These messages, user messages and every selection change re-evaluate the
 * commands. Executing a command sends one GridFieldSetModMessage built from that recorded state
 * and the current selection. GetData rebuilds the tree from the data service's flat list and
 * republishes its top-level items as NavItemsCollection.
 */
using System.Collections.ObjectModel;
using DevExpress.Xpf.Grid;
using DevExpress.Mvvm;
using CommonServiceLocator;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp.TemplateEditor
   {
      /// <summary>
      /// View model of the information class side panel
      /// </summary>
      public class InfoClassSideViewModel : FenvalixPanelViewModel
         {
         #region Fields and Properties
            /// <summary>
            /// The Assign commands change the selected grid field and the NewField commands add a
            /// new one. Within each pair, one command sends an info type and the other sends a C3
            /// field.
            /// </summary>
            public DelegateCommand AssignC3Field { get; set; }
            public DelegateCommand AssignInfoType { get; set; }
            public DelegateCommand NewFieldWithInfoType { get; set; }
            public DelegateCommand NewFieldWithC3Field { get; set; }

            private readonly IDataService _DataService;
            private readonly IFenvalixDialogService _DialogService;

            public ObservableCollection<NavTreeViewModel> NavItemsCollection { get; set; }
            public ObservableCollection<IndexedNameListItem> C3Fields { get; set; }

            private NavTreeViewModel _selectedInfoTypeItem;
            private INFORMATIONTYPEVM _informationType;
            private IndexedNameListItem _selectedC3Field = null;

            //Grid View Related Information
            private int _CurrentGridPageIndex;
            /// <summary>
            /// Page messages and field messages both overwrite this, so it reflects whichever
            /// arrived last.
            /// </summary>
            private ETemplateFormatType _CurrentFormatType;
            /// <summary>
            /// Set only from field selection messages; both Assign commands stay disabled while it
            /// is null.
            /// </summary>
            private FieldModelVM _CurrentFieldModel;

            public INFORMATIONTYPEVM InformationType
               {
               get { return _informationType; }
               private set
                  {
                  _informationType = value;
                  RaisePropertyChanged("InformationType");
                  }
               }

            public object SelectedInfoTypeItem
               {
               get { return _selectedInfoTypeItem; }
               set
                  {
                  // Typed as object for binding. A null value is ignored, so the last selection
                  // survives when the tree reports no selection. Commands are re-evaluated for any
                  // non-null value, even one that was not stored.
                  if (value != null)
                     {
                     // Only values whose exact runtime type is NavTreeViewModel are stored. The
                     // change check compares references, so reselecting the same instance raises
                     // no notification.
                     if ((value.GetType() == typeof(NavTreeViewModel)) && (_selectedInfoTypeItem != (NavTreeViewModel)value))
                        {
                        _selectedInfoTypeItem = (NavTreeViewModel)value;
                        RaisePropertyChanged("SelectedInfoTypeItem");
                        }

                     InvalidateCommands();
                     }
                  }
               }

            public object SelectedC3Field
               {
               get { return _selectedC3Field; }
               set
                  {
                  if (value != null)
                     {
                     // Same rules as the info type selection: null is ignored, and only a value of
                     // exact type IndexedNameListItem is stored through SetValue.
                     if (value.GetType() == typeof(IndexedNameListItem))
                        {
                        SetValue(ref _selectedC3Field, (IndexedNameListItem)value, "SelectedC3Field");
                        }
                     InvalidateCommands();
                     }
                  }
               }

         #endregion  //Fields and Properties
         #region Constructor

            public InfoClassSideViewModel(IDataService dataService, IFenvalixDialogService dialogService)
               {
               _DataService = dataService;
               _DialogService = dialogService;
                
               //Create an Instance of NavTreeItems (this instance will be shared among the dataview control
               RefreshData();

               //Gets the C3Fields
               C3Fields = _DataService.C3FieldList();

               // Page 0 is used until a PageSelectionMessage reports another page.
               _CurrentGridPageIndex = 0;

               // The third argument false turns off CommandManager requery in the DevExpress
               // DelegateCommand. The enabled state therefore changes only when InvalidateCommands
               // raises CanExecuteChanged.
               AssignC3Field = new DelegateCommand(ExecuteAssignC3Field, CanExecuteAssignC3Field, false);
               AssignInfoType = new DelegateCommand(ExecuteAssignInfoType, CanExecuteAssignInfoType, false);
               NewFieldWithInfoType = new DelegateCommand(ExecuteNewFieldWithInfoType, CanExecuteNewFieldWithInfoType, false);
               NewFieldWithC3Field = new DelegateCommand(ExecuteNewFieldWithC3Field, CanExecuteNewFieldWithC3Field, false);

               // The handlers call InvalidateCommands, which uses all four commands, so
               // registration comes after the commands are created.
               Messenger.Default.Register<UserMessage>(this, FieldModelSelected);
               Messenger.Default.Register<PageSelectionMessage>(this, PageSelected);
               Messenger.Default.Register<FieldSelectionMessage>(this, FieldSelected);

               }

            #endregion //ContructorRegion
         #region Event handlers

            private void FieldSelected(FieldSelectionMessage message) {
                _CurrentFieldModel = message.FieldModel;
                _CurrentFormatType = message.FormatType;
                InvalidateCommands();
            }

            private void PageSelected(PageSelectionMessage message)
            {
                _CurrentGridPageIndex = message.CurrentPage;
                _CurrentFormatType = message.FormatType;
                InvalidateCommands();
            }

            private void FieldModelSelected(UserMessage obj)
            {
                InvalidateCommands();
            }

            /// <summary>
            /// All four commands are re-queried together because each piece of state they read can
            /// enable or disable more than one of them.
            /// </summary>
            private void InvalidateCommands()
            {
                AssignInfoType.RaiseCanExecuteChanged();
                AssignC3Field.RaiseCanExecuteChanged();
                NewFieldWithInfoType.RaiseCanExecuteChanged();
                NewFieldWithC3Field.RaiseCanExecuteChanged();
            }

            #endregion //Event handlers
         #region Command Handling

            private bool CanExecuteNewFieldWithC3Field()
            {
                // Adding a new field needs only a selected C3 field, not a selected grid field.
                if (_selectedC3Field != null)
                {
                    return true;
                }

                return false;
            }

            private void ExecuteNewFieldWithC3Field()
            {
                if (_selectedC3Field != null)
                {
                    // Marks the request as an addition carrying only the C3 field, together with
                    // the page and format type last reported through the messenger.
                    GridFieldSetModMessage msg = new GridFieldSetModMessage()
                    {
                        PageNo = _CurrentGridPageIndex,
                        AddasNew = true,
                        InfoTypeInfo = null,
                        C3FieldInfo = _selectedC3Field,
                        FormatType = _CurrentFormatType
                    };

                    Messenger.Default.Send<GridFieldSetModMessage>(msg);
                }
            }

            private bool CanExecuteNewFieldWithInfoType()
            {
                // Group items are excluded, so only a non-group information type can be added as a
                // field.
                if(_selectedInfoTypeItem != null && !_selectedInfoTypeItem.IsGroupItem)
                {
                    return true;
                }
                return false;
            }

            private void ExecuteNewFieldWithInfoType()
            {
                // Only null is checked here; the group-item rule is applied through CanExecute.
                if(_selectedInfoTypeItem != null)
                {
                    GridFieldSetModMessage msg = new GridFieldSetModMessage()
                    {
                        PageNo = _CurrentGridPageIndex,
                        AddasNew = true,
                        InfoTypeInfo = _selectedInfoTypeItem,
                        C3FieldInfo = null,
                        FormatType = _CurrentFormatType
                    };

                    Messenger.Default.Send<GridFieldSetModMessage>(msg);
                }
            }

            #region Assigning InfoType and C3Field
            private bool CanExecuteAssignInfoType()
               {
                    // Assigning needs both a selected grid field and a non-group information type.
                    if(_CurrentFieldModel != null && _CurrentFieldModel != null &&
                        _selectedInfoTypeItem != null && !_selectedInfoTypeItem.IsGroupItem)
                    { 
                    return true;
                    }

                return false;
               }

            private void ExecuteAssignInfoType()
            {
                  //Get the current form view
                  if(_selectedInfoTypeItem != null)
                    {
                    // AddasNew false makes this a change to the current field rather than an
                    // addition, and only InfoTypeInfo is filled.
                    GridFieldSetModMessage msg = new GridFieldSetModMessage()
                    {
                        PageNo = _CurrentGridPageIndex,
                        AddasNew = false,
                        InfoTypeInfo = _selectedInfoTypeItem,
                        C3FieldInfo = null,
                        FormatType = _CurrentFormatType
                    };

                        Messenger.Default.Send<GridFieldSetModMessage>(msg);
                    }
            }
            #endregion

            #region Assigning C3Field
            private bool CanExecuteAssignC3Field()
               {
                  // Same rule as adding a C3 field, plus a selected grid field to assign it to.
                  if((_selectedC3Field != null && _CurrentFieldModel != null))
                     {
                        return true;
                    }

               return false;
               }

            private void ExecuteAssignC3Field()
               {
                  //Get the current form view
                  if(_selectedC3Field != null)
                    {
                    GridFieldSetModMessage msg = new GridFieldSetModMessage()
                    {
                        PageNo = _CurrentGridPageIndex,
                        AddasNew = false,
                        InfoTypeInfo = null,
                        C3FieldInfo = _selectedC3Field,
                        FormatType = _CurrentFormatType
                    };

                    Messenger.Default.Send<GridFieldSetModMessage>(msg);
                    }
               }
            #endregion

            #endregion //CommandHandling

         //Helper methods
         #region Helpers


            private bool TestItemForMatch(NavTreeModel item, long ID, ref NavTreeModel itemModel)
            {
            // Depth-first search: the item itself is tested before its subgroups, which are
            // searched in list order, so the first match in that order wins. For example,
            // searching for 7 under A(1) with subgroups B(7) and C(7) returns B.
            if(item.ItemID == ID)
            {
                itemModel = item;
                return true;
            }

            NavTreeModel foundMatch = null;
            foreach (NavTreeModel matchItem in item.SubGroups)
                {
                if(TestItemForMatch(matchItem, ID, ref foundMatch))
                    {
                    itemModel = foundMatch;
                    return true;
                    }
                }

            // On a miss the ref result is reset to null, so the caller never keeps a stale value.
            itemModel = null;
            return false;
            }

            protected NavTreeModel FindItemByID(long itemID)
            {
            // IDs of zero or less are never searched and go straight to the empty result. The root
            // itself is not tested, only the items below it.
            if(itemID > 0)
            {
                foreach (NavTreeModel child in _RootInfoClassNavTree.SubGroups)
                {
                    NavTreeModel nextMatch = null;
                    if (TestItemForMatch(child, itemID,ref nextMatch))
                        {
                        return nextMatch;
                        }
                }
            }

            // A miss returns a fresh empty model instead of null. GetData reads its ItemID and
            // treats zero or less as not found.
            return new NavTreeModel();
            }

            public override void GetData()
               {
               // Nothing is rebuilt while the database is not ready, so the previous tree and
               // collection stay in place.
               if (_DataService.FenvalixDBReady())
               {
                   // The root is a new placeholder on each call, so repeated calls replace the
                   // tree instead of appending to it.
                   _RootInfoClassNavTree = new NavTreeModel();
                   
                   //Get the flat list for the Navigation Items method can be used at initial level or if the list of forms changed
                   var odsInfoClassNavTree = _DataService.GetInfoClassNavTreeItems(true);

                   // Items are placed in one pass over the flat list, so a parent must come before
                   // its children. A non-group item whose parent is not yet in the tree is
                   // dropped, while a group in that position lands under the root.
                   foreach (var item in odsInfoClassNavTree)
                   {
                       // A group item goes straight under the root unless its parent is already
                       // in the tree; nested groups reach the branch below that tests IsGroupItem.
                       if(item.IsGroupItem && FindItemByID(item.ParentItemID).ItemID <= 0)
                       {
                           //the root info item should be less than the max group level
                           item.Level = item.Level - 1;
                           _RootInfoClassNavTree.SubGroups.Add(item);
                       }
                       else
                       {
                           var parentItem = FindItemByID(item.ParentItemID);
                           if(parentItem.ItemID > 0)
                           {
                               if(item.IsGroupItem)
                               {
                                   // A nested group copies its parent's level, which for a
                                   // top-level group is already one less than its loaded value.
                                   item.Level = parentItem.Level;
                                   parentItem.SubGroups.Add(item);
                               }
                               else
                               {
                                   // Non-group items get level -1. They are placed by SortOrder
                                   // among all the parent's children, groups included.
                                   item.Level = -1;
                                   int insertIndex = 0;
                                   if(parentItem.SubGroups.Count > 0)
                                   { 
                                       // Scans from the end for the last child whose SortOrder is
                                       // less than or equal to the item's, and inserts after it;
                                       // if none qualifies, the item goes first. Example: with
                                       // children ordered 1, 3, 5 and a new item of 4, index 3
                                       // compares against 5 and fails, then index 2 compares
                                       // against 3 and succeeds, so the item is inserted at 2.
                                       // Equal orders go after the existing ones.
                                       for(int sortIndex = parentItem.SubGroups.Count; sortIndex > 0; sortIndex--)
                                       {
                                           if(item.SortOrder >= parentItem.SubGroups[sortIndex -1].SortOrder)
                                           {
                                               insertIndex = sortIndex;
                                               break;
                                           }
                                       }
                                   }
                                   parentItem.SubGroups.Insert(insertIndex, item);
                               }
                           }
                       }
                   }

                   // The root's subgroups become the listed top-level items; the placeholder root
                   // itself is never shown.
                   _RootViewModel = new NavTreeViewModel(_RootInfoClassNavTree);

                    // A new collection replaces the old one and a change notification is raised
                    // once it is filled, so a bound grid picks up the new instance.
                    NavItemsCollection = new ObservableCollection<NavTreeViewModel>();
                    foreach (var item in _RootViewModel.SubGroups)
                    {
                        NavItemsCollection.Add(item);
                    }
                    RaisePropertyChanged("NavItemsCollection");
                }
               }

            #endregion

         /// <summary>
         /// Assigned only in GetData. FindItemByID reads it, so GetData must have built it before
         /// any lookup with a positive ID.
         /// </summary>
         private NavTreeModel _RootInfoClassNavTree;
         private NavTreeViewModel _RootViewModel;
         }

   }
