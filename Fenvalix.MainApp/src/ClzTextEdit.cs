/*
 * Extends the DevExpress text editor with an IsInactive flag. The flag is true until the user
 * clicks or focuses the editor, and it becomes true again once keyboard focus leaves the whole
 * control. It is registered as AffectsRender, so changing it triggers a re-render. The editor
 * swaps its inner core between a TextBox and a TextBlock, so OnEditCoreAssigned moves the focus
 * handlers to whichever core is current. In single-line mode, pasted text loses its leading line
 * breaks before it is inserted.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Editors;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    public class ClzTextEdit : TextEdit
    {
        /// <summary>
        /// True while handlers are attached to a TextBox core, and false while a TextBlock core is
        /// hooked or before anything is hooked. It starts false, so a TextBlock core is only hooked
        /// after a TextBox core has been.
        /// </summary>
        private bool _focusTrackingOn;
        private TextBox _textBox;
        private TextBlock _textBlock;

        public ClzTextEdit()
        {
            this.ShowNullTextIfFocused = false;
            this.NullValue = string.Empty;
            this.IsInactive = true;
        }

        public static readonly DependencyProperty IsInactiveProperty = DependencyProperty.Register(nameof(IsInactive), typeof(bool), typeof(ClzTextEdit), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));
        public bool IsInactive
        {
            get { return (bool)GetValue(IsInactiveProperty); }
            set { SetValue(IsInactiveProperty, value); }
        }

        protected override void Paste(object sender, ExecutedRoutedEventArgs e)
        {
            // For single-line editors only: strip leading CR/LF on paste.
            if (!AcceptsReturn && Clipboard.ContainsText())
            {
                var pasteText = Clipboard.GetText();
                // Only leading newlines; keep tabs and spaces so we don’t swallow real alignment.
                var cleaned = pasteText.TrimStart('\r', '\n');
                // Example: "\r\nabc" is inserted as "abc". Text with no leading CR/LF goes to the
                // base paste unchanged. Text made only of line breaks becomes empty, so pasting it
                // just deletes the selection.
                if (cleaned != pasteText)
                {
                    InsertCleanedText(cleaned);
                    e.Handled = true;
                    return;
                }
            }

            base.Paste(sender, e);
        }

        private void InsertCleanedText(string text)
        {
            var current = this.EditText ?? string.Empty;
            // Clamps the selection to the current text. With "abc", start 1 and length 5 give
            // start 1 and length 2, so "a" is kept and the cleaned text follows it.
            int start = Math.Max(0, Math.Min(SelectionStart, current.Length));
            int length = Math.Max(0, Math.Min(SelectionLength, current.Length - start));

            string newText = current.Remove(start, length).Insert(start, text);
            this.Text = newText;

            // Puts the caret right after the inserted text, with nothing selected.
            SelectionStart  = start + text.Length;
            SelectionLength = 0;
        }

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
        {
            // Clears the flag before taking focus and before the base class handles the click.
            this.IsInactive = false;
            this.Focus();
            base.OnPreviewMouseDown(e);
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            this.IsInactive = false;
            base.OnGotFocus(e);
        }
        protected override void OnEditCoreAssigned()
        {
            if (this.EditCore != null)
            {
                if (this.EditCore is TextBox && !this._focusTrackingOn)
                {
                    if (this._textBlock != null)
                    {
                        this._textBlock.GotFocus -= new RoutedEventHandler(this.BlockGotFocus);
                        this._textBlock = null;
                    }
                    this._textBox = (TextBox)this.EditCore;
                    this._textBox.LostFocus += new RoutedEventHandler(this.BoxLostFocus);
                    this._textBox.GotKeyboardFocus += new KeyboardFocusChangedEventHandler(this.BoxGotKeyboardFocus);
                    this._focusTrackingOn = true;
                }
                else if (this.EditCore is TextBlock && this._focusTrackingOn)
                {
                    if (this._textBox != null)
                    {
                        this._textBox.LostFocus -= new RoutedEventHandler(this.BoxLostFocus);
                        this._textBox.GotKeyboardFocus -= new KeyboardFocusChangedEventHandler(this.BoxGotKeyboardFocus);
                        this._textBox = null;
                    }
                    TextBlock editCore = (TextBlock)this.EditCore;
                    this._textBlock = editCore;
                    this._textBlock.Focusable = true;
                    this._textBlock.GotFocus += new RoutedEventHandler(this.BlockGotFocus);
                    this._focusTrackingOn = false;
                }
            }
            base.OnEditCoreAssigned();
        }
        private void BlockGotFocus(object sender, RoutedEventArgs e)
        {
            this.IsInactive = false;
        }
        private void BoxGotKeyboardFocus(object sender, RoutedEventArgs e)
        {
            this.IsInactive = false;
        }
        private void BoxLostFocus(object sender, RoutedEventArgs e)
        {
            // Focus moving to another element inside this control does not count as leaving, so in
            // that case the flag and the selection are left as they are.
            if (!this.IsKeyboardFocusWithin)
            {
                if (this.EditCore is TextBox && this._focusTrackingOn)
                {
                    ((TextBox)this.EditCore).Select(0, 0);
                }
                // A null value is replaced with an empty string, matching the NullValue set in the
                // constructor.
                if (this.EditValue == null)
                {
                    this.EditValue = string.Empty;
                }
                this.IsInactive = true;
            }
        }
    }
}
