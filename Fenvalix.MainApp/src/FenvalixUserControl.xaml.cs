using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace Fenvalix.MainApp
{
    public class BandTemplateSelector : System.Windows.Controls.DataTemplateSelector
    {
        public System.Windows.DataTemplate SingleColumnBandTemplate { get; set; }
        public System.Windows.DataTemplate SingleRotatedColumnBandTemplate { get; set; }
        public System.Windows.DataTemplate MultiColumnBandTemplate { get; set; }

        /// <summary>
        /// Example: a band with empty header text and AllowChildOverlay true has one child band B.
        /// B has no child bands and one column with HeaderAngle 90, so the result is
        /// SingleRotatedColumnBandTemplate. A band with header text and AllowChildOverlay false
        /// always gets MultiColumnBandTemplate.
        /// </summary>
        public override System.Windows.DataTemplate SelectTemplate(object item, System.Windows.DependencyObject container)
        {
            bool isSingle = false;
            bool isRotated = false;

            Fenvalix.DataService.Wrappers.FenvalixTemplateHeaderBandVM itemVM = item as Fenvalix.DataService.Wrappers.FenvalixTemplateHeaderBandVM;
            // Items that are not header bands get no template.
            if (itemVM == null) return null;

            Fenvalix.DataService.Wrappers.FenvalixTemplateColumnVM column = null;
               //Determine how many columns are displayed beneath this band
            if (string.IsNullOrEmpty(itemVM.HeaderText) || itemVM.AllowChildOverlay)
            { //  a) There is no band header, or  b) There is a header, but an overlay is allowed and there is exactly one child band
                Fenvalix.DataService.Wrappers.FenvalixTemplateHeaderBandVM surrogateBand = itemVM;
                // The walk descends only while each band has exactly one child band and allows
                // overlay. It stops at the first band with zero or several child bands.
                if (itemVM.ChildBands.Count > 0)
                { while (surrogateBand.ChildBands.Count == 1 && surrogateBand.AllowChildOverlay) surrogateBand = surrogateBand.ChildBands[0]; }   //  This is the only scenario when we want to shift the band from which to count child columns!
                // Single only when the band reached has no child bands and exactly one column.
                if (surrogateBand.ChildBands.Count == 0 && surrogateBand.ChildColumns.Count == 1)
                { // This band has no childband and one child column- the band is defining a single column.

                    column = surrogateBand.ChildColumns[0];
                    
                }
            } // Else This band has no header (implying an overlay is not allowed) or it has more than one child column.  Neither scenario is compatible with single column display.
            if (column != null)
            { // There is a single column child.  Change the band to display a single column width column (no band header, prefers a narrow column width)
                isSingle = true;
                // Any non-zero angle, negative included, selects the rotated template.
                isRotated = (column.HeaderAngle != 0);
            }
            // Return the appropriate DataTemplate
            if (!isSingle) return MultiColumnBandTemplate;
            else if (!isRotated) return SingleColumnBandTemplate;
            else return SingleRotatedColumnBandTemplate;
        }
    }

    /// <summary>
    /// Describes one context menu entry. IsSeparator takes precedence over IsCheckable when
    /// templates are chosen.
    /// </summary>
    public class ContextMenuItem
    {
        public string Caption { get; set; }
        public DevExpress.Mvvm.DelegateCommand Command { get; set; }
        public bool IsSeparator { get; set; }
        public bool IsCheckable { get; set; }
        public string AltCaption { get; set; } = string.Empty;
        public string CheckProperty { get; set; } = string.Empty;
        public string Gesture { get; set; } = string.Empty;

        // Optional accelerator key and modifiers
        public Key? GestureKey { get; set; }
        public ModifierKeys? GestureModifiers { get; set; }
    }
    public class BarTypeTemplateSelector : DataTemplateSelector
    {
        public DataTemplate BarItemTemplate { get; set; }
        public DataTemplate BarCheckItemTemplate { get; set; }
        public DataTemplate BarSeparatorTemplate { get; set; }

        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // The direct cast needs a ContextMenuItem or null.
            var customMenuItem = (ContextMenuItem)item;
            FrameworkElement element = container as FrameworkElement;
            if (customMenuItem != null && element != null)
            {

                DataTemplate result = null;
                if (customMenuItem.IsSeparator)
                    result = BarSeparatorTemplate;
                else if (customMenuItem.IsCheckable)
                    result = BarCheckItemTemplate;
                else
                    result = BarItemTemplate;

                if (result != null) return result;
            }
            // A null item, a container that is not a FrameworkElement, or an unset template falls
            // through to the base selector.
            return base.SelectTemplate(item, container);
        }
    }



}
