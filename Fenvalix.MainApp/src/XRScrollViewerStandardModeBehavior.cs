/*
 * Interactivity behavior that switches an `XRScrollViewer` to standard scroll bars by setting its
 * `ScrollBarExtensions` mode to `Standard` when the behavior is attached.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Mvvm.UI.Interactivity;
using DevExpress.Xpf.Reports.UserDesigner.Native;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    public class XRScrollViewerStandardModeBehavior : Behavior<XRScrollViewer>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            base.AssociatedObject.SetValue(ScrollBarExtensions.ScrollBarModeProperty, ScrollBarMode.Standard);
        }
    }

}
