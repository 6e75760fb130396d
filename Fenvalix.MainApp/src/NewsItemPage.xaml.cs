using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// A control for the home page to display News content.
    /// </summary>
    public partial class NewsItemPage : UserControl
    {
        public NewsItemPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Set the RTF content for the News Item box on the home page.
        /// </summary>
        public void SetRtf(string url)
        {
            // The range spans the whole document, so loading into it replaces any earlier News
            // text.
            var textRange = new System.Windows.Documents.TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd);
            // DataContext must already be a HomePageViewModel here, otherwise the cast throws.
            HomePageViewModel docviewModel = (HomePageViewModel)this.DataContext;
            docviewModel.LoadRtfContent(textRange, url);
        }
    }
}
