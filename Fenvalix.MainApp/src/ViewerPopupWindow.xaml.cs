/*
 * A zoom-scaled window that hosts a MediaViewerView inside ViewerHostGrid and lets the caller take
 * that control back. The hosting constructor chains to the parameterless one, so scaling is
 * applied before the control is added.
 */
using System;
using System.Collections.Generic;
using DevExpress.Xpf.Core;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public partial class ViewerPopupWindow : ThemedWindow
    {
        #region Constructor(s)
        public ViewerPopupWindow()
        {
            InitializeComponent();
            var zoomScale = ((App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            Height *= zoomScale;
            Width *= zoomScale;
        }

        public ViewerPopupWindow(MediaViewerView viewControl):this()
        {
            LogUtil.Log($"ViewerPopupWindow   Adding viewercontrol to popup");
            ViewerHostGrid.Children.Add(viewControl);
        }

        public void ReleaseControl(MediaViewerView viewControl)
        {
            // Removing the control only when it is present makes a repeated release do nothing.
            // DBUtils.DoEvents runs only after an actual removal.
            if (ViewerHostGrid.Children.Contains(viewControl))
            {
                LogUtil.Log($"ViewerPopupWindow   Remove viewercontrol from popup");
                ViewerHostGrid.Children.Remove(viewControl);
                DBUtils.DoEvents();
            }
        }
        #endregion Constructor(s)
    }
}
