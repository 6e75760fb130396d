/*
 * Hosts the research import wizard in a zoom-scaled themed window whose DataContext must be a
 * DataTransferMgrViewModel. The constructor gives that view model the window's typeface, font size
 * and DPI scale, then logs the start. Wizard events record finish or cancel in FinishOK, and
 * pressing Next on page 2 refreshes the source research list.
 */
using System.Windows;
using System.Windows.Media;
using Fenvalix.Common;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp;

/// <summary>
/// Interaction logic for ResearchImportWizardView.xaml
/// </summary>
public partial class ResearchImportWizardView : ThemedWindow
{
    /// <summary>
    /// True only after the Finish event. The Cancel event sets it back to false, so callers can
    /// read it once the window closes.
    /// </summary>
    public bool FinishOK { get; set; } = false;

    public ResearchImportWizardView()
    {
        InitializeComponent();

        var zoomScale = ((App)App.Current).ZoomScale;

        (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);

        this.Height = this.Height * zoomScale;
        this.Width = this.Width * zoomScale;

        // Retrieve the font information from the Window's DependencyProperty properties
        Typeface typeface = new Typeface(FontFamily, FontStyle, FontWeight, FontStretch);
        ((DataTransferMgrViewModel)DataContext).Typeface = typeface;
        ((DataTransferMgrViewModel)DataContext).TypeFontSize = FontSize; // Window's FontSize
        ((DataTransferMgrViewModel)DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip; // Screen resolution

        LogUtil.Log("Research Import Wizard View Initiated.", ELogPriority.Information);

    }

    private void researchImportWizardCtrl_Next(object sender, System.ComponentModel.CancelEventArgs e)
    {
        // The null check keeps PageNo from being read when no page is selected.
        if (researchImportWizardCtrl.SelectedItem != null &&
            ((ResearchImportPageModel)researchImportWizardCtrl.SelectedItem).PageNo == 2)
            ((DataTransferMgrViewModel)DataContext).UpdateSourceResearchList();
    }

    private void researchImportWizardCtrl_Cancel(object sender, System.ComponentModel.CancelEventArgs e)
    {
        FinishOK = false;
    }

    private void researchImportWizardCtrl_Finish(object sender, System.ComponentModel.CancelEventArgs e)
    {
        FinishOK = true;
    }
}
