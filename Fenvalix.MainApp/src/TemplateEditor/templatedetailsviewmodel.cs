/*
 * Manages the grid pages of the current template's details section. Template data is read live
 * through IDataService on each property access. InitializePages builds one TEInfoDescGridPageView
 * per banded page and wraps each in a DocumentViewModel for Panels. It must run before pages are
 * added or closed, since it creates Panels and PageItems. Adding a page asks the data service
 * first and then appends a view. Closing asks for confirmation, renumbers the remaining pages and
 * deletes the page in the data service.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;

using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp.TemplateEditor;

/// <summary>
/// Keeps PageItems and Panels in step, one panel per grid page in the same order, and documentCount
/// equal to the current number of pages.
/// </summary>
public class TemplateDetailsViewModel : FenvalixPanelViewModel
{
    readonly IDataService _DataService;
    readonly IFenvalixDialogService _DialogService;
    ObservableCollection<TEInfoDescGridPageView> _pageItems;
    /// <summary>
    /// Number of pages shown; also the zero-based index given to the next added page.
    /// </summary>
    private int documentCount;

    public long CurrentTemplateCode
    {
        get { return _DataService.CurrentTemplateCode(); }
    }

    public string CurrentTemplateTitle
    {
        get { return _DataService.GetCurrentTemplate().TITLE;}
    }

    public ETemplateFormatType CurrentTemplateFormat
    {
        get { return _DataService.CurrentTemplateFormat(); }
    }

    /// <summary>
    /// Test to see if the current template has been changed
    /// </summary>
    public bool CurrentTemplateIsChanged
    {
        get { return _DataService.CurrentTemplateIsChanged(); }
    }

    public ChangeTrackingCollection<GridBandedPageVM> BandedPages
    {
        get { return _DataService.GetCurrentTemplate().BANDHEADERS.BandedPages;}
    }

    public ObservableCollection<TEInfoDescGridPageView> PageItems
    {
        get { return _pageItems; }
        set
        {
            _pageItems = value;
            RaisePropertyChanged("PageItems");
        }
    }

    public ObservableCollection<DocumentViewModel> Panels
    {
        get { return GetProperty(() => Panels); }
        private set { SetProperty(() => Panels, value); }
    }

    public DelegateCommand AddNewPageCommand { get; set; }

    public TemplateDetailsViewModel(IDataService dataService, IFenvalixDialogService dialogService)
        : base()
    {
        _DataService = dataService;
        _DialogService = dialogService;

        AddNewPageCommand =
            new DelegateCommand(ExecuteAddNewPage, CanAddNewPage);

        // Loads the layouts of whichever template is current when the view model is constructed.
        _DataService.AddCurrentLayouts(_DataService.CurrentTemplateCode());
    }

    private enum DesignerTypes
    {
        Form = 0,
        Grid = 1
    }

    /// <summary>
    /// Returns the cancel flag for the dock close: true keeps the page, false lets it close.
    /// </summary>
    public bool Closing(DocumentViewModel viewModel)
    {
        if ( _DialogService.ShowYesNoMessage("Are you sure you want to delete this page?", 
            "Deleting Template Page") )
        {
            TEInfoDescGridPageView vm = (TEInfoDescGridPageView)viewModel.Content;
            // Page 0 can never be deleted; returning true keeps it open even after the user said
            // yes.
            if( vm.PageNumber == 0 )
            {
                return true;
            }
            PageItems.Remove(vm);
            // Remaining pages are renumbered from zero; for pages 0, 1 and 2 with 1 deleted, the
            // old page 2 becomes 1. The removed view keeps its old number, and that original index
            // is what DeletePage receives.
            for( int i = 0; i < PageItems.Count; i++ )
                PageItems[i].PageNumber = i;
            Panels.Remove(viewModel);
            documentCount--;
            _DataService.DeletePage(vm.PageNumber);

            return false;
        }
        // Answering no also keeps the page.
        return true;
    }

    private bool CanAddNewPage()
    {
        return true;
    }

    private void ExecuteAddNewPage()
    {
        int result;
        // The page is added in the data service before the view is built, at index documentCount.
        _DataService.AddNewDetailsPage(documentCount, out result);

        TEInfoDescGridPageView view = new TEInfoDescGridPageView( documentCount );
        // Labels are one-based: with three pages, documentCount is 3, the new view gets page
        // number 3 and the label "Page 4".
        view.PageLabel = "Page " + (documentCount + 1).ToString();
        PageItems.Add(view);
        // Inserting at Panels.Count appends, keeping Panels in the same order as PageItems.
        Panels.Insert( Panels.Count, new DocumentViewModel()
            {
                DisplayName = view.PageLabel,
                Content = view,
            });
        documentCount++;
    }

    public void InitializePages()
    {
        // Panels is replaced on every call, so for a non-spreadsheet template it stays empty and
        // documentCount stays 0.
        documentCount = 0;
        Panels = new ObservableCollection<DocumentViewModel>();
        if (this._DataService.CurrentTemplateFormat() == ETemplateFormatType.Spreadsheet)
        {
            if (PageItems != null)
            {
                // Old views are cleaned up before the list is cleared, so nothing from the
                // previous set stays registered.
                foreach (TEInfoDescGridPageView view in PageItems)
                {
                    view.Cleanup();
                }
                PageItems.Clear();
            }

            PageItems = this.GetTemplatePages();
            foreach (TEInfoDescGridPageView itemView in PageItems)
            {
                Panels.Add(new DocumentViewModel()
                {
                    DisplayName = itemView.PageLabel,
                    Content = itemView
                });

                // Each view records its position in display order, from 0 upward.
                itemView.PageVisPosition = documentCount;
                documentCount++;
            }
            RaisePropertiesChanged("Panels");
        }
        RaisePropertiesChanged ("CurrentTemplateTitle");
    }

    /// <summary>
    /// Any exception is logged and shown in a dialog, and the views built so far are returned,
    /// which may be none.
    /// </summary>
    public ObservableCollection<TEInfoDescGridPageView> GetTemplatePages()
    {
        List<TEInfoDescGridPageView> viewList = new();
        try
        {
            var fieldSetModelVM = this._DataService.GetCurrentDetailsLayout();

            TEInfoDescGridPageView view;
            // ToList takes a copy, so unregistering inside the loop does not change the list being
            // walked.
            List<TEInfoDescGridPageViewModel> list = SimpleIoc.Default.GetAllCreatedInstances<TEInfoDescGridPageViewModel>().ToList();

            for (int i = list.Count - 1; i >= 0; i--)
            {
                SimpleIoc.Default.Unregister(list[i]);
            }

            TEMPLATEVM template = this._DataService.GetCurrentTemplate();

            int numberOfPages = 0;
            // The page count is zero when the template, its band headers or their page list is
            // null.
            if (template != null && template.BANDHEADERS != null && template.BANDHEADERS.BandedPages != null)
            {
                numberOfPages = template.BANDHEADERS.BandedPages.Count;
            }

            for (int i = 0; i < numberOfPages; i++)
            {
                view = new TEInfoDescGridPageView( i );
                viewList.Add( view );
                // The layout's Pages needs at least as many entries as there are banded pages; a
                // shorter list throws, and the catch below returns the views built up to that
                // point.
                fieldSetModelVM.Pages[i].PageLabel =
                    this._DataService.GetCurrentTemplate().BANDHEADERS.BandedPages[i].PageLabel;
            }
        }
        catch (Exception ex)
        {
            LogUtil.LogException(ex);
            _DialogService.ShowExceptionMessage(
                "An error occured while getting the template format data.", 
                "Contact Fenvalix support.", ex.Message, true, null);
        }

        return new ObservableCollection<TEInfoDescGridPageView>(viewList);
    }
}
