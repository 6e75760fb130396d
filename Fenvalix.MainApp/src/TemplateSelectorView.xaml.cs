/*
 * Code-behind for a modal dialog that lets the user pick a template from a tree bound to
 * TemplateSelectorViewModel. Once loaded, it expands the tree and moves to the view model's
 * StartingItem. OK, Return and double-click accept only when a template is selected or the OK
 * button is enabled, and a double-click at any other time toggles the current group's expansion.
 * The content and the window are scaled by the app zoom, and a flag keeps DialogResult from being
 * set twice.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using DevExpress.Xpf.Core;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for TemplateSelectorView.xaml
    /// </summary>
    public partial class TemplateSelectorView : ThemedWindow
    {
        private bool _closed;
        public TemplateSelectorView()
        {
            InitializeComponent();
            //Windows Key Processing
            PreviewKeyDown += CloseOnEscape;
            double _scale = ((App)Application.Current).ZoomScale;
            var cv = this.Content as FrameworkElement;
            cv.LayoutTransform = new ScaleTransform(_scale, _scale);
            Height *= _scale;
            Width *= _scale;
        }

        void CloseOnEscape(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                cancelBtn_Click(sender, e);
                e.Handled = true;
            }
            // Return is ignored while OK is disabled and, unlike Escape, is not marked as handled.
            if (e.Key == Key.Return && okBtn.IsEnabled)
            {
                okBtn_Click(sender, e);
            }
        }

        private void okBtn_Click(object sender, RoutedEventArgs e)
        {
            var selTemplate = this.templateGroups.SelectedItem;
            // Closes only when an item is selected, even when the call comes from the keyboard.
            if (selTemplate != null && !_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
        }

        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = false;
            }
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            PreviewKeyDown -= CloseOnEscape;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Queued at Input priority, which is below Loaded and Render, so it runs after pending
            // loading and rendering work, once the tree has rows to find.
            this.Dispatcher.InvokeAsync(() => WindowFullyLoaded(), DispatcherPriority.Input);
        }

        internal void WindowFullyLoaded()
        {
            // Expands every node first so that a starting template nested in a group has a row,
            // then scrolls to that row, makes it current and sets it as the view model's
            // selection, which enables OK for a non-group item.
            if (((TemplateSelectorViewModel)this.DataContext).StartingItem != null)
            {
                var currTemp = ((TemplateSelectorViewModel)this.DataContext).StartingItem;
                this.templateGroups.ExpandAllNodes();
                var rowND = this.templateGroups.FindRow(currTemp);
                this.templateGroups.ScrollIntoView(rowND);
                this.templateGroups.CurrentNode = this.templateGroups.GetNodeByRowHandle(rowND);
                ((TemplateSelectorViewModel)this.DataContext).SelectedTargetTemplate = currTemp;
            }
        }

        private void templateGroups_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // A double-click accepts while OK is enabled; otherwise it toggles the current node,
            // collapsing it if expanded and expanding it if not.
            if (okBtn.IsEnabled)
            {
                if (!_closed)
                {
                    _closed = true;
                    this.DialogResult = true;
                }
            }
            else if (templateGroups.CurrentNode != null)
            {
                if (templateGroups.CurrentNode.IsExpanded == true)
                    templateGroups.CurrentNode.CollapseAll();
                else
                    templateGroups.CurrentNode.ExpandAll();
            }
        }

        private void ExpandNodes_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            this.templateGroups.ExpandAllNodes();
        }

        private void CollapseNodes_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            this.templateGroups.CollapseAllNodes();
        }
    }
}
