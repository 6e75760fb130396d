/*
 * Immutable attribute node for one parsed GEDCOM line: the constructor fixes its name, value and
 * source line number, and it always reports XmlNodeType.Attribute so readers can treat it like an
 * XML attribute.
 */
using System;

namespace Fenvalix.DataService
{
    public class GedcomAttribute : IGedcomNode
    {
        private string sName;
        private string sVal;
        private int iLineNumber;

        public int LineNumber
        {
            get
            {
                return iLineNumber;
            }
        }

        public string Name
        {
            get
            {
                return sName;
            }
        }

        /// <summary>
        /// Constant, so callers can branch on node kind the same way they would with an XmlReader.
        /// </summary>
        public System.Xml.XmlNodeType NodeType
        {
            get
            {
                return System.Xml.XmlNodeType.Attribute;
            }
        }

        public string Value
        {
            get
            {
                return sVal;
            }
        }

        public GedcomAttribute(string name, string val, int lineNumber)
        {
            sName = name;
            sVal = val;
            iLineNumber = lineNumber;
        }
    }
}
