/*
 * Supplies the template tree for the selector dialog and tracks the choice. SetupTemplateSelection
 * copies the navigation items without the all-documents entry and clears the selection; given a
 * starting code, it also finds the matching template for the view to preselect. The
 * SelectedTargetTemplate setter keeps IsOKEnabled true only while a non-group item is selected.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.DataService;

namespace Fenvalix.MainApp
{
    public class TemplateSelectorViewModel : FenvalixPanelViewModel
    {
        #region variables definitions ...

        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;


        #endregion

        #region Public Properties ...

        /// <summary>
        /// A plain property with no change notification; the view reads it once after loading.
        /// </summary>
        public NavTreeModel StartingItem { get; set; }

        private NavTreeModel _SelectedTargetTemplate;

        private List<NavTreeModel> _ViewNavigation;
        public List<NavTreeModel> ViewNavigation
        {
            get { return _ViewNavigation; }
            set
            {
                _ViewNavigation = value;
                RaisePropertyChanged("ViewNavigation");
            }
        }

        public NavTreeModel SelectedTargetTemplate
        {
            get { return _SelectedTargetTemplate; }
            set
            {
                _SelectedTargetTemplate = value;
                if (_SelectedTargetTemplate != null)
                {
                    IsOKEnabled = (_SelectedTargetTemplate.IsGroupItem == false);
                }
                else
                {
                    IsOKEnabled = false;
                }
                RaisePropertyChanged("SelectedTargetTemplate");
            }
        }

        private bool _IsOKEnabled;
        public bool IsOKEnabled
        {
            get { return _IsOKEnabled; }
            set
            {
                _IsOKEnabled = value;
                RaisePropertyChanged("IsOKEnabled");
            }
        }

        #endregion

        #region create / destroy ...

        public TemplateSelectorViewModel(IDataService dataService, IFenvalixDialogService dialogService)
        {
            _DataService = dataService;
            _DialogService = dialogService;

        }

        #endregion

        #region public methods ...

        public void SetupTemplateSelection(ObservableCollection<NavTreeModel> viewNavigation, long? startingTemplateCode = default)
        {
            // Only top-level items are filtered, so an ALL_DOCUMENTS entry inside a group stays in
            // the list. The result is a new list holding the same item objects.
            var tempVN = viewNavigation.Where(t => t.ItemID != Constants.ALL_DOCUMENTS).ToList();
            ViewNavigation = tempVN.Select(x => x).ToList();
            SelectedTargetTemplate = null;
            StartingItem = null;

            if (startingTemplateCode != null)
            {
                // Assigned after ViewNavigation because the search walks that list.
                StartingItem = FindDocID(_ViewNavigation, (long) startingTemplateCode);
            }
        }
        #endregion

        #region private methods ...

        /// <summary>
        /// Depth-first search that returns the first non-group item with the given ItemID, or null
        /// if there is none. Group items are never matched themselves; for example, code 42 inside
        /// group A is found by recursing into A's SubGroups.
        /// </summary>
        private NavTreeModel FindDocID(IList<NavTreeModel> group, long ID)
        {
            foreach (var item in group)
            {
                if (item.IsGroupItem)
                {
                    var I = FindDocID(item.SubGroups, ID);
                    if( I != null)
                        return I;
                }
                else
                {
                    if (item.ItemID == ID)
                        return item;
                }
            }
            return null;
        }

        #endregion
    }
}
