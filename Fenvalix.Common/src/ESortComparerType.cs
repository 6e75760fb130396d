namespace Fenvalix.Common
{
    public enum ESortComparerType
    {
        /// <summary>
        /// Each name chooses a comparer. Boolean sorts TRUE before FALSE. EventDate keeps equal
        /// dates in their original order. The three FileSys sorts that order by type or size put
        /// folders ahead of files.
        /// </summary>
        Normal,				//  Standard (words, phrases, punctuation) format
        NumericTextAltID,   //  Detect AltID field as leading integer
        Year,				//  modified normal with special assumptions for starting point
        EventDate,			//  Sorts events by date and preserves order of like dates
        SubjectName,		//  Composite Surname/Given/Other Name sorts
        DateTime,			//  special support for date/time fields
        NumericTextID,      //  Detect ID field as leading integer  
        NumericTextUID,     //  Detect UID field as leading integer
        PackedDate,			//  Block of Ints (Left>Right) returned as a DateTime
        Boolean,			//  TRUE is less than FALSE
        NumericTextRIN,     //  Detect RIN field as leading integer
        FileSysItemType,    // Section folders to the top, with files and then other stuff.
        FileSysFileType,    // Order items by file extension
        FileSysDate,        // Order by file modified date/time
        FileSysSize,        // Order items by file size; folders showed first, with items
        Alpha,
        AlphaNumeric,
        AlphaNumericString,
        AlphabeticalDisplayText,
        Article,
        Default,
        DocumentIdentifier,
        IndividualIdentifier,
        Lookup,
        MappedNumericText,
        None,
        NumericCommaDecimalText,
        NumericDotDecimalText,
        NumericString,
        NumericStrings,
        NumericThousandCommaDecimalText,
        SCompE1E2E3Date,
        SCompEsfDates,
        SCompLocRin,
        SCompRINAF,
        SubjectFolder,
        TextA,
        TextU,
        NUMERICTEXT,
        STRING
    }
}
