/*
 * Asks for a layout name in a modal popup sized by the application zoom. The content gets a scale
 * transform, the window grows by the same factor, and the buttons set DialogResult before closing.
 */
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
  /// <summary>
  /// Simple popup for getting a layout name
  /// </summary>
  public partial class LayoutNameEditView : DevExpress.Xpf.Core.ThemedWindow
  {
    public LayoutNameEditView()
    {
      InitializeComponent();
      var scaleFactor = ((App)Application.Current).ZoomScale;
      var dialog = this.Content as FrameworkElement;
      dialog.LayoutTransform = new ScaleTransform(scaleFactor, scaleFactor);

      // Scaling the window too keeps the enlarged content from being clipped.
      Height = Height * scaleFactor;
      Width = Width * scaleFactor;
    }

    private void okBtn_Click(object sender, RoutedEventArgs e)
    {
      DialogResult = true;
      Close();
    }

    private void cancelBtn_Click(object sender, RoutedEventArgs e)
    {
      DialogResult = false;
      Close();
    }
  }
}
