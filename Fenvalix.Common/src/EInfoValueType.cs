using System.ComponentModel;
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
        , Button, // Trigger function from user interface click
        [Browsable(false)] AlphaNumeric,
        [Browsable(false)] Code,
        [Browsable(false)] Description,
        [Browsable(false)] INTDATE,
        [Browsable(false)] ISODATE,
        [Browsable(false)] ChildType,
        [Browsable(false)] DYNLIBPICKER,
        [Browsable(false)] Edt_LongText,
        [Browsable(false)] InfoTypeIndex,
        [Browsable(false)] LookupTable,
        [Browsable(false)] LookupValue,
        [Browsable(false)] MultiSelect,
        [Browsable(false)] Num,
        [Browsable(false)] OWNERTYPE,
        [Browsable(false)] Year,
        [Browsable(false)] YesNoOption,
        [Browsable(false)] eEmail,
        [Browsable(false)] eLongText,
        [Browsable(false)] Memo,
        [Browsable(false)] ePhone,
        [Browsable(false)] infoValueRef,
        [Browsable(false)] Decimal,
        [Browsable(false)] IntType64,
        [Browsable(false)] FloatType,
        [Browsable(false)] DoubleType,
        [Browsable(false)] PersonOrganizationList
    }
}
