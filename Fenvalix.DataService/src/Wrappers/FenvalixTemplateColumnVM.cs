/*
 * Wraps a FenvalixTemplateColumn model and splits its members into two kinds. The first group is
 * auto-properties: binding, templates, lookup sources, sort and input settings, position and
 * selection. These live only on the wrapper, and this class raises no notifications for them. The
 * second group reads and writes through the inherited GetValue and SetValue, keyed by the
 * property's own name. Each of those properties has a paired OriginalValue and IsChanged getter
 * that asks the base class about the same key.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Fenvalix.DataService.Wrappers
{
    public class FenvalixTemplateColumnVM : ModelWrapper<Fenvalix.Models.FenvalixTemplateColumn>
    {
        /// <summary>
        /// The auto-properties from here through ColPosition are not passed to the base wrapper.
        /// They start at their type defaults (null references, false, zero, default structs), and
        /// nothing in this class sets them, so callers must fill them after construction if they
        /// are needed.
        /// </summary>
        public Binding BindingExpression { get; set; }
        public DataTemplateSelector CellTemplateSelector { get; set; }
        public Thickness HeaderMargin { get; set; }
        public bool AllowSorting { get; set; }
        public bool AllowEditing { get; set; }
        public string HeaderToolTip { get; set; }
        public bool Constrained { get; set; }
        public bool AutoFill { get; set; }
        public bool History { get; set; }
        public EInfoControlType CtrlType { get; set; }
        public EInfoValueType ValueType { get; set; }
        public short AutoCaps { get; set; }
        public bool CaseSensitive { get; set; }
        public TextAlignment TextAlignment { get; set; }
        /// <summary>
        /// IsRepeat is a plain flag, distinct from the wrapped IsRepeating below. Writing one does
        /// not change the other, and only IsRepeating has original-value and changed tracking.
        /// </summary>
        public bool IsRepeat { get; set; }
        public ESortType SortType { get; set; }
        public ObservableCollection<IndexedNameListItem> Source { get; set; }
        public List<string> AutoFillList { get; set; }
        public bool IsLoading { get; set; }
        public string Validation { get; set; }
        public string SampleInput { get; set; }
        public EValueLookupTable LookupTableType { get; set; }
        /// <summary>
        /// ActualFixed is likewise separate from the wrapped Frozen property and carries no
        /// original-value or changed tracking.
        /// </summary>
        public bool ActualFixed { get; set; }
        public bool Selected { get; set; }
        public Guid ColID { get; set; }
        public int ColPosition { get; set; }

        /// <summary>
        /// Passes the model straight to the base wrapper and adds no setup of its own, so every
        /// wrapped property reads whatever the base exposes for that model.
        /// </summary>
        public FenvalixTemplateColumnVM(Fenvalix.Models.FenvalixTemplateColumn model)
            : base(model)
        {
        }

        /// <summary>
        /// Each wrapped property uses nameof for its key, so renaming a property also renames the
        /// key sent to GetValue, SetValue, GetOriginalValue and GetIsChanged. The three accessors
        /// for one property must keep using the same name to stay consistent.
        /// </summary>
        public string FieldName
        {
            get { return GetValue<string>(nameof(FieldName)); }
            set { SetValue(value, nameof(FieldName)); }
        }
        /// <summary>
        /// This is read-only and computed on each access, so it reflects the base's current record
        /// for FieldName rather than a value captured here.
        /// </summary>
        public string FieldNameOriginalValue => GetOriginalValue<string>(nameof(FieldName));
        public bool FieldNameIsChanged => GetIsChanged(nameof(FieldName));

        public string HeaderText
        {
            get { return GetValue<string>(nameof(HeaderText)); }
            set { SetValue(value, nameof(HeaderText)); }
        }
        public string HeaderTextOriginalValue => GetOriginalValue<string>(nameof(HeaderText));
        public bool HeaderTextIsChanged => GetIsChanged(nameof(HeaderText));

        public double HeaderAngle
        {
            get { return GetValue<double>(nameof(HeaderAngle)); }
            set { SetValue(value, nameof(HeaderAngle)); }
        }
        public double HeaderAngleOriginalValue => GetOriginalValue<double>(nameof(HeaderAngle));
        public bool HeaderAngleIsChanged => GetIsChanged(nameof(HeaderAngle));

        public double BaseHeight
        {
            get { return GetValue<double>(nameof(BaseHeight)); }
            set { SetValue(value, nameof(BaseHeight)); }
        }
        public double BaseHeightOriginalValue => GetOriginalValue<double>(nameof(BaseHeight));
        public bool BaseHeightIsChanged => GetIsChanged(nameof(BaseHeight));

        public double ExtendedHeight
        {
            get { return GetValue<double>(nameof(ExtendedHeight)); }
            set { SetValue(value, nameof(ExtendedHeight)); }
        }
        public double ExtendedHeightOriginalValue => GetOriginalValue<double>(nameof(ExtendedHeight));
        public bool ExtendedHeightIsChanged => GetIsChanged(nameof(ExtendedHeight));

        public bool IsExtendedHeader
        {
            get { return GetValue<bool>(nameof(IsExtendedHeader)); }
            set { SetValue(value, nameof(IsExtendedHeader)); }
        }
        public bool IsExtendedHeaderOriginalValue => GetOriginalValue<bool>(nameof(IsExtendedHeader));
        public bool IsExtendedHeaderIsChanged => GetIsChanged(nameof(IsExtendedHeader));

        public double ColumnWidth
        {
            get { return GetValue<double>(nameof(ColumnWidth)); }
            set { SetValue(value, nameof(ColumnWidth)); }
        }
        public double ColumnWidthOriginalValue => GetOriginalValue<double>(nameof(ColumnWidth));
        public bool ColumnWidthIsChanged => GetIsChanged(nameof(ColumnWidth));

        public bool Frozen
        {
            get { return GetValue<bool>(nameof(Frozen)); }
            set { SetValue(value, nameof(Frozen)); }
        }
        public bool FrozenOriginalValue => GetOriginalValue<bool>(nameof(Frozen));
        public bool FrozenIsChanged => GetIsChanged(nameof(Frozen));

        public bool IsVisible
        {
            get { return GetValue<bool>(nameof(IsVisible)); }
            set { SetValue(value, nameof(IsVisible)); }
        }
        public bool IsVisibleOriginalValue => GetOriginalValue<bool>(nameof(IsVisible));
        public bool IsVisibleIsChanged => GetIsChanged(nameof(IsVisible));

        public bool IsRepeating
        {
            get { return GetValue<bool>(nameof(IsRepeating)); }
            set { SetValue(value, nameof(IsRepeating)); }
        }
        public bool IsRepeatingOriginalValue => GetOriginalValue<bool>(nameof(IsRepeating));
        public bool IsRepeatingIsChanged => GetIsChanged(nameof(IsRepeating));
    }
}
