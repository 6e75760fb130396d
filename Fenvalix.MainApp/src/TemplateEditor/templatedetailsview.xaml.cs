/*
 * Switches the template details area between a form designer and a grid of spreadsheet pages.
 * Navigation to this view and template status changes both arrive as Messenger messages and choose
 * which group is visible. The form view is created once, loaded at creation and reused after that.
 * The spreadsheet path asks the view model to rebuild its pages. Closing a dock item defers to the
 * view model, whose answer becomes the cancel flag.
 */
using System.Windows;
using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp.TemplateEditor;

public partial class TemplateDetailsView
{
    /// <summary>
    /// Created on first need and reused, so LoadData runs only once, with whichever cloning flag
    /// the first caller passed.
    /// </summary>
    TEInfoDescFormView _formDetailsView;

    public TemplateDetailsView()
    {
        InitializeComponent();

        Messenger.Default.Register<NavigateMessage>(this, (action) => ShowUserControl(action));
        Messenger.Default.Register<TemplateStatusChangeMessage>(this, ScreenUpdate);
    }

    void ShowUserControl(NavigateMessage nm)
    {
        if( nm.ViewType == typeof(TemplateDetailsView) )
        {
            TemplateDetailsViewModel vm = (TemplateDetailsViewModel)this.DataContext;
            // Visibility changes only when the template code is non-negative; the log line runs
            // for every navigation to this view type.
            if ( vm.CurrentTemplateCode >= 0)
                if (vm.CurrentTemplateFormat == ETemplateFormatType.Form)
                {
                    if( _formDetailsView == null)
                    {
                        _formDetailsView = new TEInfoDescFormView(ETemplateLevelType.Details);
                        _formDetailsView.LoadData(ETemplateLevelType.Details, false );
                    }
                    GridDetailsGroup.Visibility = Visibility.Hidden;
                    FormDetailsGroup.Visibility = Visibility.Visible;
                    FormDetailsPanel.Content = _formDetailsView;
                }
                else
                {
                    FormDetailsGroup.Visibility = Visibility.Hidden;
                    GridDetailsGroup.Visibility = Visibility.Visible;
                }
            LogUtil.Log("TemplateDetailsView has been initialized.", ELogPriority.Information, null);
        }
    }

    void ScreenUpdate( TemplateStatusChangeMessage msg )
    {
        switch( msg.TemplateFormatType )
        {
        case ETemplateFormatType.Form:
            if( _formDetailsView == null )
            {
                _formDetailsView = new TEInfoDescFormView( ETemplateLevelType.Details );
                _formDetailsView.LoadData( ETemplateLevelType.Details, msg.IsCloning );
            }
            GridDetailsGroup.Visibility = Visibility.Hidden;
            FormDetailsGroup.Visibility = Visibility.Visible;
            FormDetailsPanel.Content = _formDetailsView;
            break;

        // A spreadsheet rebuilds all pages each time. Format values not listed here leave both
        // groups as they were.
        case ETemplateFormatType.Spreadsheet:
            FormDetailsGroup.Visibility = Visibility.Hidden;
            GridDetailsGroup.Visibility = Visibility.Visible;
            ((TemplateDetailsViewModel)this.DataContext).InitializePages();
            break;
        }
    }

    private void DetailsDesignerManager_DockItemClosing(object sender, DevExpress.Xpf.Docking.Base.ItemCancelEventArgs e)
    {
        DocumentViewModel vm;
        vm = e.Item.DataContext as DocumentViewModel;
        // A true result from Closing cancels the close and keeps the page open.
        e.Cancel = ((TemplateDetailsViewModel)this.DataContext).Closing(vm);
    }
}
