using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Data;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Core;

namespace Fenvalix.MainApp
{
    // ==============================================
    /// <summary>
    /// class providing subscriber Notes/Memo editor window with an option for automatic closing
    /// </summary>
    public partial class MemoEditorView : ThemedWindow
    {
        private bool _closed;
        public Type ContextType { get; set; }
        /// <summary>
        /// Binds the text box to the property named by pathname on hostContext, so edits go
        /// straight to that property as the user types.
        /// </summary>
        public MemoEditorView(object hostContext, string pathname, Type contextType, Rect target)
        {
            InitializeComponent();
            this.DataContext = hostContext;
            var inputNode = new Binding(pathname);
            inputNode.Source = hostContext;
            inputNode.Mode = BindingMode.TwoWay;
            inputNode.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged;
            BindingOperations.SetBinding(textBox1, BaseEdit.EditValueProperty, inputNode);
            ContextType = contextType;

            double _zoomScale = ((MainApp.App)Application.Current).ZoomScale;
            (Content as FrameworkElement).LayoutTransform = new ScaleTransform(_zoomScale, _zoomScale);
            this.Height *= _zoomScale;
            this.Width *= _zoomScale;

            // The target rectangle overrides the zoomed size set just above and fixes the window's
            // position.
            this.Top = target.Y;
            this.Left = target.X;
            this.Height = target.Height;
            this.Width = target.Width;
        }

        /// <summary>
        /// The receiver of EditMemoActionMessage for a panel showing a tree of rows: when tree holds
        /// the message's row (the other panels' and the other editor's rows are not in it), opens
        /// the editor over view on that row's property the message names.
        /// </summary>
        public static void OpenOver(FrameworkElement view, DevExpress.Xpf.Grid.TreeListView tree, EditMemoActionMessage msg)
        {
            if (tree.GetNodeByContent(msg.ReturnElement) == null)
                return;
            Point at = view.PointToScreen(new Point());
            new MemoEditorView(msg.ReturnElement, msg.PathName, msg.ReturnElement.GetType(), new Rect(at.X, at.Y, view.ActualWidth, view.ActualHeight)) { Owner = Window.GetWindow(view) }.ShowDialog();
        }

        private void BtnClose_Click(object sender, RoutedEventArgs e)
        {
            // DialogResult is set only once; setting it closes a modal window, and Hide covers
            // every later call.
            if (!_closed)
            {
                _closed = true;
                this.DialogResult = true;
            }
            this.Hide();
        }

        private void BtnClose_Loaded(object sender, RoutedEventArgs e)
        {
            textBox1.Focus();
        }
    }

}
