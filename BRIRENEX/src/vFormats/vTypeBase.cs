using System;
using System.Collections.Generic;
using System.Text;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// A parameter of a property line, e.g. TYPE=work or a bare PREF.
    /// </summary>
    public class vParam
    {
        public string Name { get; set; }

        public string Value { get; set; }

        /// <summary>
        /// A required parameter is written even with an empty value (as its bare name).
        /// </summary>
        public bool Required { get; set; }

        public bool RenderIfEmpty
        {
            get { return Required; }
            set { Required = value; }
        }
    }

    /// <summary>
    /// Parameters of a property line; the name indexer adds a missing parameter, so it never
    /// returns null.
    /// </summary>
    public class vParamCollection : List<vParam>
    {
        public void Add(string name)
        {
            Add(new vParam { Name = name });
        }

        public vParam this[string name]
        {
            get
            {
                vParam param = Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
                if (param == null) Add(param = new vParam { Name = name });
                return param;
            }
        }
    }

    /// <summary>
    /// A single typed property value; Value holds the text as written, Encode/Decode convert
    /// between it and the typed members of the subclass.
    /// </summary>
    public abstract class vTypeBase : vPropertyBase, IvType, IvStreamWriter
    {
        public bool Required { get; set; }
        public bool FillIfEmpty { get; set; }
        public int Order { get; set; }
        public bool IsIterative { get { return false; } }
        public bool IsMultiLine { get; set; }

        public virtual vValueType ValueType { get { return vValueType.Unknown; } }

        public virtual void Encode(vCalenderVersion version) { }
        public virtual void Decode(vCalenderVersion version) { }
        public virtual void Encode(vCardVersion version) { }
        public virtual void Decode(vCardVersion version) { }

        public void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion)
        {
            if (formatType == vFormatType.vCard) Encode((vCardVersion)formatVersion);
            else Encode((vCalenderVersion)formatVersion);
            if (string.IsNullOrEmpty(Value) && !Required && !FillIfEmpty) return;
            vUtility.AppendFolded(sb, Text);
        }

        public bool IsComponent()
        {
            return false;
        }
    }

    /// <summary>
    /// A property that may occur many times; each line read adds one item.
    /// </summary>
    public class vTypeCollection<TvType> : List<TvType>, IvType, ICloudIterative, IvStreamWriter
        where TvType : vTypeBase, new()
    {
        public bool Required { get; set; }
        public bool FillIfEmpty { get; set; }
        public int Order { get; set; }
        public bool IsIterative { get { return true; } }
        public string Text { get; set; }
        public bool IsMultiLine { get; set; }
        public string PropertyName { get; set; }

        public virtual TvType Add()
        {
            var item = new TvType { PropertyName = PropertyName };
            Add(item);
            return item;
        }

        object ICloudIterative.Add()
        {
            return Add();
        }

        void ICloudIterative.Remove(object item)
        {
            Remove((TvType)item);
        }

        public void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion)
        {
            foreach (TvType item in this)
            {
                if (string.IsNullOrEmpty(item.PropertyName)) item.PropertyName = PropertyName;
                item.AppendToStringBuilder(sb, formatType, formatVersion);
            }
        }

        public bool IsComponent()
        {
            return false;
        }
    }
}
