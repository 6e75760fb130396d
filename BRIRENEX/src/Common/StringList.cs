/*
 * Keeps a list of text lines in which Add, Insert, the indexer setter and the string constructor
 * split multi-line input into one entry per line, so no entry holds a line break. Text joins the
 * entries with newlines, and CommaText renders or parses them as delimited, quote-escaped records
 * using Delimiter and QuoteChar. The load and save methods move the lines through streams or
 * files, saving in the encoding chosen by StorageEncoding. Add, Insert and the indexer are
 * declared with new, so the splitting only happens through a StringList reference.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using BRIRENEX.vFormats;

namespace BRIRENEX.Common
{
    public class StringList : List<string>
    {
        /// <summary>
        /// Only SaveToStream reads this; loading does not use it.
        /// </summary>
        private StorageEncoding _storageEncoding = StorageEncoding.Unicode;

        private char _delimiter = ',';
        private char _quoteChar = '"';

        public StringList()
        {
            
        }

        public StringList(string value)
        {
            Text = value;
        }

        public StorageEncoding StorageEncoding
        {
            get { return _storageEncoding; }
            set { _storageEncoding = value; }
        }

        public string DelimitedText { get; set; }

        public char Delimiter
        {
            get { return _delimiter; }
            set { _delimiter = value; }
        }

        public char QuoteChar
        {
            get { return _quoteChar; }
            set { _quoteChar = value; }
        }

        public string CommaText
        {
            get
            {
                StringBuilder s = new StringBuilder();
                int count = 0;

                foreach (string item in this)
                {
                    StringBuilder tempStr = new StringBuilder();
                    bool tempBool = false;
                    // Counted, not taken from s.Length, so leading empty entries keep their place.
                    if (count++ > 0) s.Append(Delimiter);
                    foreach (char tempChar in item)
                    {
                        // Quote characters are doubled in every field, but a field is wrapped in
                        // quotes only when it also holds the delimiter, e.g. a,b becomes "a,b"
                        // while say "hi" becomes say ""hi"" unwrapped.
                        if (tempChar == QuoteChar)
                        {
                            tempStr.Append(new char[] { QuoteChar, QuoteChar });
                        }
                        else
                        {
                            tempStr.Append(tempChar);
                        }

                        if (tempChar == Delimiter)
                            tempBool = true;
                    }

                    if (!tempBool)
                    {
                        s.Append(tempStr.ToString());
                    }
                    else
                    {
                        s.Append(QuoteChar.ToString() + tempStr.ToString() + QuoteChar.ToString());
                    }
                }

                return s.ToString();
            }

            set
            {
                // Each text line is parsed as one record and every field becomes an entry; fields
                // collect in tempList because the list cannot change while it is enumerated, then
                // replace the contents at the end.
                Text = value;
                List<string> tempList = new List<string>();
                
                foreach (string item in this)
                {
                    StringBuilder str = new StringBuilder();
                    bool isQuoted = false;
                    bool isLast = false;

                    for (int i = 0; i < item.Length; i++)
                    {
                        // Spaces are skipped while isLast is false, that is at the start of a
                        // field, so leading spaces are dropped but spaces after the first
                        // character are kept.
                        if (item[i] == ' ' && !isLast) continue;

                        // A doubled quote yields one literal quote anywhere in a field, and
                        // advancing i consumes the pair.
                        if (item[i] == QuoteChar && i < item.Length - 1 && item[i + 1] == QuoteChar)
                        {
                            str.Append(QuoteChar);
                            isLast = true;
                            i++;
                            if (i == item.Length - 1)
                            {
                                tempList.Add(str.ToString());
                            }
                            continue;
                        }

                        // A quote opens a quoted section only at a field's start; inside it, the
                        // delimiter is appended as data.
                        if (item[i] == QuoteChar && !isQuoted && !isLast)
                        {
                            isQuoted = true;
                            isLast = true;
                            continue;
                        }

                        if (item[i] == QuoteChar & isQuoted)
                        {
                            if (i == item.Length - 1)
                            {
                                tempList.Add(str.ToString());
                            }
                            isQuoted = false;
                            continue;
                        }

                        // An unquoted delimiter or the last character closes the field; a trailing
                        // delimiter adds no empty field, e.g. a, parses to just a, and an empty
                        // line adds no entry.
                        if (i == item.Length - 1 || item[i] == Delimiter)
                        {
                            if (!isQuoted)
                            {
                                if (i == item.Length - 1 && item[i] != Delimiter)
                                {
                                    str.Append(item[i]);
                                }
                                tempList.Add(str.ToString());
                                isLast = false;
                                str.Clear();
                                continue;
                            }
                        }
                        str.Append(item[i]);

                        if (i == item.Length - 1)
                        {
                            tempList.Add(str.ToString());
                        }
                        isLast = true;
                    }
                }

                Clear();
                foreach (string item in tempList) base.Add(item);
            }
        }

        public string Text
        {
            get
            {
                StringBuilder tempStr = new StringBuilder();
                for (int i = 0; i < Count; i++)
                {
                    string tempStr1 = this[i];
                    // Every entry but the last is followed by Environment.NewLine, so the result
                    // has no trailing line break.
                    if (Count == 1 || i == Count - 1)
                    {
                        tempStr.Append(tempStr1);
                    }
                    else
                    {
                        tempStr.AppendLine(tempStr1);
                    }
                }

                return tempStr.ToString();
            }

            set
            {
                Clear();

                // StringReader splits on \r, \n or \r\n, and a trailing line break adds no empty
                // entry, e.g. a\nb\n gives two entries.
                if (string.IsNullOrEmpty(value)) return;

                using (StringReader stringReader = new StringReader(value))
                {
                    string tempStr;
                    while ((tempStr = stringReader.ReadLine()) != null)
                    {
                        Add(tempStr);
                    }
                }
            }
        }

        public new string this[int index]
        {
            get
            {
                return base[index];
            }

            // The first line of value replaces the entry at index and each further line is
            // inserted after it; an empty string has no lines and leaves the entry unchanged.
            set
            {
                using (StringReader stringReader = new StringReader(value))
                {
                    string tempStr;
                    int i = 0;
                    while ((tempStr = stringReader.ReadLine()) != null)
                    {
                        if (i == 0)
                        {
                            base[index] = tempStr;
                        }
                        else
                        {
                            base.Insert(index + i, tempStr);
                        }
                        i++;
                    }
                }
            }
        }

        public virtual void LoadFromStream(Stream stream)
        {
            // Rewinds first, so the stream must be seekable, then replaces the current contents.
            stream.Position = 0;

            LoadFromStream(stream, false);
        }

        public virtual void LoadFromStream(Stream stream, bool append)
        {
            if (!append)
            {
                Clear();
            }

            // Disposing the StreamReader also closes the caller's stream; it reads UTF-8 unless a
            // byte-order mark says otherwise.
            using (TextReader textReader = new StreamReader(stream))
            {
                string tempStr;
                while ((tempStr = textReader.ReadLine()) != null)
                {
                    Add(tempStr);
                }
            }
        }

        public virtual void SaveToStream(Stream stream)
        {
            // Truncating first needs a seekable, writable stream and discards earlier content.
            stream.SetLength(0);

            Encoding tempEncoding;
            switch (StorageEncoding)
            {
                case StorageEncoding.AnsiString:
                    // ASCIIEncoding writes characters above 127 as question marks.
                    tempEncoding = new ASCIIEncoding();
                    break;

                case StorageEncoding.Utf8:
                    tempEncoding = new UTF8Encoding();
                    break;

                case StorageEncoding.Utf7:
                    tempEncoding = new UTF7Encoding();
                    break;

                case StorageEncoding.Unicode:
                    tempEncoding = new UnicodeEncoding();
                    break;

                case StorageEncoding.Utf32:
                    tempEncoding = new UTF32Encoding();
                    break;

                default:
                    throw new System.ArgumentOutOfRangeException();
            }

            // Every item, the last included, is followed by a line break, unlike the Text getter;
            // disposing the writer closes the caller's stream.
            using (TextWriter tw = new StreamWriter(stream, tempEncoding))
            {
                foreach (string item in this)
                {
                    tw.WriteLine(item);
                }
            }
        }

        public virtual void SaveToFile(string fileName)
        {
            // FileMode.Create creates or truncates the file, and FileShare.None keeps others from
            // opening it while saving.
            using (Stream stream = new FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None))
            {
                SaveToStream(stream);
            }
        }

        public virtual void LoadFromFile(string fileName)
        {
            // Goes through the one-argument LoadFromStream, so the file replaces the current
            // contents rather than appending.
            using (Stream stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                LoadFromStream(stream);
            }
        }

        /// <summary>
        /// Lines of value go in at consecutive positions from index, keeping their order; unlike
        /// Add, an empty string inserts nothing.
        /// </summary>
        public new void Insert(int index, string value)
        {
            using (StringReader stringReader = new StringReader(value))
            {
                string tempStr;
                int tempIndex = 0;
                while ((tempStr = stringReader.ReadLine()) != null)
                {
                    base.Insert(index + tempIndex, tempStr);
                    tempIndex++;
                }
            }
        }

        public new void Add(string value)
        {
            // A null or empty value still adds one empty entry, which keeps blank lines from
            // LoadFromStream and Text in place.
            if (string.IsNullOrEmpty(value))
            {
                base.Add("");
                return;
            }

            using (StringReader stringReader = new StringReader(value))
            {
                string tempStr;
                while ((tempStr = stringReader.ReadLine()) != null)
                {
                    base.Add(tempStr);
                }
            }
        }

    }

}
