/*
 * Code-behind for a WPF tool panel. Pressing Return in a text box raises SearchRequested, and
 * moving keyboard focus into or out of the search box toggles the view model's DefaultOnEnter.
 * InitializeComponent must run first, because the private handlers are wired from the XAML.
 */
namespace Fenvalix.MainApp
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    public partial class ToolPanelView : UserControl
    {
        public event EventHandler SearchRequested;

        public ToolPanelView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Only Return is acted on. Marking it handled stops the key press from being routed on to
        /// the text box and later handlers.
        /// </summary>
        private void TboxFieldValue_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                OnSearchRequested(EventArgs.Empty);
                e.Handled = true;
            }
        }

        /// <summary>
        /// The null-conditional invoke makes raising the event a no-op when nothing has subscribed.
        /// </summary>
        protected virtual void OnSearchRequested(EventArgs e)
        {
            SearchRequested?.Invoke(this, e);
        }

        #region Set DefaultOnEnter

        private void SearchTextBox_IsKeyboardFocusWithinChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (DataContext != null)
            {
                // With focus inside, NewValue is true, so DefaultOnEnter becomes false; once focus
                // leaves, it becomes true. If DataContext does not implement INavigatedViewModel,
                // the cast throws.
                var isFocusLost = !(bool)e.NewValue;
                ((INavigatedViewModel)DataContext).DefaultOnEnter = isFocusLost;
            }
        }

        #endregion
    }
}
