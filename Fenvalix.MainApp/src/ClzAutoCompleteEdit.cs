using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.EditStrategy;
using DevExpress.Xpf.Editors.Popups;

//  We're overiding the base OnEditCoreAssigned to see if EditCore is a TextBox.  If so, we'll set up some access
//  channels to react to the TextBox's events.
namespace Fenvalix.MainApp {
    /// <summary>
    /// Tracks whether the editor is in use through IsInactive. It is set false on mouse press or
    /// focus, and true when focus leaves the whole control.
    /// </summary>
    public class ClzAutoCompleteEdit : ClzAutoCompleteEditBase {
        public ClzAutoCompleteEdit() {
            ShowNullTextIfFocused = false;
            IsInactive = true;
        }
        bool _focusTrackingOn = false;
        TextBox _textBox;
        TextBlock _textBlock;

        protected override void OnPreviewMouseDown(MouseButtonEventArgs e) {
            base.OnPreviewMouseDown(e);
            IsInactive = false;
            // Any press inside the control takes focus, even one that does not land on the text
            // box.
            Focus();
        }

        protected override void OnGotFocus(RoutedEventArgs e) {
            IsInactive = false;
            base.OnGotFocus(e);
        }

        /// <summary>
        /// EditCore alternates between a TextBox while editing and a TextBlock while displaying.
        /// _focusTrackingOn records which one carries handlers, so each switch detaches the old
        /// handlers before attaching new ones, and repeated calls do not stack handlers.
        /// </summary>
        protected override void OnEditCoreAssigned() {
            if (EditCore != null) {
                TextBox tbox = EditCore as TextBox;
                if (tbox != null && !_focusTrackingOn) {
                    // This is the first time through
                    if (_textBlock != null) {
                        _textBlock.GotFocus -= BlockGotFocus;
                        _textBlock = null;
                    }
                    _textBox = tbox;
                    _textBox.LostFocus += BoxLostFocus;
                    _textBox.GotKeyboardFocus += BoxGotKeyboardFocus;
                    _focusTrackingOn = true;
                } else if (EditCore is TextBlock && _focusTrackingOn) {
                    if (_textBox != null) {
                        _textBox.LostFocus -= BoxLostFocus;
                        _textBox.GotKeyboardFocus -= BoxGotKeyboardFocus;
                        _textBox = null;
                    }
                    _textBlock = (TextBlock)EditCore;
                    // A TextBlock is not focusable by default, and without this it would never
                    // raise GotFocus.
                    _textBlock.Focusable = true;
                    _textBlock.GotFocus += BlockGotFocus;
                    _focusTrackingOn = false;
                }
            }
            base.OnEditCoreAssigned();
        }

        private void BlockGotFocus(object sender, RoutedEventArgs e) {
            IsInactive = false;
        }

        private void BoxGotKeyboardFocus(object sender, RoutedEventArgs e) {
            IsInactive = false;
        }

        private void BoxLostFocus(object sender, RoutedEventArgs e) {
            // We're only interested in the full LostFocus event when the focus is leaving this autocomplete box.
            // We want to retain text in a selected box while some controls are losing and regaining focus.
            if (!IsKeyboardFocusWithin) {
                if (EditCore is TextBox && _focusTrackingOn)
                    ((TextBox)EditCore).Select(0, 0);
                // A null value is stored as an empty string when focus leaves.
                if (EditValue == null)
                    EditValue = string.Empty;
                IsInactive = true;
            }
        }
    }
}
