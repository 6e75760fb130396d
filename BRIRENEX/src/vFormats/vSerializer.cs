using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// The properties and sub components of one component, in the order they are written. A
    /// name that was never registered (an X- or other unknown property) is kept as vxProp items,
    /// so it is read and written back unchanged.
    /// </summary>
    public class vSerializer
    {
        private readonly List<KeyValuePair<string, object>> _items = new List<KeyValuePair<string, object>>();

        public string vComponentBegin { get; set; }

        public string vComponentEnd { get; set; }

        public KeyValuePair<string, object> this[string name]
        {
            get
            {
                int i = IndexOf(name);
                if (i < 0)
                {
                    Set(name, new vTypeCollection<vxProp> { PropertyName = name });
                    i = _items.Count - 1;
                }
                return _items[i];
            }
        }

        public vxProp[] xProperties
        {
            get { return _items.Select(i => i.Value).OfType<vTypeCollection<vxProp>>().SelectMany(c => c).ToArray(); }
        }

        private int IndexOf(string name)
        {
            return _items.FindIndex(i => string.Equals(i.Key, name, StringComparison.OrdinalIgnoreCase));
        }

        private void Set(string name, object holder)
        {
            int i = IndexOf(name);
            if (i < 0) _items.Add(new KeyValuePair<string, object>(name, holder));
            else _items[i] = new KeyValuePair<string, object>(name, holder);
        }

        public void Add(string name, vValueType type, bool isIterative, bool required, bool fillIfEmpty = false, int order = 0)
        {
            Set(name, Factory.CreateType(name, type, isIterative, required, fillIfEmpty, order));
        }

        public void Add<T>(string name, vValueType type, bool isIterative, bool required, bool fillIfEmpty, int order)
        {
            Set(name, Factory.CreateType<T>(name, type, isIterative, required, fillIfEmpty, order));
        }

        public void AddComponent(string name, object component)
        {
            Set(name, component);
        }

        /// <summary>
        /// Returns the holder registered under name; a holder of another type (or none) is
        /// replaced by a new empty one of type T.
        /// </summary>
        public T GetProperty<T>(string name) where T : class, IvType, new()
        {
            int i = IndexOf(name);
            T holder = i < 0 ? null : _items[i].Value as T;
            if (holder == null)
            {
                holder = new T { PropertyName = name };
                Set(name, holder);
            }
            return holder;
        }

        /// <summary>
        /// Empties every value and component and drops unknown properties.
        /// </summary>
        public void Cleanup()
        {
            _items.RemoveAll(i => i.Value is vTypeCollection<vxProp>);
            for (int i = 0; i < _items.Count; i++)
            {
                object value = _items[i].Value;
                if (value is ICloudIterative)
                    ((ICloudIterative)value).Clear();
                else if (value is IvProeprtyHolder)
                    ((IvProeprtyHolder)value).vProperties.Cleanup();
                else if (value is vTypeBase)
                {
                    var old = (IvType)value;
                    var fresh = (IvType)Activator.CreateInstance(value.GetType());
                    fresh.PropertyName = old.PropertyName;
                    fresh.Required = old.Required;
                    fresh.FillIfEmpty = old.FillIfEmpty;
                    fresh.Order = old.Order;
                    _items[i] = new KeyValuePair<string, object>(_items[i].Key, fresh);
                }
            }
        }

        public void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion)
        {
            if (!string.IsNullOrEmpty(vComponentBegin)) vUtility.AppendFolded(sb, vComponentBegin);
            foreach (KeyValuePair<string, object> item in _items)
                ((IvStreamWriter)item.Value).AppendToStringBuilder(sb, formatType, formatVersion);
            if (!string.IsNullOrEmpty(vComponentEnd)) vUtility.AppendFolded(sb, vComponentEnd);
        }
    }

    /// <summary>
    /// A vCard or vCalendar document that is read from and written to a stream.
    /// </summary>
    public abstract class vFormat : vComponentBase
    {
        public abstract void SaveToStream(Stream stream);

        public abstract void LoadFromStream(Stream stream);

        public abstract void InsertFromStream(Stream stream);

        public abstract void Clear();
    }

    /// <summary>
    /// Splits text into content lines, joining folded lines (a line break followed by a space or
    /// tab) and skipping blank lines.
    /// </summary>
    internal class vStringFormat : IDisposable
    {
        private readonly StringReader _reader;
        private string _next;

        public vStringFormat(string text)
        {
            _reader = new StringReader(text ?? "");
            _next = _reader.ReadLine();
        }

        public string ReadProperty()
        {
            while (_next != null && _next.Trim().Length == 0) _next = _reader.ReadLine();
            if (_next == null) return null;
            var line = new StringBuilder(_next);
            while ((_next = _reader.ReadLine()) != null && _next.Length > 0 && (_next[0] == ' ' || _next[0] == '\t'))
                line.Append(_next, 1, _next.Length - 1);
            return line.ToString();
        }

        public void Dispose()
        {
            _reader.Dispose();
        }
    }
}
