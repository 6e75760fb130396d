/*
 * A fixed-name "#text" node of type XmlNodeType.Text that keeps the value and source line number
 * given to its constructor.
 */
using System.Xml;

namespace Fenvalix.DataService
{
	public class GedcomText : IGedcomNode
	{
		private string val;
		private int iLineNumber;

		public int LineNumber
		{
			get { return iLineNumber; }
		}

		public string Name
		{
			get { return "#text"; }
		}

		public XmlNodeType NodeType
		{
			get { return XmlNodeType.Text; }
		}
		
		public string Value
		{
			get { return val; }
		}

		public GedcomText(string v, int lineno)
		{
			val = v;
			iLineNumber = lineno;
		}
	}
}
