/*
 * Base class for GEDCOM objects that know their level number and render themselves as GEDCOM text
 * through Print, which subclasses override. The protected helpers format a single
 * level-label-value line, join the output of a list of child objects, add source citations one
 * level below the object, and break long text into CONT and CONC lines whose pieces stay within
 * 248 UTF-8 bytes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService
{

    public class cGEDObject
    {
        #region Public Properties

        /// <summary>
        /// Level of this object's own line; the helpers place children at this level plus one.
        /// </summary>
        protected int _level { get; set; }

        public int Level { get { return _level; } }

        #endregion

        #region Constructors

        public cGEDObject()
        {
            _level = 0;
        }

        public cGEDObject(int pLevel)
        {
            _level = pLevel;
        }

        #endregion

        /// <summary>
        /// Creates the list when it is null, which is why it is passed by ref, and returns the
        /// index of the new citation; with three citations already present the result is 3.
        /// </summary>
        protected int _AddSourceCitation(string pSourceID, ref List<cGedcomSourceCitation> SourceCitation)
        {


            if (SourceCitation == null)
            {
                SourceCitation = new List<cGedcomSourceCitation>();
            }

            // Compared by runtime type name, so only an object whose class is exactly
            // cGedcomEventDetail puts its citation on its own level rather than one deeper.
            if (this.GetType().Name != (@"cGedcomEventDetail"))
            {
                SourceCitation.Add(new cGedcomSourceCitation(checked(_level + 1), pSourceID));
            }
            else
            {//The Citation Event Details Description does not have a Source Level 2 level tag
                SourceCitation.Add(new cGedcomSourceCitation(_level, pSourceID));

            }

            return checked(SourceCitation.Count - 1);
        }

        /// <summary>
        /// Gives "level label value" plus CRLF, such as "2 NOTE text", or an empty string when the
        /// value is null or empty, so callers can append the result for optional tags without
        /// checking first.
        /// </summary>
        protected string _printLabelValue(int pLevel, string pLabel, string pValue)
        {

            if (pValue != null)
            {
                return pValue.Length <= 0 ? "" : pLevel + " " + pLabel + " " + pValue + "\r\n";
            }

            return "";
        }

        /// <summary>
        /// Appends each item's Print output in order; every item must be a cGEDObject or the cast
        /// throws, and a null list gives an empty builder.
        /// </summary>
        protected StringBuilder _printList(IEnumerable pList)
        {
            IEnumerator enumerator = null;
            StringBuilder lsbBuilder = new StringBuilder();

            if (pList != null)
            {
                try
                {
                    enumerator = pList.GetEnumerator();
                    while (enumerator.MoveNext())
                    {
                        cGEDObject lItem = (cGEDObject)enumerator.Current;
                        lsbBuilder.Append(lItem.Print());
                    }
                }
                finally
                {
                    if (enumerator is IDisposable)
                    {
                        (enumerator as IDisposable).Dispose();
                    }
                }
            }
            return lsbBuilder;
        }

        /// <summary>
        /// Splits text into consecutive pieces whose UTF-8 size is at most maxBytes and never
        /// separates a surrogate pair; 300 ASCII characters with the default 248 give pieces of 248
        /// and 52 characters, and an empty string gives an empty list.
        /// </summary>
        private List<string> SplitUtf8Segments(string input, int maxBytes = 248)
        {
            if (input == null) throw new ArgumentNullException(nameof(input));
            if (maxBytes <= 0) throw new ArgumentOutOfRangeException(nameof(maxBytes), "maxBytes must be positive.");

            Encoding enc = Encoding.UTF8;
            var result = new List<string>();

            int charIndex = 0; // index into input (char-based)
            while (charIndex < input.Length)
            {
                // We'll grow a candidate substring one character at a time
                int charsInSegment = 0;
                int bytesInSegment = 0;

                while (charIndex + charsInSegment < input.Length)
                {
                    // Get the next char (or surrogate pair)
                    char c = input[charIndex + charsInSegment];
                    int addedChars = 1;
                    int addedBytes;

                    // If this char is a high surrogate, we must include its low surrogate
                    if (char.IsHighSurrogate(c) && charIndex + charsInSegment + 1 < input.Length && char.IsLowSurrogate(input[charIndex + charsInSegment + 1]))
                    {
                        addedChars = 2;
                        addedBytes = enc.GetByteCount(new char[] { c, input[charIndex + charsInSegment + 1] });
                    }
                    else
                    {
                        addedBytes = enc.GetByteCount(new char[] { c });
                    }

                    // If there's room, include it
                    if (bytesInSegment + addedBytes <= maxBytes)
                    {
                        // Reached only when the character fits; one that would overflow starts the
                        // next piece instead, so a three-byte character after 247 bytes moves
                        // whole to the next segment.
                        bytesInSegment += addedBytes;
                        charsInSegment += addedChars;
                        continue;
                    }

                    // otherwise stop: this character(s) cannot be added
                    break;
                }

                // Now we have a char-range [charIndex .. charIndex+charsInSegment)
                string segment = input.Substring(charIndex, charsInSegment);
                result.Add(segment);

                charIndex += charsInSegment;
            }

            return result;
        }

        /// <summary>
        /// Trims the text and treats each CR, with an optional following LF, as a line break; the
        /// first line goes out with the given level and label, later lines as level+1 CONT, and
        /// pieces past 248 bytes as level+1 CONC. For level 1 NOTE and "ab\r\ncd" the output is "1
        /// NOTE ab" then "2 CONT cd".
        /// </summary>
        protected StringBuilder _printLongText(int pLevel, string pLabel, string pValue)
        {
            System.Text.StringBuilder lsbBuilder = new System.Text.StringBuilder();

            if (pValue != null)
            {
                var liSegsize = 0;
                string lsNotes = pValue.Trim();
                if (lsNotes.Length > 0)
                {
                    string[] laNotes = lsNotes.Split(new char[] { '\r' });
                    for (int liLine = 0, loopTo = laNotes.GetUpperBound(0); liLine <= loopTo; liLine = checked(liLine + 1))
                    {
                        if (laNotes[liLine].StartsWith("\n"))
                        {
                            laNotes[liLine] = laNotes[liLine].Substring(1);
                        }
                    }
                    string lsLevelLabel = pLabel;
                    int liCurrLevel = pLevel;
                    int liNextLevel = checked(pLevel + 1);
                    string lsLine;
                    foreach (string loopTo1 in laNotes)
                    {
                        lsLine = loopTo1;
                        liSegsize = 248;
                        var lslineSegs = SplitUtf8Segments(lsLine, liSegsize);
                        if (lslineSegs.Count > 1)
                        {
                            lsbBuilder.AppendLine(liCurrLevel + " " + lsLevelLabel + " " + lslineSegs[0]);
                            for (int liSeg = 1; liSeg < lslineSegs.Count; liSeg++)
                            {
                                lsbBuilder.AppendLine(liNextLevel + " CONC " + lslineSegs[liSeg]);
                            }
                        }
                        else
                        {
                            // An empty line, as from two breaks in a row, gives no segments but
                            // still writes a line, so the blank line survives in the output.
                            if (lslineSegs.Count>0)
                                lsbBuilder.AppendLine(liCurrLevel + " " + lsLevelLabel + " " + lslineSegs[0]);
                            else
                                lsbBuilder.AppendLine(liCurrLevel + " " + lsLevelLabel + " " + " ");
                        }

                        liCurrLevel = liNextLevel;
                        lsLevelLabel = "CONT";
                    }
                }
            }

            return lsbBuilder;
        }

        /// <summary>
        /// Base objects render nothing; _printList depends on subclasses overriding this.
        /// </summary>
        public virtual StringBuilder Print()
        {
            return new System.Text.StringBuilder();
        }

    }
}
