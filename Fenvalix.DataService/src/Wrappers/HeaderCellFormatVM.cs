/*
 * Exposes the fields of a header cell format model as bindable properties on a ModelWrapper
 * subclass. Thickness, alignment, font weight and style, and wrapping use WPF value types, while
 * brush, colors and font family are plain strings. Each field appears as a trio of members: a
 * read-write property that goes through the base GetValue and SetValue, an OriginalValue getter
 * through GetOriginalValue, and an IsChanged flag through GetIsChanged. The class keeps no state
 * of its own. The only link between the three members of a trio is the string key they share, so a
 * renamed property needs the key changed in all three.
 */
using System.Windows;
using System.Windows.Media;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Adds no fields and no overrides, so all storage and change tracking comes from ModelWrapper.
    /// </summary>
    public class HeaderCellFormatVM : ModelWrapper<Fenvalix.Models.HeaderCellFormat>
    {
        /// <summary>
        /// Hands the model straight to the base constructor; nothing else runs here.
        /// </summary>
        public HeaderCellFormatVM(Fenvalix.Models.HeaderCellFormat model) : base(model) { }

        /// <summary>
        /// Held as a string rather than a WPF Brush, so the text is neither parsed nor checked when
        /// it is set.
        /// </summary>
        public string BorderBrush    {
           get { return this.GetValue<string>("BorderBrush"); }
           set { this.SetValue<string>(value, "BorderBrush"); }
       }

       /// <summary>
       /// Returns what the base keeps as the original value for the "BorderBrush" key, which a
       /// caller can compare with BorderBrush to see what an edit replaced.
       /// </summary>
       public string BorderBrushOriginalValue    {
            get { return this.GetOriginalValue<string>("BorderBrush"); }
        }

        /// <summary>
        /// The result comes entirely from GetIsChanged. It agrees with BorderBrushOriginalValue
        /// only while both members pass the same "BorderBrush" key.
        /// </summary>
        public bool BorderBrushIsChanged     {
            get { return GetIsChanged("BorderBrush"); }
        }

        /// <summary>
        /// Thickness is a struct, so the getter returns a copy and writing vm.BorderThickness.Left
        /// = 2 does not compile. To change one side, assign a whole value such as new Thickness(2,
        /// 1, 2, 1), which then goes through SetValue.
        /// </summary>
        public System.Windows.Thickness BorderThickness    {
           get { return this.GetValue<System.Windows.Thickness>("BorderThickness"); }
           set { this.SetValue<System.Windows.Thickness>(value, "BorderThickness"); }
       }

       public System.Windows.Thickness BorderThicknessOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.Thickness>("BorderThickness"); }
        }

        public bool BorderThicknessIsChanged     {
            get { return GetIsChanged("BorderThickness"); }
        }

        /// <summary>
        /// Typed as TextAlignment (Left, Right, Center, Justify). This is a different enum from the
        /// VerticalAlignment used by VAlign, so one cannot be assigned to the other even though
        /// both have a Center member.
        /// </summary>
        public System.Windows.TextAlignment HAlign    {
           get { return this.GetValue<System.Windows.TextAlignment>("HAlign"); }
           set { this.SetValue<System.Windows.TextAlignment>(value, "HAlign"); }
       }

       public System.Windows.TextAlignment HAlignOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.TextAlignment>("HAlign"); }
        }

        public bool HAlignIsChanged     {
            get { return GetIsChanged("HAlign"); }
        }

        /// <summary>
        /// VerticalAlignment also includes Stretch, which has no TextAlignment counterpart.
        /// </summary>
        public System.Windows.VerticalAlignment VAlign    {
           get { return this.GetValue<System.Windows.VerticalAlignment>("VAlign"); }
           set { this.SetValue<System.Windows.VerticalAlignment>(value, "VAlign"); }
       }

       public System.Windows.VerticalAlignment VAlignOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.VerticalAlignment>("VAlign"); }
        }

        public bool VAlignIsChanged     {
            get { return GetIsChanged("VAlign"); }
        }

        public string FontFamily    {
           get { return this.GetValue<string>("FontFamily"); }
           set { this.SetValue<string>(value, "FontFamily"); }
       }

       public string FontFamilyOriginalValue    {
            get { return this.GetOriginalValue<string>("FontFamily"); }
        }

        public bool FontFamilyIsChanged     {
            get { return GetIsChanged("FontFamily"); }
        }

        /// <summary>
        /// No range check is made here, so a zero or negative size reaches SetValue unchanged.
        /// </summary>
        public double FontSize    {
           get { return this.GetValue<double>("FontSize"); }
           set { this.SetValue<double>(value, "FontSize"); }
       }

       public double FontSizeOriginalValue    {
            get { return this.GetOriginalValue<double>("FontSize"); }
        }

        public bool FontSizeIsChanged     {
            get { return GetIsChanged("FontSize"); }
        }

        /// <summary>
        /// FontWeight is a struct compared by value, so a value such as FontWeights.Bold can be
        /// tested against this property with ==.
        /// </summary>
        public System.Windows.FontWeight FontWeight    {
           get { return this.GetValue<System.Windows.FontWeight>("FontWeight"); }
           set { this.SetValue<System.Windows.FontWeight>(value, "FontWeight"); }
       }

       public System.Windows.FontWeight FontWeightOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.FontWeight>("FontWeight"); }
        }

        public bool FontWeightIsChanged     {
            get { return GetIsChanged("FontWeight"); }
        }

        public System.Windows.FontStyle FontStyle    {
           get { return this.GetValue<System.Windows.FontStyle>("FontStyle"); }
           set { this.SetValue<System.Windows.FontStyle>(value, "FontStyle"); }
       }

       public System.Windows.FontStyle FontStyleOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.FontStyle>("FontStyle"); }
        }

        public bool FontStyleIsChanged     {
            get { return GetIsChanged("FontStyle"); }
        }

        /// <summary>
        /// Kept as given with no normalising at this level, so an angle of 450 is not reduced to 90
        /// here.
        /// </summary>
        public double Angle    {
           get { return this.GetValue<double>("Angle"); }
           set { this.SetValue<double>(value, "Angle"); }
       }

       public double AngleOriginalValue    {
            get { return this.GetOriginalValue<double>("Angle"); }
        }

        public bool AngleIsChanged     {
            get { return GetIsChanged("Angle"); }
        }

        /// <summary>
        /// Like ForegroundColor, this is a string and is not parsed into a color by this wrapper.
        /// </summary>
        public string BackgroundColor    {
           get { return this.GetValue<string>("BackgroundColor"); }
           set { this.SetValue<string>(value, "BackgroundColor"); }
       }

       public string BackgroundColorOriginalValue    {
            get { return this.GetOriginalValue<string>("BackgroundColor"); }
        }

        public bool BackgroundColorIsChanged     {
            get { return GetIsChanged("BackgroundColor"); }
        }

        public string ForegroundColor    {
           get { return this.GetValue<string>("ForegroundColor"); }
           set { this.SetValue<string>(value, "ForegroundColor"); }
       }

       public string ForegroundColorOriginalValue    {
            get { return this.GetOriginalValue<string>("ForegroundColor"); }
        }

        public bool ForegroundColorIsChanged     {
            get { return GetIsChanged("ForegroundColor"); }
        }

        /// <summary>
        /// TextWrapping takes NoWrap, Wrap or WrapWithOverflow; any other cast integer would pass
        /// through unchecked.
        /// </summary>
        public System.Windows.TextWrapping TextWrapping    {
           get { return this.GetValue<System.Windows.TextWrapping>("TextWrapping"); }
           set { this.SetValue<System.Windows.TextWrapping>(value, "TextWrapping"); }
       }

       public System.Windows.TextWrapping TextWrappingOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.TextWrapping>("TextWrapping"); }
        }

        public bool TextWrappingIsChanged     {
            get { return GetIsChanged("TextWrapping"); }
        }

        /// <summary>
        /// The same struct-copy rule as BorderThickness applies: replace the whole Thickness to
        /// change one side.
        /// </summary>
        public System.Windows.Thickness Padding    {
           get { return this.GetValue<System.Windows.Thickness>("Padding"); }
           set { this.SetValue<System.Windows.Thickness>(value, "Padding"); }
       }

       public System.Windows.Thickness PaddingOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.Thickness>("Padding"); }
        }

        public bool PaddingIsChanged     {
            get { return GetIsChanged("Padding"); }
        }

        /// <summary>
        /// Margin is a separate key from Padding, so setting one never marks the other as changed.
        /// </summary>
        public System.Windows.Thickness Margin    {
           get { return this.GetValue<System.Windows.Thickness>("Margin"); }
           set { this.SetValue<System.Windows.Thickness>(value, "Margin"); }
       }

       public System.Windows.Thickness MarginOriginalValue    {
            get { return this.GetOriginalValue<System.Windows.Thickness>("Margin"); }
        }

        public bool MarginIsChanged     {
            get { return GetIsChanged("Margin"); }
        }

    }
}
