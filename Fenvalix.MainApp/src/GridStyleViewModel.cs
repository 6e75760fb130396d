/*
 * Builds one page view for each banded page header of the current template, keyed by that page's
 * label. Before building, it cleans up and unregisters every page view model the IoC container has
 * already created. Labels come from the data service's current template and are copied by index
 * into the pages of the current details layout, so the two collections must line up. Any exception
 * is logged and shown in a dialog, and the pages built before the failure are still returned.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using DevExpress.Xpf.Grid;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.MainApp
{
    public class GridStyleViewModel : FenvalixPanelViewModel
    {
        
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        
        private Guid _GridStyleVMGuid;
        ///<summary>
        /// The active (selected) field page view model.
        ///</summary>
        public GridStylePageViewModel ActivePageViewModel { get; set; }
        /// <summary>
        /// Resolved through the data service on every access, so it always reflects whichever
        /// template is current.
        /// </summary>
        public ChangeTrackingCollection<GridBandedPageVM> PageHeaders

        { get => _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages; }
        public GridStyleViewModel(IDataService dataService,  IFenvalixDialogService dialogService)
        {
            this._DataService = dataService;
            this._DialogService = dialogService;
            _GridStyleVMGuid = Guid.NewGuid();
            LogUtil.Log(String.Format("GridStyleVM {0} constructed.", _GridStyleVMGuid.ToString()), ELogPriority.Information, null);
                                                
            this.ActivePageViewModel = null;
            RefreshData();
        }
        public Dictionary<String, object> GetTemplatePages()
        {
            Dictionary<String, object> pages = new Dictionary<String, object>();
            try
            {
                FieldPagesSetModelVM template = _DataService.GetCurrentDetailsLayout();

                GridStylePageView pageView;
                // Destroy all viewmodels created by the previous view.
                List<GridStylePageViewModel> vms = SimpleIoc.Default.GetAllCreatedInstances<GridStylePageViewModel>(). ToList();
                // The list is a snapshot taken by ToList, so unregistering an instance does not
                // shift the entries still to be visited.
                for (int i = vms.Count - 1; i >= 0; i--)
                {
                    vms[i].Cleanup();
                    SimpleIoc.Default.Unregister<GridStylePageViewModel>(vms[i]);
                }
                for (int i = 0; i < this.PageHeaders.Count; i++)
                {
                    if (String.IsNullOrEmpty(PageHeaders[i].PageLabel))
                    {
                        // Blank labels get a 1-based default, so the header at index 2 becomes
                        // Page3, which also keeps the dictionary key non-empty.
                        PageHeaders[i].PageLabel = "Page" + (i + 1).ToString();
                    }
                    pageView = new GridStylePageView(i);
                    // Add throws on a duplicate label, and the catch below then ends the loop with
                    // only the earlier pages added.
                    pages.Add(PageHeaders[i].PageLabel, pageView);
                    // The details layout needs at least as many pages as there are headers,
                    // otherwise this index throws into the catch.
                    template.Pages[i].PageLabel = PageHeaders[i].PageLabel;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _DialogService.ShowExceptionMessage("An error occured while getting the template format data.", 
                    "Contact Fenvalix support.", ex.Message, true, null);
            }
            return pages;
        }
        #region Cleanup
        /// <summary>
        /// Drops only the active page reference and leaves the registered page view models in
        /// place.
        /// </summary>
        public void Cleanup()
        {
            this.ActivePageViewModel = null;
        }
        #endregion Cleanup
    }    
}
