/*
 * Code-behind for a form-style editor view. It pulls its view model from a shared container under
 * a key built from the form level and editor context, then hands that view model its font, a
 * semibold variant at size 18, and the DPI scale. A closing message that matches its editor
 * context scrolls the view back to the top-left and reinitializes the view model. The destroy
 * message tears down the messenger registration, the view model and the container entry. On
 * Document-level forms, a lost-focus event sends a FormFieldChangedMessage for the first changed
 * field, and width changes make the flexible editors regenerate their display text.
 */
using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Settings;
using DevExpress.Mvvm;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Interaction logic for FormStyleView.xaml
    /// </summary>
    public partial class FormStyleView : UserControl
    {
        /// <summary>
        /// Container key made by joining the enum names, so level Document with context Source
        /// gives "KeyDocumentSource".
        /// </summary>
        string vmKey;
        ETemplateLevelType _ModelLevel;
        EEditorContext _EditorContext;
        /// <summary>
        /// Becomes true once a change message goes out and no recipient cancels it; it then blocks
        /// further sends until a matching closing message resets it.
        /// </summary>
        bool _FirstFieldChange;

        public FormStyleView(ETemplateLevelType formLevel, EEditorContext editorContext)
        {
            this.InitializeComponent();
            vmKey = "Key" + formLevel.ToString() + editorContext.ToString();
            // Views built with the same level and context resolve the same keyed instance from the
            // container.
            DataContext = SimpleIoc.Default.GetInstance<FormStyleViewModel>(vmKey);
            _ModelLevel = formLevel;
            _EditorContext = editorContext;

            ((FormStyleViewModel)DataContext).KeyName = vmKey;
            ((FormStyleViewModel)DataContext).ViewModelLevel = formLevel;
            ((FormStyleViewModel)DataContext).ViewModelEditorContext = editorContext;

            // Stays active until Cleanup unregisters it; the destroy message calls Cleanup.
            Messenger.Default.Register<string>(this, MsgMonitor);

            // Typeface and size taken from this control's own font settings.
            var tf = new Typeface(this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch);
            ((FormStyleViewModel)DataContext).Typeface = tf;
            ((FormStyleViewModel)DataContext).TypeFontSize = this.FontSize;

            // Same font family, style and stretch as the first typeface, but forced to SemiBold at
            // a fixed size of 18.
            var tf2 = new Typeface(this.FontFamily, this.FontStyle, FontWeights.SemiBold, this.FontStretch);
            ((FormStyleViewModel)DataContext).Typeface2 = tf2;
            ((FormStyleViewModel)DataContext).TypeFontSize2 = 18;

            ((FormStyleViewModel)DataContext).DpiScale = VisualTreeHelper.GetDpi(this).PixelsPerDip;
        }

        private void MsgMonitor(string msg)
        {
            // Each closing message applies only to the view whose context matches, so "SOURCE
            // CLOSING" is ignored by a Document-context view; && binds tighter than ||, so each
            // pair is tested as a unit.
            if (msg == "DOCUMENT CLOSING" && ((FormStyleViewModel)this.DataContext).ViewModelEditorContext == EEditorContext.Document ||
                msg == "SOURCE CLOSING" && ((FormStyleViewModel)this.DataContext).ViewModelEditorContext == EEditorContext.Source ||
                msg == "PROJECT CLOSING" && ((FormStyleViewModel)this.DataContext).ViewModelEditorContext == EEditorContext.Project ||
                msg == "OBJECTIVE CLOSING" && ((FormStyleViewModel)this.DataContext).ViewModelEditorContext == EEditorContext.Objective ||
                msg == "ACTIVITY CLOSING" && ((FormStyleViewModel)this.DataContext).ViewModelEditorContext == EEditorContext.Activity)
            {
                FormStyleScroller.ScrollToHome();
                FormStyleScroller.ScrollToLeftEnd();
                ((FormStyleViewModel)this.DataContext).ReInitialize();

                // Cleared so that the first changed field after reopening sends a change message
                // again.
                _FirstFieldChange = false;
            }
            else if (msg == "DOCUMENT BEING DESTROYED")
            {
                // Unregistering first matters because DataContext is nulled below, and any later
                // message would cast null and fail when reading ViewModelEditorContext.
                Cleanup();
                ((FormStyleViewModel)DataContext).Cleanup();
                // Removes the keyed instance from the container after its cleanup has run.
                SimpleIoc.Default.Unregister<FormStyleViewModel>(vmKey);
                DataContext = null;
            }
            else if (msg == "THEME CHANGED")
            {
                LogUtil.Log(string.Format("Theme Change - FormStyleView  {0}", ((FormStyleViewModel)this.DataContext).ViewModelEditorContext.ToString()));
            }
        }

        /// <summary>
        /// Delegates straight to the view model; the editor context defaults to Document.
        /// </summary>
        public void LoadData(ETemplateLevelType level, EEditorContext editorContext = EEditorContext.Document)
        {
            ((FormStyleViewModel)DataContext).LoadData(level, editorContext);
        }

        /// <summary>
        /// Escape on an open popup closes it and marks the key handled so it goes no further. Any
        /// other key except Tab and either Shift opens the popup, so typing shows suggestions while
        /// Tab and Shift+Tab still move focus.
        /// </summary>
        private void ComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            var cb = sender as ClzAutoCompleteEdit;

            if (e.Key == Key.Escape && cb.IsPopupOpen == true)
            {
                cb.IsPopupOpen = false;
                e.Handled = true;
            }
            else if (e.Key != Key.Tab && e.Key != Key.LeftShift && e.Key != Key.RightShift)
            {
                cb.IsPopupOpen = true;
            }
        }

        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // Only the first change per session is reported.
            if (_FirstFieldChange == true) return;

            // Forms at any level other than Document never report field changes.
            if (_ModelLevel != ETemplateLevelType.Document) return;

            if (sender != null && sender is System.Windows.Controls.Control)
            {
                BindingExpression be = null;
                // Exact type comparisons, so subclasses of these editors fall through and leave be
                // null.
                if (sender.GetType() == typeof(ClzTextEdit))
                {
                    be = ((System.Windows.Controls.Control)(ClzTextEdit)sender).GetBindingExpression(System.Windows.Controls.TextBox.TextProperty);
                }
                else if (sender.GetType() == typeof(ClzAutoCompleteEdit))
                {
                    be = ((System.Windows.Controls.Control)(ClzAutoCompleteEdit)sender).GetBindingExpression(System.Windows.Controls.TextBox.TextProperty);
                }
                else if (sender.GetType() == typeof(AutoSuggestEdit))
                {
                    be = ((System.Windows.Controls.Control)(AutoSuggestEdit)sender).GetBindingExpression(System.Windows.Controls.TextBox.TextProperty);
                }
                else if (sender.GetType() == typeof(TextEdit))
                {
                    be = ((System.Windows.Controls.Control)(TextEdit)sender).GetBindingExpression(System.Windows.Controls.TextBox.TextProperty);
                }
                else if (sender.GetType() == typeof(ComboBoxEdit))
                {
                    be = ((System.Windows.Controls.Control)(ComboBoxEdit)sender).GetBindingExpression(System.Windows.Controls.TextBox.TextProperty);
                }
                // DataItem is the binding's source object; only FormFieldModel sources are
                // reported.
                if (be != null && be.DataItem.GetType() == typeof(FormFieldModel))
                {
                    FormFieldModel f = be.DataItem as FormFieldModel;
                    if (f.IsChanged() == true)
                    {
                        // Reset before sending so that a recipient can set it to true during the
                        // send. If one does, the flag below stays false and the next change is
                        // reported again.
                        f.CancelChange = false;
                        Messenger.Default.Send<FormFieldChangedMessage>(new FormFieldChangedMessage() { FormFieldModel = f });
                        _FirstFieldChange = !f.CancelChange;
                    }
                }
            }
        }

        private void FlexAutoCompleteEdit_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Exact type check: only ClzFlexAutoCompleteEdit itself regenerates, not subclasses.
            if (sender != null && sender is DevExpress.Xpf.Editors.BaseEdit && sender.GetType() == typeof(ClzFlexAutoCompleteEdit))
            {
                // Height-only changes are ignored.
                if (e.WidthChanged == true)
                {
                    ((ClzFlexAutoCompleteEdit)sender).RegenDisplayText();
                }
            }
        }

        private void TextEdit_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Same exact-type and width-only rules as the handler above, applied to
            // ClzFlexTextEdit.
            if (sender != null && sender is DevExpress.Xpf.Editors.BaseEdit && sender.GetType() == typeof(ClzFlexTextEdit))
            {
                if (e.WidthChanged == true)
                {
                    ((ClzFlexTextEdit)sender).RegenDisplayText();
                }
            }
        }

        public void Cleanup()
        {
            Messenger.Default.Unregister<string>(this, MsgMonitor);
        }
    }
}
