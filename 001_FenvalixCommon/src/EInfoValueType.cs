namespace Fenvalix.Common
{
    //  Types are chosen to match the types from the database.
    public enum EInfoValueType
    {
        /// <summary>
        /// Types match the database column types, so keep this in step with the schema. Button is
        /// added after DateTime.
        /// </summary>
        String,      // [ ]	User enterable text
        Integer,    // [ ]	Integer only field
        Date,      // []	Restricted data format
        Boolean,    // []	Restricted ot (0/1, Yes/No etc.)
        Label,     // [ ]	Not User enterable (read only value or currently unused)
        LookupIndex,   //**	Singlevalue managed/required validated from a lookup ID field
        DateTime
        , Button // Trigger function from user interface click
    }
}
