/*
 * Shows the common-level template form. The view builds a TEInfoDescFormView for
 * ETemplateLevelType.Common, places it in DesignerFrame and loads its data without cloning. The
 * paired view model adds nothing to its base.
 */
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.MainApp.TemplateEditor;

/// <summary>
/// Interaction logic for TemplateCommonView.xaml
/// </summary>
/// 
public partial class TemplateCommonView : UserControl
{
    public TemplateCommonView()
    {
        InitializeComponent();
        var formCommon = new TEInfoDescFormView(ETemplateLevelType.Common);
        this.DesignerFrame.Content = formCommon;
        formCommon.LoadData(ETemplateLevelType.Common, false);
    }
}

#region class ViewModel

public class TemplateCommonViewModel : FenvalixPanelViewModel
{
    public TemplateCommonViewModel()
        : base()
    {
    }
}

#endregion class ViewModel
