/*
 * A themed modal dialog that asks how far a source change should reach. The constructor lists the
 * affected documents, scales the window by the global zoom and relabels the current-document
 * button to suit the editor context. Each button sets DialogResult and selectedResult before
 * closing, so the caller reads selectedResult after ShowDialog returns.
 */
using DevExpress.Xpf.Core;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using Fenvalix.Common;

namespace Fenvalix.Common
{
    /// <summary>
    /// Interaction logic for SourceChangeDialog.xaml
    /// </summary>
    public partial class SourceChangeDialog : ThemedWindow
    {
        public SourceChangeDialog(List<DocListItemModel> docList, EEditorContext editorContext)
        {
            InitializeComponent();

            lvDocs.ItemsSource = docList;

            #region Font scaling
            double zoomScale = FenvalixGlobal.ZoomScale;
            (this.Content as FrameworkElement).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
            this.Height *= zoomScale; this.Width *= zoomScale;
            #endregion

            // The Document context offers the current document only, while Source and Task both
            // offer a copy; either way the button yields Current_Doc. Any other context keeps the
            // button's starting text.
            switch (editorContext)
            {
                case EEditorContext.Document:
                    this.currentButtonTextBlock.Text = "Only apply to current document";
                    break;
                case EEditorContext.Source:
                    this.currentButtonTextBlock.Text = "Create new source (copy)";
                    break;
                case EEditorContext.Task:
                    this.currentButtonTextBlock.Text = "Create new source (copy)";
                    break;
            }
        }

        /// <summary>
        /// If the window closes without a button press, this keeps its default enum value, so check
        /// DialogResult first.
        /// </summary>
        public EApplySourceChange selectedResult { get; set; }

        private void AllButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true; selectedResult = EApplySourceChange.All;
            this.Close();
        }

        private void CurrentButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true; selectedResult = EApplySourceChange.Current_Doc;
            this.Close();
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false; selectedResult = EApplySourceChange.Cancel;
            this.Close();
        }
    }
}
