/*
 * Combo box editor that adds a bindable `IsInactive` flag and changes how clicks inside the open
 * popup are handled. A click handler is attached to the popup when it opens and detached when it
 * closes, so it only runs while the dropdown is showing. A left click inside the popup window but
 * not over its list clears the list's selection and closes the dropdown.
 */
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

using DevExpress.Mvvm;
using DevExpress.Mvvm.Native;
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.EditStrategy;
using DevExpress.Xpf.Editors.Popups;


namespace Fenvalix.MainApp {
    public class ClzAutoCompleteEditBase : ComboBoxEdit {

 

        /// <summary>
        /// Defaults to false, and because it is registered with `AffectsRender`, each change makes
        /// the control render again.
        /// </summary>
        public bool IsInactive {
            get { return (bool)GetValue(IsInactiveProperty); }
            set { SetValue(IsInactiveProperty, value); }
        }

        //
        // Summary:
        //     Identifies the IsInactive dependency property.
        public static readonly DependencyProperty IsInactiveProperty = DependencyProperty.Register("IsInactive", typeof(bool), typeof(ClzAutoCompleteEditBase), new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsRender));

        public ClzAutoCompleteEditBase() {

        }

        protected override void OnPopupOpened() {
            EditorPopupBase editorPopupBase = base.Popup;
            if (editorPopupBase != null) {
                // Removing this handler in `OnPopupClosed` stops handlers from stacking on the
                // same popup across repeated opens.
                editorPopupBase.PreviewMouseLeftButtonDown += Res_PreviewMouseLeftButtonDown;
            }
            base.OnPopupOpened();
        }

        protected override void OnPopupClosed() {
            EditorPopupBase editorPopupBase = base.Popup;
            if (editorPopupBase != null) {
                editorPopupBase.PreviewMouseLeftButtonDown -= Res_PreviewMouseLeftButtonDown;
            }
            base.OnPopupClosed();
        }

        private void Res_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e) {
            FixComboBoxOutClick(sender, e);
        }

        private void FixComboBoxOutClick(object sender, MouseButtonEventArgs e) {
            if (sender is EditorPopupBase) {
                PopupListBox popupListBox = PopupElement as PopupListBox;
                // Clicks over the list itself are left to normal item selection; only clicks
                // elsewhere in the popup close it, and the selection is cleared first so that
                // click selects nothing.
                if (popupListBox != null && !popupListBox.IsMouseOver) {
                    popupListBox.SelectedItem = null;
                    IsPopupOpen = false;
                }
            }
        }
                
    }
}
