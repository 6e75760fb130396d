/*
 * Plain property bag with no key attribute, holding field codes, a long value type, a source field
 * name, and sort settings stored as int.
 */
namespace Fenvalix.DataAccess
{
    public class CiteFieldModel
    {
        public long? FIELDDESCCODE { get; set; }

        public long? INFOTYPECODE { get; set; }

        public long? C3FIELDID { get; set; }

        public long VALUETYPE { get; set; }

        public string SRCFLDNAME { get; set; }

        public int SORTABLE { get; set; }

        public int SORTTYPE { get; set; }
    }
}
