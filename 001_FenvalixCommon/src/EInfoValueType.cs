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
        AlphaNumeric,
        Code,
        Description,
        INTDATE,
        ISODATE,
        Bool,
        ChildType,
        DYNLIBPICKER,
        Edt_Date,
        Edt_LongText,
        Edt_Text,
        InfoTypeIndex,
        Lookup,
        Long,
        LookupId,
        LookupTable,
        LookupValue,
        MultiSelect,
        Num,
        OWNERTYPE,
        ShortText,
        Text,
        TextType,
        YesNo,
        Year,
        YesNoOption,
        eEmail,
        eLongText,
        Memo,
        ePhone,
        infoValueRef,
        integerValue,
        Decimal,
        IntType64,
        FloatType,
        DoubleType,
        PersonOrganizationList
    }
}
