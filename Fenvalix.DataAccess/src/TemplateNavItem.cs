/*
 * Flat class with no key attribute that carries TEMPLATE's title, code, show, sort order, help
 * text, group code and default columns, plus GRIDCOLUMNS and COMPOSITECOLUMNS strings that
 * TEMPLATE does not have.
 */
namespace Fenvalix.DataAccess
{
    public class TemplateNavItem
    {
        public string TITLE { get; set; }
        public long TEMPLATECODE { get; set; }
        public short SHOW { get; set; }
        public int SORTORDER { get; set; }
        public string HELPTEXT { get; set; }
        public long? TEMPLATEGROUPCODE { get; set; }

        public string DEFAULTCOLUMNS { get; set; }

        public string GRIDCOLUMNS { get; set; }

        public string COMPOSITECOLUMNS { get; set; }
    }
}
