// Stands in for DevExpress WPF core controls (DevExpress.Xpf.Core, not served here): WPF base classes with the members the views use.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using DevExpress.Mvvm;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")]

namespace DevExpress.Xpf.Core
{
    public class ThemedWindow : Window
    {
        public static bool RoundCorners { get; set; }
        public ObservableCollection<object> HeaderItems { get; } = new ObservableCollection<object>();
    }

    public class SimpleButton : Button
    {
        public System.Windows.Media.ImageSource Glyph { get; set; }
    }

    public class HeaderItemControl : ContentControl { }
    public class SplashScreenWindow : Window { }
    public class WaitIndicator : ContentControl { }

    public class DXTabItem : TabItem { }
    public class DXImage : System.Windows.Controls.Image { }
    public class ObservableCollectionCore<T> : ObservableCollection<T> { }

    public class GalleryImageViewer : Control
    {
        public System.Windows.Media.Imaging.BitmapSource ImageSource { get; set; }
        public System.Windows.Media.Imaging.Rotation Rotation { get; set; }
        public FrameworkElement Viewport { get; set; }
        public double Scale { get; set; } = 1;
        public double VerticalFitScale => ImageSource == null || Viewport == null ? 1 : Viewport.ActualHeight / ImageSource.PixelHeight;
        public double HorizontalFitScale => ImageSource == null || Viewport == null ? 1 : Viewport.ActualWidth / ImageSource.PixelWidth;
        public void ScaleCenter(double scale) => Scale = scale;
        public double GetBestFitScale() => Math.Min(VerticalFitScale, HorizontalFitScale);
    }

    public class DXTabControl : TabControl
    {
        public TabContentCacheMode TabContentCacheMode { get; set; }
        public void RemoveTabItem(object item) { if (item is int i) Items.RemoveAt(i); else Items.Remove(item); }
        /// <summary>
        /// Neither event is ever raised in this stub, whereas DevExpress raises SelectionChanged
        /// when the selected tab changes, so handlers added here never run.
        /// </summary>
        public new event EventHandler<TabControlSelectionChangedEventArgs> SelectionChanged;
        public event EventHandler<TabControlTabHiddenEventArgs> TabHidden;
    }

    public class TabControlSelectionChangedEventArgs : RoutedEventArgs
    {
        public int NewSelectedIndex { get; set; }
        public int OldSelectedIndex { get; set; }
        public object NewSelectedItem { get; set; }
        public object OldSelectedItem { get; set; }
    }

    public class TabControlTabHiddenEventArgs : RoutedEventArgs
    {
        public object Item { get; set; }
    }

    public enum TabContentCacheMode { None, CacheAllTabs, CacheTabsOnSelecting }
    public enum ScrollBarMode { Standard, TouchOverlap }

    public static class ScrollBarExtensions
    {
        public static readonly DependencyProperty ScrollBarModeProperty = DependencyProperty.RegisterAttached("ScrollBarMode", typeof(ScrollBarMode), typeof(ScrollBarExtensions));
    }
    public enum InputBlockMode { None, Window, WindowContent, Owner }

    public class SplashScreenManager
    {
        public DXSplashScreenViewModel ViewModel { get; private set; }
        public SplashScreenState State { get; private set; }
        public static SplashScreenManager Create(Func<Window> createSplashScreen, DXSplashScreenViewModel viewModel) => new SplashScreenManager { ViewModel = viewModel };
        public static SplashScreenManager CreateWaitIndicator(DXSplashScreenViewModel viewModel, bool useFadeEffect = true) => new SplashScreenManager { ViewModel = viewModel };
        /// <summary>
        /// Show and Close only record State in this stub, and no window is shown or closed, unlike
        /// DevExpress, which displays the splash screen.
        /// </summary>
        public void Show(Window owner = null, WindowStartupLocation startupLocation = WindowStartupLocation.CenterOwner, bool trackOwnerPosition = true, InputBlockMode inputBlock = InputBlockMode.None, int timeout = 0) => State = SplashScreenState.Shown;
        public void Close(bool? force = null) => State = SplashScreenState.Closed;
    }

    public static class DXMessageBox
    {
        /// <summary>
        /// Shows the plain WPF MessageBox, not a themed DevExpress one.
        /// </summary>
        public static MessageBoxResult Show(string messageBoxText, string caption) => MessageBox.Show(messageBoxText, caption);
    }

    public class Theme
    {
        static readonly System.Collections.Generic.List<Theme> registered = new System.Collections.Generic.List<Theme>();
        public Theme(string name) { Name = name; }
        public string Name { get; }
        public string AssemblyName { get; set; }
        public static void RegisterTheme(Theme theme) => registered.Add(theme);
    }

    public static class ThemeManager
    {
        public static Theme GetTheme(DependencyObject d) => new Theme(ApplicationThemeHelper.ApplicationThemeName);
    }

    public static class ApplicationThemeHelper
    {
        public static string ApplicationThemeName { get; set; }
        /// <summary>
        /// Both methods do nothing in this stub, unlike DevExpress, which saves or applies the
        /// application theme name.
        /// </summary>
        public static void SaveApplicationThemeName() { }
        public static void UpdateApplicationThemeName() { }
    }
}

namespace DevExpress.Xpf.Reports.UserDesigner.FieldList
{
    public class FieldListNodeBase
    {
        public string Description { get; set; }
    }
}
