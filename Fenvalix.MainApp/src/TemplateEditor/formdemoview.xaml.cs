/*
 * Shows a template form for one template level and connects it to a shared view model. The
 * constructor resolves a keyed TEInfoDescFormViewModel from the container and hands it the
 * control's font settings, size, level and DPI scale. String messages from Messenger either redraw
 * the view or tear it down. Key handling keeps the autocomplete popup open while typing. At
 * Location level, losing focus on a changed field sends a FormFieldChangedMessage until one change
 * goes through uncancelled. Width changes make the flexible editors regenerate their display text.
 * Cleanup must run, through the destroy message, to unregister from Messenger.
 */
using System.Windows.Controls;
using System.Windows.Media;

using DevExpress.Mvvm;
using DevExpress.Xpf.Editors;

using Fenvalix.Common;
using Fenvalix.Common.Ioc;
using Fenvalix.DataService;

namespace Fenvalix.MainApp.TemplateEditor;

/// <summary>
/// Interaction logic for FormDemoView.xaml
/// </summary>
///
#region class FormDemoView

public partial class FormDemoView
{
    private ETemplateLevelType _ModelLevel;
    private bool _FirstFieldChange;

    public FormDemoView( ETemplateLevelType formLevel )
    {
        InitializeComponent();
        // The key is built from the level name, for example Location gives "KeyLocation", and must
        // match the key the view model was registered under.
        string keyName = "Key" + formLevel.ToString();
        this.DataContext = SimpleIoc.Default.GetInstance<TEInfoDescFormViewModel>( keyName );
        _ModelLevel = formLevel;
        Messenger.Default.Register< string >( this, MsgMonitor );
        // DataContext is set above, so these casts reach the resolved instance; the view model
        // receives the control's own font settings and DPI scale.
        Typeface tf = new Typeface( this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch );
        ( ( TEInfoDescFormViewModel )this.DataContext ).Typeface = tf;
        ( ( TEInfoDescFormViewModel )this.DataContext ).TypeFontSize = this.FontSize;
        ( ( TEInfoDescFormViewModel )this.DataContext ).ViewModelLevel = formLevel;
        ( ( TEInfoDescFormViewModel )this.DataContext ).DpiScale = VisualTreeHelper.GetDpi( this ).PixelsPerDip;
    }

    /// <summary>
    /// Only these two exact strings are acted on; any other message is ignored. Dropping
    /// DataContext after Cleanup detaches the view from its view model.
    /// </summary>
    void MsgMonitor( string msg )
    {
        if( msg == "REFRESH THE DOCUMENT HEADER VIEW" )
        {
            this.InvalidateVisual();
        }
        else if( msg == "DOCUMENT BEING DESTROYED" )
        {
            Cleanup();
            this.DataContext = null;
        }
    }

    private void ComboBox_PreviewKeyDown( object sender, System.Windows.Input.KeyEventArgs e )
    {
        // Escape closes an open popup and is marked handled so it goes no further. Tab and either
        // Shift key leave the popup as it is, and every other key opens it.
        if( e.Key == System.Windows.Input.Key.Escape &&
            ( sender as ClzAutoCompleteEdit ).IsPopupOpen == true )
        {
            ( sender as ClzAutoCompleteEdit ).IsPopupOpen = false;
            e.Handled = true;
        }
        else if( e.Key != System.Windows.Input.Key.Tab &&
            e.Key != System.Windows.Input.Key.LeftShift &&
            e.Key != System.Windows.Input.Key.RightShift )
        {
            ( sender as ClzAutoCompleteEdit ).IsPopupOpen = true;
        }
    }

    private void TextBox_LostFocus( object sender, System.Windows.RoutedEventArgs e )
    {
        // Works only at Location level and only until the first change has gone through; once
        // _FirstFieldChange is true, this view sends no more change messages.
        if( _FirstFieldChange || _ModelLevel != ETemplateLevelType.Location )
            return;
        if( sender != null && sender is System.Windows.Controls.Control )
        {
            System.Windows.Data.BindingExpression bindingExpression = null;
            // Types are matched exactly, so a subclass of any of these editors leaves
            // bindingExpression null and nothing is sent.
            if( sender.GetType() == typeof( ClzTextEdit ))
            {
                bindingExpression = ( ( ClzTextEdit )sender ).GetBindingExpression( TextBox.TextProperty );
            }
            else if( sender.GetType() == typeof( ClzAutoCompleteEdit ))
            {
                bindingExpression = ( ( ClzAutoCompleteEdit )sender ).GetBindingExpression( TextBox.TextProperty );
            }
            else if( sender.GetType() == typeof( AutoSuggestEdit ))
            {
                bindingExpression = ( ( AutoSuggestEdit )sender ).GetBindingExpression( TextBox.TextProperty );
            }
            else if( sender.GetType() == typeof( TextEdit ))
            {
                bindingExpression = ( ( TextEdit )sender ).GetBindingExpression( TextBox.TextProperty );
            }
            else if( sender.GetType() == typeof( ComboBoxEdit ))
            {
                bindingExpression = ( ( ComboBoxEdit )sender ).GetBindingExpression( TextBox.TextProperty );
            }

            if(( bindingExpression != null ) && ( bindingExpression.DataItem.GetType() == typeof( FormFieldModel ) ))
            {
                FormFieldModel model = bindingExpression.DataItem as FormFieldModel;
                if( model.IsChanged() )
                {
                    // CancelChange is reset before sending so a receiver can set it to veto the
                    // change. If a receiver sets it true, _FirstFieldChange stays false and the
                    // next lost focus checks again.
                    model.CancelChange = false;
                    Messenger.Default.Send( new FormFieldChangedMessage()
                      { FormFieldModel = model } );
                    _FirstFieldChange = !model.CancelChange;
                }
            }
        }
    }

    private void FlexAutoCompleteEdit_SizeChanged( object sender, System.Windows.SizeChangedEventArgs e )
    {
        // Only an exact ClzFlexAutoCompleteEdit reacts, and only when its width changed;
        // height-only changes are ignored.
        if( sender != null && sender is BaseEdit && sender.GetType() == typeof( ClzFlexAutoCompleteEdit ))
        {
            if( e.WidthChanged == true )
            {
                ( ( ClzFlexAutoCompleteEdit )sender ).RegenDisplayText();
            }
        }
    }

    private void TextEdit_SizeChanged( object sender, System.Windows.SizeChangedEventArgs e )
    {
        if( sender != null && sender is BaseEdit && sender.GetType() == typeof( ClzFlexTextEdit ))
        {
            if( e.WidthChanged == true )
            {
                ( ( ClzFlexTextEdit )sender ).RegenDisplayText();
            }
        }
    }

    /// <summary>
    /// Must be called before the view is dropped, since the Messenger registration made in the
    /// constructor stays until this runs.
    /// </summary>
    public void Cleanup()
    {
        Messenger.Default.Unregister< string >( this, MsgMonitor );
    }
}

#endregion class FormDemoView
