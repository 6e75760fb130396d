using Fenvalix.Common;
using Fenvalix.Models;
using System.ComponentModel.DataAnnotations;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Fenvalix.DataService.Wrappers
{
    //-- Begin Code 
    public class GridColumnModelVM : ModelWrapper<GridColumnModel>
    {
        /// <summary>
        /// Wraps the layout of one grid column; every field is tracked separately.
        /// </summary>
        public GridColumnModelVM(GridColumnModel model) : base(model)
        {
        }
        //-- End Code 

        //-- Begin Code 
        public int Position
        {
            // Position is an int and is not checked for duplicates or gaps among sibling columns
            // here.
            get => GetValue<int>();            set => SetValue(value);
        }

        public int PositionOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<int>();
        }

        public bool PositionIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(Position));
        }
        //-- End Code 

        //-- Begin Code 
        public string HeaderText
        {
            // Null header text is allowed and stored as null.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string HeaderTextOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool HeaderTextIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(HeaderText));
        }
        //-- End Code 

        //-- Begin Code 
        public string MappingName
        {
            // Stored as a plain string with no check that any column of that name exists.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string MappingNameOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool MappingNameIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(MappingName));
        }
        //-- End Code 

        //-- Begin Code 
        public double Width
        {
            // Any double is accepted, including zero, negative values and NaN. Comparisons for
            // IsChanged depend on the base wrapper.
            get => GetValue<double>();            set => SetValue(value);
        }

        public double WidthOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<double>();
        }

        public bool WidthIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(Width));
        }
        //-- End Code 

        //-- Begin Code 
        public TextTrimming TextTrimming
        {
            // WPF TextTrimming enum value, stored as given.
            get => GetValue<TextTrimming>();            set => SetValue(value);
        }

        public TextTrimming TextTrimmingOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<TextTrimming>();
        }

        public bool TextTrimmingIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TextTrimming));
        }
        //-- End Code 

        //-- Begin Code 
        public bool ShowHeaderToolTip
        {
            // Tracked independently of HeaderToolTip. Turning this on does not require a tooltip
            // text.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool ShowHeaderToolTipOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool ShowHeaderToolTipIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ShowHeaderToolTip));
        }
        //-- End Code 

        //-- Begin Code 
        public string HeaderToolTip
        {
            // May be null even when ShowHeaderToolTip is true; no rule ties the two here.
            get => GetValue<string>();            set => SetValue(value);
        }

        public string HeaderToolTipOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<string>();
        }

        public bool HeaderToolTipIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(HeaderToolTip));
        }
        //-- End Code 

        //-- Begin Code 
        public TextAlignment TextAlignment
        {
            // WPF TextAlignment enum value, stored as given.
            get => GetValue<TextAlignment>();            set => SetValue(value);
        }

        public TextAlignment TextAlignmentOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<TextAlignment>();
        }

        public bool TextAlignmentIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(TextAlignment));
        }
        //-- End Code 

        //-- Begin Code 
        public bool ShowColumn
        {
            // Hiding a column is only a tracked flag. The column stays in its parent collection.
            get => GetValue<bool>();            set => SetValue(value);
        }

        public bool ShowColumnOriginalValue  
        {
            // Gets the value in its original state, as it was
            // when it was tracked or last accepted.
            get => GetOriginalValue<bool>();
        }

        public bool ShowColumnIsChanged
        {
            // Gets the IsChanged state of the property. This will
            // usually be false but can be true if the property has
            // been changed and not yet accepted or reverted.
            get => GetIsChanged(nameof(ShowColumn));
        }
        //-- End Code 
    }
    //-- End Code
}
