/*
 * Hosts the template editor as a user control. Each construction is logged with a fresh GUID
 * before the XAML loads, so separate instances can be told apart in the log.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using DevExpress.Mvvm;

using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.MainApp;

namespace Fenvalix.MainApp.TemplateEditor;
/// <summary>
/// Interaction logic for TemplateEditView.xaml
/// </summary>
///
#region partial class TemplateEditView

public partial class TemplateEditView : UserControl
{
    public TemplateEditView()
    {
        LogUtil.Log( "Constructing a Template Edit View......   " + Guid.NewGuid().ToString(), ELogPriority.Information, null );
        InitializeComponent();
    }
}

#endregion partial class TemplateEditView
