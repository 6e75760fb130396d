/*
 * Marks where an element closes in the parsed node stream and carries only its line number; it has
 * the fixed name "#endelement", a null value and XmlNodeType.EndElement, so consumers tell it
 * apart by node type.
 */
namespace Fenvalix.DataService
{
    public class GedcomEndElement : IGedcomNode
    {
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
                return "#endelement";
            }
        }

        public System.Xml.XmlNodeType NodeType
        {
            get
            {
                return System.Xml.XmlNodeType.EndElement;
            }
        }

        public string Value
        {
            get
            {
                return null;
            }
        }

        public GedcomEndElement(int lineno)
        {
            iLineNumber = lineno;
        }
    }
}
