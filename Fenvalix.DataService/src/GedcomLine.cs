/*
 * Holds the nodes parsed from one GEDCOM line in order and walks them with a single cursor that
 * starts on the first node, so Current is usable right after construction without calling
 * MoveNext.
 */
using System.Collections;

namespace Fenvalix.DataService
{
    public class GedcomLine
    {
        private int cursor;
        private int iLineNumber;
        private ArrayList nodes;

        public IGedcomNode Current
        {
            get
            {
                IGedcomNode returnValue;

                if (nodes.Count != 0)
                {
                    returnValue = (IGedcomNode)nodes[cursor];
                }
                else
                {
                    returnValue = null;
                }
                return returnValue;
            }
        }

        /// <summary>
        /// True when there are no nodes or the cursor sits on the last one, so EOF is already true
        /// while Current still returns that last node; with three nodes, EOF turns true after the
        /// second successful MoveNext.
        /// </summary>
        public bool EOF
        {
            get
            {
                if (nodes.Count == 0)
                {
                    return true;
                }
                return cursor == checked(nodes.Count - 1);
            }
        }

        public int LineNumber
        {
            get
            {
                return iLineNumber;
            }
            set
            {
                iLineNumber = value;
            }
        }

        public GedcomLine(int lineno)
        {
            cursor = 0;
            nodes = new ArrayList();
            iLineNumber = lineno;
        }

        public void Add(IGedcomNode node)
        {
            nodes.Add(node);
        }

        /// <summary>
        /// Advances only while a later node exists and never moves past the last, returning false
        /// there and on an empty line.
        /// </summary>
        public bool MoveNext()
        {
            bool returnValue;

            if (nodes.Count == 0)
            {
                returnValue = false;
            }
            else if (cursor != checked(nodes.Count - 1))
            {
                cursor = checked(cursor + 1);
                returnValue = true;
            }
            else
            {
                returnValue = false;
            }
            return returnValue;
        }
    }
}
