/*
 * Enumerations for the v-format code: component kinds, loading sections, format and version
 * choices, and text encodings.
 */
using System;

namespace BRIRENEX.vFormats
{
    internal enum IvComponentType
    {
        vContact,
        vEvent,
        vTodo,
        vJournal,
        vFreeBusy,
        vCalendar
    }

    /// <summary>
    /// Sections are bits, so TimeZone|Standard, value 3, marks two sections at once.
    /// </summary>
    [Flags]
    internal enum EventLoadingSection
    {
        None = 0,
        TimeZone = 1,
        Standard = 2,
        Event = 4,
        DayLight = 8,
        Calendar = 16,
        Alarm = 32
    }
    
    public enum vFormatType
    {
        vCalendar,
        vCard
    }
   

    public enum StorageEncoding
    {
        AnsiString,
        Utf8,
        Utf7,
        Unicode,
        Utf32
    }

    public enum vCalenderVersion
    {
        v1,
        v2
    }

    /// <summary>
    /// vNone is zero, so an unset vCardVersion reads vNone.
    /// </summary>
    public enum vCardVersion
    {        
        vNone,
        v21,
        v30,
        v40
    }

    internal enum vInterpreterAddMode
    {
        Name,
        Params
    }
}
