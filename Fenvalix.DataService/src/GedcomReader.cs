using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace Fenvalix.DataService
{
    /// <summary>
    /// Reads a GEDCOM file line by line as an XML stream: a root element GEDCOM, one element per
    /// line named by its tag, and an end element when a later line returns to the same or a lower
    /// level. A record's own xref becomes the attribute "id", a pointer value the attribute
    /// "idref" and any other line value the attribute "value" (xrefs without their @ signs).
    /// The file is read in the character encoding given, or, when none is given, in the one its
    /// header names (1 CHAR).
    /// </summary>
    public class GedcomReader : XmlReader
    {
        private const string ROOT = "GEDCOM";

        private readonly string _fileName;
        private readonly XmlNameTable _nameTable = new NameTable();
        private StreamReader _reader;
        private ReadState _readState = ReadState.Initial;
        private int _lineNumber;

        // Nodes read but not yet returned, and the levels of the elements still open.
        private readonly Queue<IGedcomNode> _pending = new Queue<IGedcomNode>();
        private readonly Stack<int> _openLevels = new Stack<int>();
        private bool _rootClosed;

        private IGedcomNode _current;
        private List<GedcomAttribute> _attributes = new List<GedcomAttribute>();
        private int _attributeIndex = -1;
        private int _depth;
        private int _openDepth;

        public GedcomReader(string fileName, string charEncoding)
        {
            _fileName = fileName;
            Encoding encoding = string.IsNullOrEmpty(charEncoding)
                ? EncodingFromHeader(fileName)
                : EncodingFromName(charEncoding);
            var stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            _reader = new StreamReader(stream, encoding, true);
        }

        public string GetCurrentFilename()
        {
            return _fileName;
        }

        #region character encoding

        /// <summary>
        /// Maps a GEDCOM character set name to an encoding. ANSEL has no .NET encoding; it is read
        /// byte for byte as Latin-1, which keeps its ASCII part and every byte of the rest.
        /// </summary>
        public static Encoding EncodingFromName(string charEncoding)
        {
            string name = (charEncoding ?? "").Trim().ToUpperInvariant();
            switch (name)
            {
                case "":
                case "UTF-8":
                case "UTF8":
                    return new UTF8Encoding(false);
                case "UNICODE":
                case "UTF-16":
                case "UTF16":
                    return Encoding.Unicode;
                case "ASCII":
                case "ANSI":
                    return Encoding.GetEncoding(1252);
                case "IBMPC":
                case "IBM PC":
                case "IBM-PC":
                    return Encoding.GetEncoding(437);
                case "MACINTOSH":
                    return Encoding.GetEncoding(10000);
                case "ANSEL":
                    return Encoding.GetEncoding(28591);
            }
            try
            {
                return Encoding.GetEncoding(charEncoding.Trim());
            }
            catch (ArgumentException)
            {
                return Encoding.GetEncoding(28591);
            }
        }

        /// <summary>
        /// A byte order mark decides first; otherwise the value of the header's CHAR line, read
        /// before the first record after HEAD. Without either the file is read as UTF-8.
        /// </summary>
        private static Encoding EncodingFromHeader(string fileName)
        {
            using (var stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                byte[] bom = new byte[3];
                int n = stream.Read(bom, 0, 3);
                if (n >= 2 && bom[0] == 0xFF && bom[1] == 0xFE) return Encoding.Unicode;
                if (n >= 2 && bom[0] == 0xFE && bom[1] == 0xFF) return Encoding.BigEndianUnicode;
                if (n >= 3 && bom[0] == 0xEF && bom[1] == 0xBB && bom[2] == 0xBF) return new UTF8Encoding(false);
                // UTF-16 without a mark: the first character "0" comes with a zero byte.
                if (n >= 2 && bom[0] == '0' && bom[1] == 0) return Encoding.Unicode;
                if (n >= 2 && bom[0] == 0 && bom[1] == '0') return Encoding.BigEndianUnicode;

                stream.Position = 0;
                // The header itself is plain ASCII, so Latin-1 reads it in any 8-bit encoding.
                var reader = new StreamReader(stream, Encoding.GetEncoding(28591), false);
                string line;
                bool inHeader = false;
                while ((line = reader.ReadLine()) != null)
                {
                    string[] parts = line.Trim().Split(new[] { ' ', '\t' }, 3, StringSplitOptions.RemoveEmptyEntries);
                    if (parts.Length < 2) continue;
                    if (parts[0] == "0")
                    {
                        if (inHeader) break;
                        inHeader = parts[1].ToUpperInvariant() == "HEAD";
                        if (!inHeader) break;
                    }
                    else if (inHeader && parts[0] == "1" && parts[1].ToUpperInvariant() == "CHAR")
                    {
                        return EncodingFromName(parts.Length > 2 ? parts[2] : "");
                    }
                }
            }
            return new UTF8Encoding(false);
        }

        #endregion

        #region parsing

        /// <summary>
        /// Splits one line into its element and attributes: level, optional @xref@, tag and
        /// optional value. An empty line gives an empty GedcomLine.
        /// </summary>
        private GedcomLine ParseLine(string text, int lineNumber, out int level)
        {
            var line = new GedcomLine(lineNumber);
            level = -1;
            text = text.TrimStart(' ', '\t', '\uFEFF');
            if (text.Length == 0)
            {
                return line;
            }

            int pos = 0;
            string levelText = NextToken(text, ref pos);
            if (!int.TryParse(levelText, out level) || level < 0)
            {
                _readState = ReadState.Error;
                throw new XmlException("Invalid GEDCOM line: " + text, null, lineNumber, 1);
            }

            string xref = null;
            string tag = NextToken(text, ref pos);
            if (tag.StartsWith("@") && tag.EndsWith("@") && tag.Length > 2)
            {
                xref = tag.Trim('@');
                tag = NextToken(text, ref pos);
            }
            if (tag.Length == 0)
            {
                _readState = ReadState.Error;
                throw new XmlException("GEDCOM line without a tag: " + text, null, lineNumber, 1);
            }

            // One delimiter separates tag and value; the value keeps the rest as it stands.
            string value = pos < text.Length ? text.Substring(pos + 1) : "";

            line.Add(new GedcomElement(tag, lineNumber));
            if (xref != null)
            {
                line.Add(new GedcomAttribute("id", xref, lineNumber));
            }
            if (value.Length > 0)
            {
                if (value.Length > 2 && value[0] == '@' && value[value.Length - 1] == '@' && value[1] != '#' && value.IndexOf('@', 1) == value.Length - 1)
                {
                    line.Add(new GedcomAttribute("idref", value.Substring(1, value.Length - 2), lineNumber));
                }
                else
                {
                    line.Add(new GedcomAttribute("value", value.Replace("@@", "@"), lineNumber));
                }
            }
            return line;
        }

        private static string NextToken(string text, ref int pos)
        {
            while (pos < text.Length && (text[pos] == ' ' || text[pos] == '\t')) pos++;
            int start = pos;
            while (pos < text.Length && text[pos] != ' ' && text[pos] != '\t') pos++;
            return text.Substring(start, pos - start);
        }

        /// <summary>
        /// Reads lines until there are nodes to return: the end elements of the levels the line
        /// closes, then its element. At the end of the file the open elements and the root close.
        /// </summary>
        private bool FillPending()
        {
            while (_pending.Count == 0)
            {
                if (_rootClosed) return false;
                string text = _reader.ReadLine();
                if (text == null)
                {
                    _lineNumber++;
                    while (_openLevels.Count > 0)
                    {
                        _openLevels.Pop();
                        _pending.Enqueue(new GedcomEndElement(_lineNumber));
                    }
                    _pending.Enqueue(new GedcomEndElement(_lineNumber));
                    _rootClosed = true;
                    break;
                }
                _lineNumber++;
                int level;
                GedcomLine line = ParseLine(text, _lineNumber, out level);
                if (line.Current == null) continue;

                while (_openLevels.Count > 0 && _openLevels.Peek() >= level)
                {
                    _openLevels.Pop();
                    _pending.Enqueue(new GedcomEndElement(_lineNumber));
                }
                _openLevels.Push(level);
                do
                {
                    _pending.Enqueue(line.Current);
                }
                while (line.MoveNext());
            }
            return true;
        }

        #endregion

        #region XmlReader

        public override bool Read()
        {
            if (_readState == ReadState.Closed || _readState == ReadState.EndOfFile || _readState == ReadState.Error)
            {
                return false;
            }
            _attributeIndex = -1;
            _attributes = new List<GedcomAttribute>();

            if (_readState == ReadState.Initial)
            {
                _readState = ReadState.Interactive;
                _current = new GedcomElement(ROOT, 0);
                _depth = _openDepth++;
                return true;
            }

            if (!FillPending())
            {
                _current = null;
                _readState = ReadState.EndOfFile;
                return false;
            }
            _current = _pending.Dequeue();
            if (_current.NodeType == XmlNodeType.EndElement)
            {
                _openDepth--;
                _depth = _openDepth;
            }
            else
            {
                _depth = _openDepth++;
            }
            // The attributes of an element follow it in the queue.
            while (_current.NodeType == XmlNodeType.Element && _pending.Count > 0 && _pending.Peek().NodeType == XmlNodeType.Attribute)
            {
                _attributes.Add((GedcomAttribute)_pending.Dequeue());
            }
            return true;
        }

        public override void Close()
        {
            if (_reader != null)
            {
                _reader.Dispose();
                _reader = null;
            }
            _current = null;
            _readState = ReadState.Closed;
        }

        public override ReadState ReadState { get { return _readState; } }

        public override bool EOF { get { return _readState == ReadState.EndOfFile; } }

        private IGedcomNode CurrentNode
        {
            get { return _attributeIndex >= 0 ? _attributes[_attributeIndex] : _current; }
        }

        public override XmlNodeType NodeType
        {
            get { return CurrentNode == null ? XmlNodeType.None : CurrentNode.NodeType; }
        }

        public override string Name { get { return LocalName; } }

        public override string LocalName
        {
            get { return CurrentNode == null ? string.Empty : CurrentNode.Name; }
        }

        public override string NamespaceURI { get { return string.Empty; } }

        public override string Prefix { get { return string.Empty; } }

        public override bool HasValue { get { return CurrentNode != null && CurrentNode.Value != null; } }

        public override string Value
        {
            get { return CurrentNode == null ? string.Empty : (CurrentNode.Value ?? string.Empty); }
        }

        public override int Depth
        {
            get { return _attributeIndex >= 0 ? _depth + 1 : _depth; }
        }

        public override string BaseURI { get { return _fileName; } }

        public override bool IsEmptyElement { get { return false; } }

        public override int AttributeCount
        {
            get { return _attributeIndex >= 0 || NodeType == XmlNodeType.Element ? _attributes.Count : 0; }
        }

        public override string GetAttribute(int i)
        {
            if (i < 0 || i >= _attributes.Count) throw new ArgumentOutOfRangeException("i");
            return _attributes[i].Value;
        }

        public override string GetAttribute(string name)
        {
            foreach (var attribute in _attributes)
            {
                if (attribute.Name == name) return attribute.Value;
            }
            return null;
        }

        public override string GetAttribute(string name, string namespaceURI)
        {
            return string.IsNullOrEmpty(namespaceURI) ? GetAttribute(name) : null;
        }

        public override bool MoveToAttribute(string name)
        {
            for (int i = 0; i < _attributes.Count; i++)
            {
                if (_attributes[i].Name == name)
                {
                    _attributeIndex = i;
                    return true;
                }
            }
            return false;
        }

        public override bool MoveToAttribute(string name, string ns)
        {
            return string.IsNullOrEmpty(ns) && MoveToAttribute(name);
        }

        public override bool MoveToFirstAttribute()
        {
            if (_attributes.Count == 0) return false;
            _attributeIndex = 0;
            return true;
        }

        public override bool MoveToNextAttribute()
        {
            if (_attributeIndex + 1 >= _attributes.Count) return false;
            _attributeIndex++;
            return true;
        }

        public override bool MoveToElement()
        {
            if (_attributeIndex < 0) return false;
            _attributeIndex = -1;
            return true;
        }

        public override bool ReadAttributeValue()
        {
            return false;
        }

        public override XmlNameTable NameTable { get { return _nameTable; } }

        public override string LookupNamespace(string prefix)
        {
            return null;
        }

        public override void ResolveEntity()
        {
            throw new InvalidOperationException("A GEDCOM file has no entities.");
        }

        #endregion

        /// <summary>
        /// The element of one GEDCOM line, named by its tag.
        /// </summary>
        private class GedcomElement : IGedcomNode
        {
            private readonly string sName;
            private readonly int iLineNumber;

            public GedcomElement(string name, int lineNumber)
            {
                sName = name;
                iLineNumber = lineNumber;
            }

            public int LineNumber { get { return iLineNumber; } }

            public string Name { get { return sName; } }

            public XmlNodeType NodeType { get { return XmlNodeType.Element; } }

            public string Value { get { return null; } }
        }
    }
}
