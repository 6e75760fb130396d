/*
 * Extends the DevExpress grid column with per-column settings stored as dependency properties, so
 * they can be set from XAML and read when a cell is built. Each CLR property is a plain wrapper
 * over GetValue/SetValue with no checks or side effects, and no property registers a change
 * callback. EditorTemplateSelector reads CtrlType, Constrained, AutoFill and History together to
 * pick a cell's editor, and it also matches on the column's FieldName for rating columns. The
 * other settings are only stored here for other code and templates to read.
 */
using Fenvalix.Common;
using DevExpress.Xpf.Grid;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Each property is registered with RegisterAttached, so it could be set on any
    /// DependencyObject, but this class has only instance wrappers and no static Get/Set accessors
    /// for use on other elements.
    /// </summary>
    public class ClzDXColumn : GridColumn
    {
        public int NumCaps
        {
            get { return (int)GetValue(NumCapsProperty); }
            set { SetValue(NumCapsProperty, value); }
        }

        /// <summary>
        /// Decides the editor family in EditorTemplateSelector. The default, Text, gives the plain
        /// text editor unless AutoFill is true.
        /// </summary>
        public EInfoControlType CtrlType
        {
            get { return (EInfoControlType)GetValue(CtrlTypeProperty); }
            set { SetValue(CtrlTypeProperty, value); }
        }

        /// <summary>
        /// For a Combobox column, true forces the combobox template whatever AutoFill and History
        /// say.
        /// </summary>
        public bool Constrained
        {
            get { return (bool)GetValue(ConstrainedProperty); }
            set { SetValue(ConstrainedProperty, value); }
        }

        /// <summary>
        /// Example: a Text column with AutoFill true gets the auto-complete editor, and so does a
        /// Combobox column with AutoFill true and Constrained false.
        /// </summary>
        public bool AutoFill
        {
            get { return (bool)GetValue(AutoFillProperty); }
            set { SetValue(AutoFillProperty, value); }
        }

        /// <summary>
        /// For a Combobox column that is not Constrained, History alone (with AutoFill false) is
        /// enough to switch to the auto-complete template.
        /// </summary>
        public bool History
        {
            get { return (bool)GetValue(HistoryProperty); }
            set { SetValue(HistoryProperty, value); }
        }

        public IEnumerable<string> SuggestionSource
        {
            get { return (IEnumerable<string>)GetValue(SuggestionSourceProperty); }
            set { SetValue(SuggestionSourceProperty, value); }
        }

        public bool IsSrcLoading
        {
            get { return (bool)GetValue(IsSrcLoadingProperty); }
            set { SetValue(IsSrcLoadingProperty, value); }
        }
        public HorizontalAlignment TextAlignment
        {
            get { return (HorizontalAlignment)GetValue(TextAlignmentProperty); }
            set { SetValue(TextAlignmentProperty, value); }
        }
        public string SampleInput
        {
            get { return (string)GetValue(SampleInputProperty); }
            set { SetValue(SampleInputProperty, value); }
        }
        public string ValidationStr
        {
            get { return (string)GetValue(ValidationStrProperty); }
            set { SetValue(ValidationStrProperty, value); }
        }

        public EValueLookupTable LookupTableType
        {
            get { return (EValueLookupTable)GetValue(LookupTableTypeProperty); }
            set { SetValue(LookupTableTypeProperty, value); }
        }

        public bool IsCaseSensitiveLookup
        {
            get { return (bool)GetValue(IsCaseSensitiveLookupProperty); }
            set { SetValue(IsCaseSensitiveLookupProperty, value); }
        }

        public static readonly DependencyProperty NumCapsProperty =
            DependencyProperty.RegisterAttached("NumCaps", typeof(int), typeof(ClzDXColumn), new PropertyMetadata(0));

        public static readonly DependencyProperty CtrlTypeProperty =
            DependencyProperty.RegisterAttached("CtrlType", typeof(EInfoControlType), typeof(ClzDXColumn), new PropertyMetadata(EInfoControlType.Text));

        public static readonly DependencyProperty ConstrainedProperty =
            DependencyProperty.RegisterAttached("Constrained", typeof(bool), typeof(ClzDXColumn), new PropertyMetadata(false));

        public static readonly DependencyProperty AutoFillProperty =
            DependencyProperty.RegisterAttached("AutoFill", typeof(bool), typeof(ClzDXColumn), new PropertyMetadata(false));

        public static readonly DependencyProperty HistoryProperty =
            DependencyProperty.RegisterAttached("History", typeof(bool), typeof(ClzDXColumn), new PropertyMetadata(false));

        /// <summary>
        /// The default list is created once, when the property is registered, so every column that
        /// never sets SuggestionSource reads that same instance. Assign a new list rather than
        /// adding items to the default.
        /// </summary>
        public static readonly DependencyProperty SuggestionSourceProperty =
            DependencyProperty.RegisterAttached("SuggestionSource", typeof(IEnumerable<string>), typeof(ClzDXColumn), new PropertyMetadata(new List<string>()));
        
      public static readonly DependencyProperty IsSrcLoadingProperty =
            DependencyProperty.RegisterAttached("IsSrcLoading", typeof(bool), typeof(ClzDXColumn), new PropertyMetadata(false));
        public static readonly DependencyProperty TextAlignmentProperty =
           DependencyProperty.RegisterAttached("TextAlignment", typeof(HorizontalAlignment), typeof(ClzDXColumn), new PropertyMetadata(HorizontalAlignment.Left));
        /// <summary>
        /// SampleInput and ValidationStr default to an empty string, not null.
        /// </summary>
        public static readonly DependencyProperty SampleInputProperty =
            DependencyProperty.RegisterAttached("SampleInput", typeof(string), typeof(ClzDXColumn), new PropertyMetadata(string.Empty));
        public static readonly DependencyProperty ValidationStrProperty =
            DependencyProperty.RegisterAttached("ValidationStr", typeof(string), typeof(ClzDXColumn), new PropertyMetadata(string.Empty));
        /// <summary>
        /// Defaults to EValueLookupTable.NA, and the case-sensitivity flag below defaults to false.
        /// </summary>
        public static readonly DependencyProperty LookupTableTypeProperty =
          DependencyProperty.RegisterAttached("LookupTableType", typeof(EValueLookupTable), typeof(ClzDXColumn), new PropertyMetadata(EValueLookupTable.NA));
        public static readonly DependencyProperty IsCaseSensitiveLookupProperty =
          DependencyProperty.RegisterAttached("IsCaseSensitiveLookup", typeof(bool), typeof(ClzDXColumn), new PropertyMetadata(false));
    }
}
