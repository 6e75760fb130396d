/*
 * Static lookup tables and helpers for genealogy date records. They map date types, sources,
 * calendars, languages and modifiers between enum values and the short codes stored in a
 * fixed-width date string, and they recognise month names, modifier keywords and phrase words in
 * text typed by a user. The Map* methods turn an enum into its code. The MapCode* methods join a
 * code and a version into a "code-version" key and fall back to a default when the key is missing.
 * Month helpers cut names out of fixed-width padded strings for each language instead of using
 * culture data, while IsMonth, IsModifier and IsPrefixPhrase scan the keyword strings to classify
 * parts of a date; getSortDate separately derives a yyyyMMdd-style sort key from free text, and
 * DoubleDateMatch checks the second year of a double date. All state is static; the dictionaries
 * are only read after initialisation, and the one lazily built Hashtable is handed out as the same
 * instance on every call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Globalization;

namespace Fenvalix.Common
{
    /// <summary>
    /// Every member is static, so these tables are shared by the whole process. The Pos arrays are
    /// public, mutable int arrays, so writing to one of their elements changes the layout every
    /// caller sees.
    /// </summary>
    public static class ClzDateResources
    {
        #region Constants

        //--------------------------------------------------
        // Byte position and length of date elements:
        // Actual position of date element in byte array
        //--------------------------------------------------
        public static int[] PosSort = { 1, 9 };
        /// <summary>
        /// Each Pos array is {start, length} for one field of the packed date string. Every start
        /// equals the previous start plus its length, so the fields tile positions 1 to 100 with no
        /// gap or overlap: PosSort 1+9 gives PosVersion 10, then 10+2 gives PosBC1 12, and
        /// PosString 44+57 ends at 100. Changing any length means shifting every later start.
        /// PosVersion is two wide, the width of ClzDateVersion "01".
        /// </summary>
        public static int[] PosVersion = { 10, 2 };
        public static int[] PosBC1 = { 12, 1 };
        /// <summary>
        /// PosYear1 and PosYear2 are four wide and the month and day slots two wide, the same
        /// widths as the yyyy, MM and dd parts of the key that getSortDate builds.
        /// </summary>
        public static int[] PosYear1 = { 13, 4 };
        public static int[] PosMonth1 = { 17, 2 };
        public static int[] PosDay1 = { 19, 2 };
        public static int[] PosDouble1 = { 21, 1 };
        /// <summary>
        /// PosMod1 and PosMod2 are two wide, which fits the two-digit modifier codes that
        /// MapModifier returns, from "00" up to "73".
        /// </summary>
        public static int[] PosMod1 = { 22, 2 };
        public static int[] PosBC2 = { 24, 1 };
        public static int[] PosYear2 = { 25, 4 };
        public static int[] PosMonth2 = { 29, 2 };
        public static int[] PosDay2 = { 31, 2 };
        public static int[] PosDouble2 = { 33, 1 };
        public static int[] PosMod2 = { 34, 2 };
        /// <summary>
        /// One character is enough for the single-digit calendar codes "0" to "4" in
        /// _MapDateCalendar; PosType likewise fits the type codes "0" to "5" from MapType.
        /// </summary>
        public static int[] PosCalendar = { 36, 1 };
        public static int[] PosType = { 37, 1 };
        /// <summary>
        /// PosLanguage, PosModifier and PosSource are two wide to hold codes such as "08" from
        /// MapLanguage, "73" from MapModifier and "06" from MapSource.
        /// </summary>
        public static int[] PosLanguage = { 38, 2 };
        public static int[] PosModifier = { 40, 2 };
        public static int[] PosSource = { 42, 2 };
        public static int[] PosString = { 44, 57 };




        //--------------------------------------------------
        // Date Builder Dictionaries
        //--------------------------------------------------

        //--------------------------------------------------
        // Date Type:
        // GetDateType - EDateType/string (default 0)
        // GetDateTypeCode - string/EDateType (default dtText)
        //--------------------------------------------------
        private static Dictionary<EDateType, string> _MapDateType = new Dictionary<EDateType, string>()
        {
            { EDateType.dtText, "0" },
            { EDateType.dtSingle, "1" },
            { EDateType.dtPeriod, "2" },
            { EDateType.dtRange, "3" },
            { EDateType.dtPhrase, "4" },
            { EDateType.dtQuarter, "5" }
        };

        /// <summary>
        /// Reverse of _MapDateType, keyed by the type code, a hyphen and a two-character version,
        /// as MapCodeType builds it. Only version "01" keys exist, so any other version, or a code
        /// outside "0" to "5", falls through to MapCodeType's default.
        /// </summary>
        private static Dictionary<string, EDateType> _MapDateTypeCode = new Dictionary<string, EDateType>()
        {
            { "0-01", EDateType.dtText },
            { "1-01", EDateType.dtSingle },
            { "2-01", EDateType.dtPeriod },
            { "3-01", EDateType.dtRange },
            { "4-01", EDateType.dtPhrase },
            { "5-01", EDateType.dtQuarter }
        };



        //--------------------------------------------------
        // Date Source:
        // GetDateSource - EDateSource/string (default 0)
        // GetDateSourceCode - string/EDateSource (default dsFenvalix)
        //--------------------------------------------------
        private static Dictionary<EDateSource, string[]> _MapDateSource = new Dictionary<EDateSource, string[]>()
        {
            { EDateSource.dsUser, new string[] {"00", "User" } },
            { EDateSource.dsFenvalix, new string[] {"01", "Fenvalix" } },
            { EDateSource.dsGEDCOM, new string[] {"02", "GEDCOM" } },
            { EDateSource.dsLegacy, new string[] {"03", "Legacy"} },
            { EDateSource.dsRM, new string[] {"04", "RootsMagic"} },
            { EDateSource.dsFH, new string[] {"05", "FamilyHistorian"} },
            { EDateSource.dsFTM, new string[] { "06", "FamilyTreeMaker" } }
        };

        /// <summary>
        /// Keys are the two-digit source codes from _MapDateSource joined with version "01".
        /// MapCodeSource reads this map and, on a miss, returns the source whose code is "01".
        /// </summary>
        private static Dictionary<string, EDateSource> _MapDateSourceCode = new Dictionary<string, EDateSource>()
        {
            { "00-01", EDateSource.dsUser },
            { "01-01", EDateSource.dsFenvalix },
            { "02-01", EDateSource.dsGEDCOM },
            { "03-01", EDateSource.dsLegacy },
            { "04-01", EDateSource.dsRM },
            { "05-01", EDateSource.dsFH },
            { "06-01", EDateSource.dsFTM }
        };




        //--------------------------------------------------
        // Date Calendar:
        // GetDateCalendar - EDateCalender (default dcGregorian)
        // GetDateCalendarCode - string/EDateCalendar (default dcGregorian)
        //--------------------------------------------------
        private static Dictionary<EDateCalendar, string[]> _MapDateCalendar = new Dictionary<EDateCalendar, string[]>()
        {
            { EDateCalendar.dcUnknown, new string[] { "0", "Unknown" , "@#DGREGORIAN@" } },
            { EDateCalendar.dcGregorian, new string[] { "1", "Gregorian" , "@#DGREGORIAN@" } },
            { EDateCalendar.dcJulian, new string[] { "2", "Julian", "@#DJULIAN@" } },
            { EDateCalendar.dcFrench, new string[] { "3", "French", "@#DFRENCH R@" } },
            { EDateCalendar.dcHebrew, new string[] { "4", "Hebrew", "@#DHEBREW@" } }
        };

        /// <summary>
        /// Keyed "code-version" like the other code maps. Each _MapDateCalendar row is {code,
        /// display name, GEDCOM calendar escape}; GetCalendarName returns element 1, and dcUnknown
        /// carries the same escape as dcGregorian.
        /// </summary>
        private static Dictionary<string, EDateCalendar> _MapDateCalendarCode = new Dictionary<string, EDateCalendar>()
        {
            {"0-01", EDateCalendar.dcUnknown},
            {"1-01", EDateCalendar.dcGregorian},
            {"2-01", EDateCalendar.dcJulian},
            {"3-01", EDateCalendar.dcFrench},
            {"4-01", EDateCalendar.dcHebrew}
        };

        //--------------------------------------------------
        // Date Languages
        // GetDateLanguage - EDateLanguage/string (default dlEnglish)
        // GetDateLanguageCode - string/EDateLanguage (default dlEnglish)
        //--------------------------------------------------
        public const int MonthAbbrLen = 6;
        /// <summary>
        /// Month tables are fixed-width strings: month n starts at (n-1) times the slot width, 6
        /// for abbreviations and 12 for full names. With a width of 12, "march" occupies positions
        /// 24 to 35 of a name string. MonthNameLen also serves as the month-count bound (12) in
        /// GetMonthAbbr, GetMonthName and GetMonthNumByName.
        /// </summary>
        public const int MonthNameLen = 12;
        /// <summary>
        /// Each abbreviation string is twelve 6-character slots, 72 characters in all. Every slot
        /// must stay padded to exactly six, because one missing or extra character shifts every
        /// later month. Abbreviations must also stay at most five characters long, so that IsMonth
        /// can find a trailing space after each one.
        /// </summary>
        public const string MonthAbbrEN = "jan   feb   mar   apr   may   jun   jul   aug   sep   oct   nov   dec   ";
        public const string MonthAbbrNO = "jan   feb   mar   apr   mai   jun   jul   aug   sep   okt   nov   des   ";
        public const string MonthAbbrFR = "Janv  Fév   Mars  Avr   Mai   Juin  Juil  Août  Sept  Oct   Nov   Déc   ";
        public const string MonthAbbrNL = "Jan   Feb   Mrt   Apr   Mei   Jun   Jul   Aug   Sep   Okt   Nov   Dec   ";
        public const string MonthAbbrES = "Ene   Feb   Mar   Abr   May   Jun   Jul   Ago   Sep   Oct   Nov   Dic   ";
        public const string MonthAbbrDE = "Jan   Feb   Mär   Apr   Mai   Jun   Jul   Aug   Sep   Okt   Nov   Dez   ";
        public const string MonthAbbrDA = "jan   feb   mar   apr   maj   jun   jul   aug   sep   okt   nov   dec   ";
        public const string MonthAbbrFI = "Tam   Hel   Maa   Huh   Tou   Kes   Hei   Elo   Syy   Lok   Mar   Jou   ";
        public const string MonthAbbrSV = "jan   feb   mar   apr   maj   jun   jul   aug   sep   okt   nov   dec   ";

        /// <summary>
        /// Each name string is twelve 12-character slots, 144 characters. The longest name,
        /// "septiembre", takes 10. A name must not exceed 11 characters: IsMonth matches the value
        /// followed by a space, and a name that filled its slot would run straight into the next
        /// month.
        /// </summary>
        public const string MonthNameEN = "january     february    march       april       may         june        july        august      september   october     november    december    ";
        public const string MonthNameNO = "januar      februar     mars        april       mai         juni        juli        august      september   oktober     november    desember    ";
        public const string MonthNameFR = "janvier     février     mars        avril       mai         juin        juillet     août        septembre   octobre     novembre    décembre    ";
        public const string MonthNameNL = "januari     februari    maart       april       mei         juni        juli        augustus    september   oktober     november    december    ";
        public const string MonthNameES = "enero       febrero     marzo       abril       mayo        junio       julio       agosto      septiembre  octubre     noviembre   diciembre   ";
        public const string MonthNameDE = "Januar      Februar     März        April       Mai         Juni        Juli        August      September   Oktober     November    Dezember    ";
        public const string MonthNameDA = "januar      februar     marts       april       maj         juni        juli        august      september   oktober     november    december    ";
        public const string MonthNameFI = "tammikuu    helmikuu    maaliskuu   huhtikuu    toukokuu    kesäkuu     heinäkuu    elokuu      syyskuu     lokakuu     marraskuu   joulukuu    ";
        public const string MonthNameSV = "januari     februari    mars        april       maj         juni        juli        augusti     september   oktober     november    december    ";

        /// <summary>
        /// Each row is {two-digit code, display name, full-name table, abbreviation table}.
        /// GetMonthName indexes columns 2 and 3 directly, and MapLanguage and GetLanguageName read
        /// columns 0 and 1.
        /// </summary>
        private static Dictionary<EDateLanguage, string[]> _MapDateLanguage = new Dictionary<EDateLanguage, string[]>()
        {
            { EDateLanguage.dlEnglish, new string[] { "00", "English" , MonthNameEN, MonthAbbrEN } },
            { EDateLanguage.dlNorwegian, new string[] { "01", "Norwegian", MonthNameNO, MonthAbbrNO } },
            { EDateLanguage.dlFrench, new string[] { "02", "French", MonthNameFR, MonthAbbrFR } },
            { EDateLanguage.dlDutch, new string[] { "03", "Dutch", MonthNameNL, MonthAbbrNL } },
            { EDateLanguage.dlSpanish, new string[] { "04", "Spanish", MonthNameES, MonthAbbrES } },
            { EDateLanguage.dlGerman, new string[] { "05", "German", MonthNameDE, MonthAbbrDE } },
            { EDateLanguage.dlDanish, new string[] { "06", "Danish", MonthNameDA, MonthAbbrDA } },
            { EDateLanguage.dlFinnish, new string[] { "07", "Finnish", MonthNameFI, MonthAbbrFI } },
            { EDateLanguage.dlSwedish, new string[] { "08", "Swedish", MonthNameSV, MonthAbbrSV } }
        };

        /// <summary>
        /// Reverse language map keyed "code-version", read by MapCodeLanguage, which falls back to
        /// English for any key not listed.
        /// </summary>
        private static Dictionary<string, EDateLanguage> _MapDateLanguageCode = new Dictionary<string, EDateLanguage>()
        {
            {"00-01", EDateLanguage.dlEnglish},
            {"01-01", EDateLanguage.dlNorwegian},
            {"02-01", EDateLanguage.dlFrench},
            {"03-01", EDateLanguage.dlDutch },
            {"04-01", EDateLanguage.dlSpanish },
            {"05-01", EDateLanguage.dlGerman },
            {"06-01", EDateLanguage.dlDanish },
            {"07-01", EDateLanguage.dlFinnish },
            {"08-01", EDateLanguage.dlSwedish }
        };



        //--------------------------------------------------
        // Date Regular Expressions and Version
        //--------------------------------------------------
        public const string RegExp_BC = "[^A-Z]B\\.? ?C[^A-Z]";            //" B?C. |B?C  |B.C.| B.C "
        /// <summary>
        /// Like RegExp_BC, this pattern needs a non-letter on both sides and matches upper case
        /// only, unless the caller passes RegexOptions, so "AD" at the very start or end of a
        /// string fails unless padded, e.g. with spaces.
        /// </summary>
        public const string RegExp_AD = "[^A-Z]A\\.? ?D[^A-Z]";            //" A?D. |A?D  |A.D.| A.D " 
        /// <summary>
        /// Two-digit alternatives come first, so "31" is taken whole instead of stopping at "3".
        /// The pattern is not anchored, so "05" still matches through its "5".
        /// </summary>
        public const string RegExp_Day = "(3[01]|[12][0-9]|[1-9])";       // 31-28, 1-9
        /// <summary>
        /// Accepts any four digits, including ones with a leading zero such as "0850". Because it
        /// is not anchored, it also matches the first four digits of a longer run.
        /// </summary>
        public const string RegExp_Year = "[0-9]{4}";                     // 1000-9999
        /// <summary>
        /// Matching is case-sensitive and expects capitalised English. .NET tries alternatives left
        /// to right, so against "January" the shorter "Jan" matches first unless something after
        /// the group forces the engine to backtrack.
        /// </summary>
        public const string RegExp_MonthName = "(Jan|January|Feb|February|Mar|March|Apr|April|May|May|Jun|June|Jul|July|Aug|August|Sep|September|Oct|October|Nov|November|Dec|December)";
        /// <summary>
        /// Requires two digits, so single-digit months must carry a leading zero: "03" matches
        /// whole, while a bare "3" does not match.
        /// </summary>
        public const string RegExp_MonthNum = "(0[1-9]|1[0-2])";
        /// <summary>
        /// Version suffix used in every "code-version" key of the reverse maps. All of them list
        /// only "-01" entries, and it fits the two-character PosVersion slot.
        /// </summary>
        public const string ClzDateVersion = "01";

        //--------------------------------------------------
        //  Date Modifiers Codes:
        // GetDateModifier - EDateModifier/string (default dmNone)
        // GetDateModifierCode - string/EDateModifier (default dmNone)
        //--------------------------------------------------
        private static Dictionary<EDateModifier, string> _MapDateModifier = new Dictionary<EDateModifier, string>()
        {
            { EDateModifier.dmNone, "00" },                 // No Modifier", 0},
            { EDateModifier.dmExact, "01" },                // Exact", 1}, Gregorian is assumed although the date may have been recorded in another calendar system.
            { EDateModifier.dmAbout, "02" },                // "About", 2},
            { EDateModifier.dmCalculated, "03" },           // "Calculated", 3},
            { EDateModifier.dmEstimated, "04" },            // "Estimated", 4},
            { EDateModifier.dmMaybe, "05" },                // "Maybe", 5},
            { EDateModifier.dmPerhaps, "06" },              // "Perhaps", 6},
            { EDateModifier.dmApparently, "07" },           // "Apparently", 7},
            { EDateModifier.dmLikely, "08" },               // "Likely", 8},
            { EDateModifier.dmPossibly, "09" },             // "Possibly", 9},
            { EDateModifier.dmProbably, "10" },             // "Probably", 10},
            { EDateModifier.dmCertainly, "11" },            // "Certainly", 11},
            { EDateModifier.dmCirca, "12" },                // "Circa", 12},
            { EDateModifier.dmSay, "13" },                  // "Say", 13},
            { EDateModifier.dmWFTEst, "14" },               // WFT Est
            { EDateModifier.dmBanns, "15" },                // Banns
            { EDateModifier.dmLic, "16" },                  // License
            { EDateModifier.dmFrom, "31" },                 // From - [Calendar]<Date>
            { EDateModifier.dmTo, "32" },                   // To - [Calendar]<Date>
            { EDateModifier.dmFromTo, "33" },               // From~To - [Calendar]<Date>~[Calendar]<Date>
            { EDateModifier.dmSince, "34" },                // Since - 
            { EDateModifier.dmUntil, "35" },                // Until - </Date>
            { EDateModifier.dmBy, "36" },                   // By - </Date>
            { EDateModifier.dmOr, "37" },                   // Or - [Calendar]<Date>~[Calendar]<Date>
            { EDateModifier.dmBefore, "38" },               // "Before", 38},
            { EDateModifier.dmAfter, "39" },                // "After", 39},
            { EDateModifier.dmBetween, "40" },              // Between - [Calendar]<Date>~[Calendar]<Date>
            { EDateModifier.dmHyphen, "42" },               // Hyphen - [Calendar]<Date>~[Calendar]<Date>
            { EDateModifier.dpNone, "00" },                 // No phrase
            { EDateModifier.dpDead, "51" },                 // Dead
            { EDateModifier.dpDeceased, "52" },             // Deceased
            { EDateModifier.dpChild, "53" },                // Child
            { EDateModifier.dpInfant, "54" },               // Infant
            { EDateModifier.dpStillborn, "55" },            // Stillborn
            { EDateModifier.dpYoung, "56" },                // Young
            { EDateModifier.dpSubmitted, "57" },            // Submitted
            { EDateModifier.dpCleared, "58" },              // Cleared
            { EDateModifier.dpUncleared, "59" },            // Uncleared
            { EDateModifier.dpCompleted, "60" },            // Completed
            { EDateModifier.dpCancelled, "61" },            // Cancelled
            { EDateModifier.dpBic, "62" },                  // BIC
            { EDateModifier.dpDns, "63" },                  // DNS
            { EDateModifier.dpDnsCan, "64" },               // DNS/CAN
            { EDateModifier.dpSeeNotes, "65" },             // See Notes
            { EDateModifier.dpPre1970, "66" },              // Pre-1970
            { EDateModifier.dpDone, "67" },                 // Done
            { EDateModifier.dpPrivate, "68" },              // Private
            { EDateModifier.dpBanns, "69" },                // Banns
            { EDateModifier.dpLic, "70" },                  // Lic
            { EDateModifier.dpNotMarried, "71" },           // Not Married
            { EDateModifier.dpNeverMarried, "72" },         // Never Married
            { EDateModifier.dpUnknown, "73" }               // Unknown             
        };

        /// <summary>
        /// Keys are the two-digit codes from _MapDateModifier plus "-01". The codes jump from 16 to
        /// 31, from 40 to 42 and from 42 to 51. dpNone shares "00" with dmNone and dmAnd has no
        /// code, so "00-01" decodes only to dmNone.
        /// </summary>
        private static Dictionary<string, EDateModifier> _MapModifierCode = new Dictionary<string, EDateModifier>()
        {
            {"00-01", EDateModifier.dmNone},
            {"01-01", EDateModifier.dmExact},
            {"02-01", EDateModifier.dmAbout },
            {"03-01", EDateModifier.dmCalculated },
            {"04-01", EDateModifier.dmEstimated },
            {"05-01", EDateModifier.dmMaybe },
            {"06-01", EDateModifier.dmPerhaps },
            {"07-01", EDateModifier.dmApparently },
            {"08-01", EDateModifier.dmLikely },
            {"09-01", EDateModifier.dmPossibly },
            {"10-01", EDateModifier.dmProbably },
            {"11-01", EDateModifier.dmCertainly },
            {"12-01", EDateModifier.dmCirca },
            {"13-01", EDateModifier.dmSay },
            {"14-01", EDateModifier.dmWFTEst },
            {"15-01", EDateModifier.dmBanns },
            {"16-01", EDateModifier.dmLic },
            {"31-01", EDateModifier.dmFrom },
            {"32-01", EDateModifier.dmTo },
            {"33-01", EDateModifier.dmFromTo },
            {"34-01", EDateModifier.dmSince },
            {"35-01", EDateModifier.dmUntil },
            {"36-01", EDateModifier.dmBy },
            {"37-01", EDateModifier.dmOr },
            {"38-01", EDateModifier.dmBefore },
            {"39-01", EDateModifier.dmAfter },
            {"40-01", EDateModifier.dmBetween },
            {"42-01", EDateModifier.dmHyphen },
            {"51-01", EDateModifier.dpDead },
            {"52-01", EDateModifier.dpDeceased },
            {"53-01", EDateModifier.dpChild },
            {"54-01", EDateModifier.dpInfant},
            {"55-01", EDateModifier.dpStillborn },
            {"56-01", EDateModifier.dpYoung},
            {"57-01", EDateModifier.dpSubmitted },
            {"58-01", EDateModifier.dpCleared },
            {"59-01", EDateModifier.dpUncleared },
            {"60-01", EDateModifier.dpCompleted },
            {"61-01", EDateModifier.dpCancelled },
            {"62-01", EDateModifier.dpBic },
            {"63-01", EDateModifier.dpDns },
            {"64-01", EDateModifier.dpDnsCan },
            {"65-01", EDateModifier.dpSeeNotes },
            {"66-01", EDateModifier.dpPre1970 },
            {"67-01", EDateModifier.dpDone },
            {"68-01", EDateModifier.dpPrivate },
            {"69-01", EDateModifier.dpBanns },
            {"70-01", EDateModifier.dpLic },
            {"71-01", EDateModifier.dpNotMarried },
            {"72-01", EDateModifier.dpNeverMarried },
            {"73-01", EDateModifier.dpUnknown }
        };

        /// <summary>
        /// Groups modifiers by code range: 00 to 16 are dtSingle, 31 to 37 dtPeriod, 38 to 42
        /// dtRange and 51 to 73 dtPhrase. No modifier maps to dtText or dtQuarter, and dpNone and
        /// dmAnd have no row, so MapModifierType returns dtUnknown for them.
        /// </summary>
        private static Dictionary<EDateModifier, EDateType> _MapModifierType = new Dictionary<EDateModifier, EDateType>()
        {
            { EDateModifier.dmNone, EDateType.dtSingle },
            { EDateModifier.dmExact, EDateType.dtSingle },
            { EDateModifier.dmAbout, EDateType.dtSingle },
            { EDateModifier.dmCalculated, EDateType.dtSingle },
            { EDateModifier.dmEstimated, EDateType.dtSingle },             
            { EDateModifier.dmMaybe, EDateType.dtSingle },                
            { EDateModifier.dmPerhaps, EDateType.dtSingle },                
            { EDateModifier.dmApparently, EDateType.dtSingle },           
            { EDateModifier.dmLikely, EDateType.dtSingle },              
            { EDateModifier.dmPossibly, EDateType.dtSingle },             
            { EDateModifier.dmProbably, EDateType.dtSingle },            
            { EDateModifier.dmCertainly, EDateType.dtSingle },           
            { EDateModifier.dmCirca, EDateType.dtSingle },                
            { EDateModifier.dmSay, EDateType.dtSingle },                 
            { EDateModifier.dmWFTEst, EDateType.dtSingle },              
            { EDateModifier.dmBanns, EDateType.dtSingle },
            { EDateModifier.dmLic, EDateType.dtSingle },
            { EDateModifier.dmFrom, EDateType.dtPeriod },                
            { EDateModifier.dmTo, EDateType.dtPeriod },                  
            { EDateModifier.dmFromTo, EDateType.dtPeriod },             
            { EDateModifier.dmSince, EDateType.dtPeriod },               
            { EDateModifier.dmUntil, EDateType.dtPeriod },               
            { EDateModifier.dmBy, EDateType.dtPeriod },                  
            { EDateModifier.dmOr, EDateType.dtPeriod },
            { EDateModifier.dmBefore, EDateType.dtRange },               
            { EDateModifier.dmAfter, EDateType.dtRange },                
            { EDateModifier.dmBetween, EDateType.dtRange },              
            { EDateModifier.dmHyphen, EDateType.dtRange },              
            { EDateModifier.dpDead, EDateType.dtPhrase },                
            { EDateModifier.dpDeceased, EDateType.dtPhrase },            
            { EDateModifier.dpChild, EDateType.dtPhrase },               
            { EDateModifier.dpInfant, EDateType.dtPhrase },              
            { EDateModifier.dpStillborn, EDateType.dtPhrase },           
            { EDateModifier.dpYoung, EDateType.dtPhrase },               
            { EDateModifier.dpSubmitted, EDateType.dtPhrase },           
            { EDateModifier.dpCleared, EDateType.dtPhrase },             
            { EDateModifier.dpUncleared, EDateType.dtPhrase },           
            { EDateModifier.dpCompleted, EDateType.dtPhrase },           
            { EDateModifier.dpCancelled, EDateType.dtPhrase },           
            { EDateModifier.dpBic, EDateType.dtPhrase },                 
            { EDateModifier.dpDns, EDateType.dtPhrase },                 
            { EDateModifier.dpDnsCan, EDateType.dtPhrase },              
            { EDateModifier.dpSeeNotes, EDateType.dtPhrase },            
            { EDateModifier.dpPre1970, EDateType.dtPhrase },             
            { EDateModifier.dpDone, EDateType.dtPhrase },                
            { EDateModifier.dpPrivate, EDateType.dtPhrase },             
            { EDateModifier.dpBanns, EDateType.dtPhrase },
            { EDateModifier.dpLic, EDateType.dtPhrase },
            { EDateModifier.dpNotMarried, EDateType.dtPhrase },          
            { EDateModifier.dpNeverMarried, EDateType.dtPhrase },        
            { EDateModifier.dpUnknown, EDateType.dtPhrase }              
        };


        /// <summary>
        /// Collapses the finer modifiers onto a smaller set for GEDCOM output: dmMaybe through
        /// dmCertainly and dmWFTEst become dmEstimated, dmCirca and dmSay become dmAbout, dmSince
        /// becomes dmFrom, dmUntil becomes dmTo, dmHyphen becomes dmFromTo and dmLic becomes
        /// dmBanns. Every other modifier maps to itself.
        /// </summary>
        private static Dictionary<EDateModifier, EDateModifier> _MapModifierGEDCOM = new Dictionary<EDateModifier, EDateModifier>
        {
            { EDateModifier.dmNone, EDateModifier.dmNone },
            { EDateModifier.dmExact, EDateModifier.dmExact },
            { EDateModifier.dmAbout, EDateModifier.dmAbout },
            { EDateModifier.dmCalculated, EDateModifier.dmCalculated },
            { EDateModifier.dmEstimated, EDateModifier.dmEstimated },
            { EDateModifier.dmMaybe, EDateModifier.dmEstimated },
            { EDateModifier.dmPerhaps, EDateModifier.dmEstimated },
            { EDateModifier.dmApparently, EDateModifier.dmEstimated },
            { EDateModifier.dmLikely, EDateModifier.dmEstimated },
            { EDateModifier.dmPossibly, EDateModifier.dmEstimated },
            { EDateModifier.dmProbably, EDateModifier.dmEstimated },
            { EDateModifier.dmCertainly, EDateModifier.dmEstimated },
            { EDateModifier.dmCirca, EDateModifier.dmAbout },
            { EDateModifier.dmSay, EDateModifier.dmAbout },     // Rev 2.2_22.2 - changed to dmAbout from dmCirca
            { EDateModifier.dmWFTEst, EDateModifier.dmEstimated },
            { EDateModifier.dmBanns, EDateModifier.dmBanns },
            { EDateModifier.dmLic, EDateModifier.dmBanns },
            { EDateModifier.dmFrom, EDateModifier.dmFrom },
            { EDateModifier.dmTo, EDateModifier.dmTo },
            { EDateModifier.dmFromTo, EDateModifier.dmFromTo },
            { EDateModifier.dmSince, EDateModifier.dmFrom },
            { EDateModifier.dmUntil, EDateModifier.dmTo },
            { EDateModifier.dmBy, EDateModifier.dmBy },
            { EDateModifier.dmOr, EDateModifier.dmOr },
            { EDateModifier.dmBefore, EDateModifier.dmBefore },
            { EDateModifier.dmAfter, EDateModifier.dmAfter },
            { EDateModifier.dmBetween, EDateModifier.dmBetween },
            { EDateModifier.dmHyphen, EDateModifier.dmFromTo },
            { EDateModifier.dpDead, EDateModifier.dpDead },
            { EDateModifier.dpDeceased, EDateModifier.dpDeceased },
            { EDateModifier.dpChild, EDateModifier.dpChild },
            { EDateModifier.dpInfant, EDateModifier.dpInfant },
            { EDateModifier.dpStillborn, EDateModifier.dpStillborn },
            { EDateModifier.dpYoung, EDateModifier.dpYoung },
            { EDateModifier.dpSubmitted, EDateModifier.dpSubmitted },
            { EDateModifier.dpCleared, EDateModifier.dpCleared },
            { EDateModifier.dpUncleared, EDateModifier.dpUncleared },
            { EDateModifier.dpCompleted, EDateModifier.dpCompleted },
            { EDateModifier.dpCancelled, EDateModifier.dpCancelled },
            { EDateModifier.dpBic, EDateModifier.dpBic },
            { EDateModifier.dpDns, EDateModifier.dpDns },
            { EDateModifier.dpDnsCan, EDateModifier.dpDnsCan },
            { EDateModifier.dpSeeNotes, EDateModifier.dpSeeNotes },
            { EDateModifier.dpPre1970, EDateModifier.dpPre1970 },
            { EDateModifier.dpDone, EDateModifier.dpDone },
            { EDateModifier.dpPrivate, EDateModifier.dpPrivate },
            { EDateModifier.dpBanns, EDateModifier.dpBanns },
            { EDateModifier.dpLic, EDateModifier.dpLic },
            { EDateModifier.dpNotMarried, EDateModifier.dpNotMarried },
            { EDateModifier.dpNeverMarried, EDateModifier.dpNeverMarried },
            { EDateModifier.dpUnknown, EDateModifier.dpUnknown }
        };

        //--------------------------------------------------
        // Date Modifier Dictionaries
        //--------------------------------------------------
        private static Dictionary<EDateModifier, string[]> _DateModifierEnglish = new Dictionary<EDateModifier, string[]>()
        {
            { EDateModifier.dmNone, new string[]{"",""} },
            { EDateModifier.dmExact, new string[]{"",""} },
            { EDateModifier.dmAbout, new string[]{"about", "abt" } },
            { EDateModifier.dmCalculated, new string[]{"calculated", "calc" } },
            { EDateModifier.dmEstimated, new string[]{"estimated", "est" } },
            { EDateModifier.dmMaybe, new string[]{"maybe", "maybe"} },
            { EDateModifier.dmPerhaps, new string[]{"perhaps", "prhps"}},
            { EDateModifier.dmApparently, new string[]{"apparently", "appar"} },
            { EDateModifier.dmLikely, new string[]{"likely", "lkly"} },
            { EDateModifier.dmPossibly, new string[]{"possibly", "poss"} },
            { EDateModifier.dmProbably, new string[]{"probably", "prob"} },
            { EDateModifier.dmCertainly, new string[]{"certainly", "cert"} },
            { EDateModifier.dmCirca, new string[]{"circa", "ca"} },
            { EDateModifier.dmSay, new string[]{"say","say"} },
            { EDateModifier.dmWFTEst, new string[]{"WFT Est","WFT Est"} },
            { EDateModifier.dmBanns, new string[]{"banns","banns"} },
            { EDateModifier.dmLic, new string[]{"lic","lic"} },
            { EDateModifier.dmFrom, new string[]{"from","from"} },
            { EDateModifier.dmTo, new string[]{"to", "to"} },
            { EDateModifier.dmFromTo, new string[]{"from~to", "from~to"} },
            { EDateModifier.dmSince, new string[]{"since", "since"} },
            { EDateModifier.dmUntil, new string[]{"until", "until"} },
            { EDateModifier.dmBy, new string[]{"by", "by"} },
            { EDateModifier.dmOr, new string[]{"~or", "~or"} },
            { EDateModifier.dmBefore, new string[]{"before", "bef"} },
            { EDateModifier.dmAfter, new string[]{"after", "aft"} },
            { EDateModifier.dmBetween, new string[]{"between~and", "bet~and"} },
            { EDateModifier.dmHyphen, new string[]{"~-", "~-" } },
            { EDateModifier.dpDead, new string[]{"dead","dead"} },
            { EDateModifier.dpDeceased, new string[]{"deceased", "deceased"} },
            { EDateModifier.dpChild, new string[]{"child", "child"} },
            { EDateModifier.dpInfant, new string[]{"infant", "infant"}},
            { EDateModifier.dpStillborn, new string[]{"stillborn", "stillborn"} },
            { EDateModifier.dpYoung, new string[]{"young", "young"} },
            { EDateModifier.dpSubmitted, new string[]{"submitted", "submitted"} },
            { EDateModifier.dpCleared, new string[]{"cleared", "cleared"} },
            { EDateModifier.dpUncleared, new string[]{"uncleared", "uncleared"} },
            { EDateModifier.dpCompleted, new string[]{"completed", "completed"} },
            { EDateModifier.dpCancelled, new string[]{"cancelled", "cancelled"} },
            { EDateModifier.dpBic, new string[]{"bic", "bic"} },
            { EDateModifier.dpDns, new string[]{"dns", "dns"} },
            { EDateModifier.dpDnsCan, new string[]{"dns/can", "dns/can"} },
            { EDateModifier.dpSeeNotes, new string[]{"see notes", "see notes"} },
            { EDateModifier.dpPre1970, new string[]{"pre-1970", "pre-1970"} },
            { EDateModifier.dpDone, new string[]{"done", "done"} },
            { EDateModifier.dpPrivate, new string[]{"private", "private"} },
            { EDateModifier.dpBanns, new string[]{"banns", "banns"} },
            { EDateModifier.dpLic, new string[]{"lic", "lic"} },
            { EDateModifier.dpNotMarried, new string[]{"not married", "not married"} },
            { EDateModifier.dpNeverMarried, new string[]{"never married", "never married"} },
            { EDateModifier.dpUnknown, new string[]{"unknown", "unknown"} }
        };

        // vs2_0
        private static Dictionary<EDateModifier, string> _SearchPhrase = new Dictionary<EDateModifier, string>()
        {
            { EDateModifier.dpDead, "dead~EN|died~EN|overleden~NL|décédé~FR|tot~DE|død~DA|difunto~ES|difunta~ES|död~SV" },
            { EDateModifier.dpDeceased, "deceased~EN|afdød~DA|overleden~NL|décédé~FR|verstorben~--|avdød~--|difunto~--|avliden~--" },
            { EDateModifier.dpChild, "child~EN|chi~EN|enfant~--|Kind~--|hijo~--|hija~--|barn~--" },
            { EDateModifier.dpInfant, "infant~EN|inf~EN|spædbarn~--|kleuter~--|enfant~--|xxx~--|säugling~--|spedbarn~--|infante~--|spädbarn~--" },
            { EDateModifier.dpStillborn, "stillborn~EN|sti~EN|stil~EN|dødfødt~--|doodgeboren~--|mort-né(e)~--|totgeburt~--|dødfødt~--|dødfødd~--|mortinato~--|dödfödd~--" },
            { EDateModifier.dpYoung, "young~EN|jong~--|jeune~--|jung~--|joven~--|ung~--" },
            { EDateModifier.dpSubmitted, "submitted~EN|sub~EN|sub.~EN|subm~EN|subm.~EN|indsendt~--|ingediend~--|soumis~--|eingereicht~--|innsendt~--|enviado~--|insända~--" },
            { EDateModifier.dpCleared, "cleared~EN|cle~EN|clear~EN|clr~EN|clr.~EN|cle.~EN|klargjort~--|vrijgegeven~--|effacé~--|freigegeben~--|klarert~--|klargjort~--|aprobado~--|tömd~--" },
            { EDateModifier.dpUncleared, "uncleared~EN|unc~EN|unclear~EN|unc.~EN|uncle~EN|ikke klargjort~--|niet vrijgegeven~--|non-effacé~--|nicht freigegeben~--|uklarert~--|ikkje klargjort~--|no aprobado~--|inte tömd~--" },
            { EDateModifier.dpCompleted, "completed~EN|com~EN|com.~EN|comp~EN|comp.~EN|udført~--|uitgevoerd~--|complété.~--|abgeschlossen~--|fullført~--|terminado~--|fullfört~--" },
            { EDateModifier.dpCancelled, "cancelled~EN|canceled~EN|can~EN|can.~EN|annulleret~--|geannuleerd~--|annulé~--|abgebrochen~--|avbrutt~--|avbroten~--|cancelado~--|avbruten~--" },
            { EDateModifier.dpBic, "bic~EN|ivg~--|ibg~--|nec~--|fip~--" },
            { EDateModifier.dpDns, "dnsbic~EN|ikke bsglbic~--|dchbic~--|xxxbic~--|ksiegbic~--|ikke bsglbic~--|nsbic~--|inte bsglbic~--" },
            { EDateModifier.dpDnsCan, "dns/can~EN|ikke bsgl/ann~--|dch/ann~--|ksieg/annul~--|ikke bsgl/ann~--|ns/can~--|inte bsgl/ann~--" },
            { EDateModifier.dpSeeNotes, "see notes~EN|se notater~--|zie notities~--|voir notes~--|siehe Notizen~--|se notater~--|sjå notat~--|vea las notas~--|se noter~--" },
            { EDateModifier.dpPre1970, "pre-1970~EN|av-1970~--|vor 1970~--|før 1970~--|innan 1970~--" },
            { EDateModifier.dpDone, "done~EN|færdig~--|gereed~--|fait~--|xxx~--|erledigt~--|ferdig~--|hecho~--|färdig~--" },
            { EDateModifier.dpPrivate, "private~EN" },
            { EDateModifier.dpNotMarried, "not married~EN" },
            { EDateModifier.dpNeverMarried, "never married~EN" },
            { EDateModifier.dpUnknown, "?~EN|??~EN|???~EN|????~EN|unknown~EN|unk~EN" }
        };


        // vs2_0
        private static Dictionary<EDateModifier, string> _SearchModifier = new Dictionary<EDateModifier, string>()
        {
            { EDateModifier.dmAbout, "about~EN|abt.~EN|abt~EN|ab.~EN|ab~EN|a.~EN|a~EN|around~EN|o~--|omkr~--|omstr~--|env~--|n~--|hca~--|ung~--|xxx~--|omstreeks~--|omkring~--|environ en~--|noin~--|um~--|hacia~--|ungefä~--" }, //as-is #
            { EDateModifier.dmCalculated, "calculated~EN|calc.~EN|calc~EN|cal.~EN|cal~EN" },
            { EDateModifier.dmEstimated, "estimated~EN|est.~EN|est~EN|gesk~--|ansl~--|gesch~--|st~--|oversl~--|uppsk~--|beraamde~--|anslået~--|anslått~--|geschat~--|estimé~--|geschätzt~--|stimata~--|anslatt~--|overslag~--|estimado~--|estimada~--|uppskattat~--" }, //as-is #
            { EDateModifier.dmMaybe, "maybe~EN" },
            { EDateModifier.dmPerhaps, "perhaps~EN" },
            { EDateModifier.dmApparently, "apparently~EN" },
            { EDateModifier.dmLikely, "likely~EN" },
            { EDateModifier.dmPossibly, "possibly~EN" },
            { EDateModifier.dmProbably, "probably~EN" },
            { EDateModifier.dmCertainly, "certainly~EN" },
            { EDateModifier.dmCirca, "circa~EN|cir.~EN|cir~EN|ca.~EN|ca~EN|c.~EN|c~EN" },
            { EDateModifier.dmSay, "say~EN" },
            { EDateModifier.dmBanns, "banns~EN|bann~EN|ban~EN|gebooie~--|lyst i kirken~--|ondertrouw~--|aufgebot~--|publicazioni~--|lysning~--|lysing~--|proclamas de casamento~--|amonestaciones~--|lysingar~--" }, //as-is #
            { EDateModifier.dmLic, "license~EN|lic.~EN|lic~EN" }, //as-is #
            { EDateModifier.dmWFTEst, "wft est~EN" }, //as-is #
            { EDateModifier.dmSince, "since~EN" },
            { EDateModifier.dmUntil, "until~EN" },
            { EDateModifier.dmBy, "by~EN" },
            { EDateModifier.dmBefore, "before~EN|bef.~EN|bef~EN|bf.~EN|bf~EN|be.~EN|be~EN|b.~EN|b~EN|f~--|voor~--|av~--|e~--|ant~--|før~--|vóór~--|före~--|avant~--|ennen~--|vor~--|prima~--|antes~--" }, //as-is #
            { EDateModifier.dmAfter, "after~EN|aft.~EN|aft~EN|af.~EN|af~EN|eft~--|na~--|jälk~--|nach~--|ett~--|etr~--|efter~--|na~--|après~--|jälkeen~--|dopo~--|etter~--|depois~--|después~--" }, //as-is #
            { EDateModifier.dmFrom, "from~EN|fra~--|vanaf~--|de~--|lähde~--|von~--|dal~--|frå~--|desde~--|från~--" }, //as-is #
            { EDateModifier.dmTo, "to~EN|til~--|tot~--|jusqu'à~--|asti~--|bis~--|till~--" }, //as-is #
            { EDateModifier.dmOr, "or~EN|eller~--|tai~--|oder~--|ou~--" }, //as-is #
            { EDateModifier.dmBetween, "between~EN|bet.~EN|bet~EN|mel~--|tussen~--|ent~--|zwi~--|väl~--|mellem~--|entre~--|zwischen~--|tra~--|mellom~--|mellan~--" }, //as-is #
            { EDateModifier.dmAnd, "and~EN|y~ES|en~NL|et~FR|und~DE|ja~FI|og~DA|och~SV" }, //as-is #
            { EDateModifier.dmHyphen, "HYPHEN~--" }
        };

        #endregion


        /// <summary>
        /// Stays null until the first GetFindExcludes call builds it; after that, every caller
        /// shares the same instance.
        /// </summary>
        private static Hashtable FindExcludes;

        #region Properties and Functions

        /// <summary>
        /// Returns the display name (column 1) of the calendar row, e.g. "Julian" for dcJulian.
        /// </summary>
        public static string GetCalendarName(EDateCalendar aCalendar)
        {
            string[] lValue;
            // The calendar must be a key of _MapDateCalendar. On a miss, TryGetValue leaves lValue
            // null and the indexing on the next line throws NullReferenceException.
            _MapDateCalendar.TryGetValue(aCalendar, out lValue);
            return lValue[1];
        }

        /// <summary>
        /// Returns column 1 of the language row, e.g. "German" for dlGerman. As with
        /// GetCalendarName, a language not in _MapDateLanguage leaves lValue null and the indexing
        /// throws.
        /// </summary>
        public static string GetLanguageName(EDateLanguage aLanguage)
        {
            string[] lValue;
            _MapDateLanguage.TryGetValue(aLanguage, out lValue);
            return lValue[1];
        }

        /// <summary>
        /// Short form from _DateModifierEnglish, e.g. "bef" for dmBefore and "abt" for dmAbout.
        /// </summary>
        public static string GetModifierAbbr(EDateModifier aModifier)
        {
            return GetModifierString(aModifier, EDateNameFormat.Abbreviated);
        }

        /// <summary>
        /// Long form from _DateModifierEnglish, e.g. "before" for dmBefore. IsPrefixPhrase uses
        /// this to name the phrase it finds.
        /// </summary>
        public static string GetModifierName(EDateModifier aModifier)
        {
            return GetModifierString(aModifier, EDateNameFormat.Full);
        }

        /// <summary>
        /// Only used for GEDCOM output
        /// </summary>
        /// <param name="aModifier"></param>
        /// <returns></returns>
        public static EDateModifier GetGEDCOMModifier(EDateModifier aModifier)
        {
            // Uses the indexer, not TryGetValue, so a modifier with no row in _MapModifierGEDCOM,
            // such as dmAnd or dpNone, throws KeyNotFoundException instead of returning a default.
            return _MapModifierGEDCOM[aModifier];
        }

        /// <summary>
        /// Looks up the English row for the modifier and picks the full or abbreviated column by
        /// the format's integer value.
        /// </summary>
        public static string GetModifierString(EDateModifier aModifier, EDateNameFormat aNameFormat)  //vs2_0
        {
            string[] lValue;
            if (_DateModifierEnglish.TryGetValue(aModifier, out lValue))
            {
                // Index 0 is the full word and index 1 the abbreviation, so this relies on
                // EDateNameFormat.Full converting to 0 and Abbreviated to 1. dmNone and dmExact
                // yield an empty string, as does any modifier without a row, such as dmAnd or
                // dpNone.
                return lValue[(int)aNameFormat];
            }
            else
                return "";
        }

        /// <summary>
        /// Cuts one abbreviation out of the fixed-width table of the language and passes it through
        /// Trim and then FirstCharToUpper.
        /// </summary>
        public static string GetMonthAbbr(int aMonthNum, EDateLanguage aLanguage = EDateLanguage.dlEnglish)
        {
            int aMonthLen = MonthNameLen;
            // Only 1 to 12 produce text; 0, negatives and 13 or more return an empty string before
            // any lookup.
            if (aMonthNum <= 0 || aMonthNum > aMonthLen)
                return "";
            string[] lMapLanguages;
            // The language must be present in _MapDateLanguage; otherwise lMapLanguages stays null
            // and the indexing below throws.
            _MapDateLanguage.TryGetValue(aLanguage, out lMapLanguages);
            string MonthAbbr = string.Copy(lMapLanguages[3]);
            // Worked example: month 9 gives offset (9-1)*6 = 48, the six-character slot "sep   "
            // in English, which trims to "sep".
            int mPos = (aMonthNum - 1) * MonthAbbrLen;
            return MonthAbbr.Substring(mPos, MonthAbbrLen).Trim().FirstCharToUpper();
        }

        /// <summary>
        /// Builds all twelve month strings for one language in a single call, either abbreviations
        /// or full names, optionally upper-cased.
        /// </summary>
        public static string[] GetMonthString(bool abbrev, bool allCaps, EDateLanguage aLanguage)
        {
            // Thirteen slots with index 0 left empty, so a month number can index the array
            // directly: month[3] is March's text.
            string[] month = { "","","","","","","","","","","","","" };

            string[] lMapLanguages;
            _MapDateLanguage.TryGetValue(aLanguage, out lMapLanguages);

            if(abbrev)
            {
                string MonthAbbr = string.Copy(lMapLanguages[3]);
                for (int i = 1; i < 13; i++)
                {
                    // Same slicing as GetMonthAbbr: slot i starts at (i-1)*6. When allCaps is set,
                    // ToUpper runs after FirstCharToUpper, so the whole word ends up upper case.
                    month[i] = MonthAbbr.Substring((i - 1) * MonthAbbrLen, MonthAbbrLen).Trim().FirstCharToUpper();
                    if (allCaps)
                        month[i] = month[i].ToUpper();
                }
            }
            else
            {
                string MonthName = string.Copy(lMapLanguages[2]);
                    MonthName = string.Copy(lMapLanguages[2]);
                for (int i = 1; i < 13; i++)
                {
                    // Full names use 12-character slots, so i = 3 reads positions 24 to 35,
                    // "march" in the English table, before trimming.
                    month[i] = MonthName.Substring((i - 1) * MonthNameLen, MonthNameLen).Trim().FirstCharToUpper();
                    if (allCaps)
                        month[i] = month[i].ToUpper();
                }
            }
            // The array is newly built on each call, so a caller may change its entries without
            // affecting other callers.
            return month;
        }

        /// <summary>
        /// Full-name counterpart of GetMonthAbbr: range check first, then a slice of the language's
        /// name table through Trim and FirstCharToUpper.
        /// </summary>
        public static string GetMonthName(int aMonthNum, EDateLanguage aLanguage)
        {
            int aMonthLen = ClzDateResources.MonthNameLen;
            if (aMonthNum <= 0 || aMonthNum > aMonthLen)
                return "";
            int mPos;
            string[] lMapLanguages;
            _MapDateLanguage.TryGetValue(aLanguage, out lMapLanguages);
            string monthname = string.Copy(lMapLanguages[2]);
            // Worked example: month 10 gives offset (10-1)*12 = 108, the slot holding "october" in
            // English.
            mPos = (aMonthNum - 1) * ClzDateResources.MonthNameLen;
            return monthname.Substring(mPos, ClzDateResources.MonthNameLen).Trim().FirstCharToUpper();
        }

        /// <summary>
        /// Unlike the two-argument overload, this one has no range check, so aMonthNum must be 1 to
        /// 12; anything else makes Substring throw ArgumentOutOfRangeException.
        /// </summary>
        public static string GetMonthName(int aMonthNum, EDateLanguage aLanguage, EDateNameFormat aNameFormat)
        {
            int mPos;
            // Slot width follows the format: 12 for Full, 6 otherwise.
            int mLen = (aNameFormat == EDateNameFormat.Full) ? MonthNameLen : MonthAbbrLen;
            string[] lMapLanguages;
            
            _MapDateLanguage.TryGetValue(aLanguage, out lMapLanguages);
            // Column (int)aNameFormat + 2 picks the name table (2) for Full and the abbreviation
            // table (3) for Abbreviated, assuming those enum values are 0 and 1.
            string mapString = string.Copy(lMapLanguages[(int)aNameFormat + 2]);
            mPos = (aMonthNum - 1) * mLen;
            // Only trimmed, with no case change, so the table's own casing comes back: "march" in
            // English but "März" in German. FormatSingleDate applies the casing afterwards.
            return mapString.Substring(mPos, mLen).Trim();
        }

        /// <summary>
        /// Matches only against the abbreviation table of the given language, ignoring case: "Feb"
        /// or "FEB" returns 2, but "February" returns 0 because it never equals a trimmed
        /// abbreviation.
        /// </summary>
        public static int GetMonthNumByName(string mnName, EDateLanguage aLanguage = EDateLanguage.dlEnglish)
        {
            // Null, empty and values shorter than three characters return 0 without searching, so
            // "Ja" never matches.
            if (string.IsNullOrEmpty(mnName) || mnName.Length < 3)
                return 0;
            for (int mntmp = 1; mntmp <= MonthNameLen; mntmp++)
            {
                // Months are tried from 1 upward and the first equal abbreviation wins. A miss
                // after all twelve returns 0.
                if (string.Compare(mnName, GetMonthAbbr(mntmp, aLanguage), true) == 0)
                    return mntmp;
            }
            return 0;
        }
        #endregion

        /// <summary>
        /// Builds "day month year" from the parts that are present, with the month name taken from
        /// the tables. For example, Day "5", month 3, English, Full, allCaps true and Year "1890"
        /// give "5 MARCH 1890".
        /// </summary>
        public static string FormatSingleDate(int aMonthNum, EDateLanguage aLanguage, EDateNameFormat aNameFormat, bool allCaps, string Day, string Year)
        {
            StringBuilder sDate = new StringBuilder();

            // An empty or null day is left out together with its separating space.
            if (!string.IsNullOrEmpty(Day))
                sDate.Append(Day + " ");
            // Month 0 or below means no month, so "1890" alone, or "5 1890", comes out.
            if (aMonthNum > 0)
            {
                string month = GetMonthName(aMonthNum, aLanguage, aNameFormat);
                if (allCaps)
                    month = month.ToUpper();
                else
                    month = month.FirstCharToUpper();
                // Each part adds a trailing space, and the final Trim removes the one left when
                // Year is empty, e.g. "5 MARCH".
                sDate.Append(month+" ");
            }
            sDate.Append(Year);

            return sDate.ToString().Trim();
        }


        /// <summary>
        /// Tries every modifier that has keywords in _SearchModifier against the date and returns
        /// the first one that matches, along with its English abbreviation in aName.
        /// </summary>
        public static bool IsModifier(string aDate, ref EDateModifier aModifier, ref string aName, bool aPrefix)
        {
            //tests for a prefix for the whole date string.  returns
            //   true if a modifier is found in the date string.
            //   false otherwise.
            //   only the first modifier in the date string is returned.
            aModifier = EDateModifier.dmNone;
            // Both outputs are reset first, so on a miss the caller sees dmNone and an empty name.
            aName = "";
            // The keywords are compared upper case in the three-argument overload with a
            // case-sensitive compare, so the date must be upper-cased here.
            aDate = aDate.ToUpper();
            // Modifiers are tried in the dictionary's enumeration order, and the first keyword hit
            // wins. Single-letter keywords such as "A", "B" and "C" still need a whole word, e.g.
            // a prefix "C 1890" matches dmCirca.
            foreach (EDateModifier lModifier in _SearchModifier.Keys)
            {
                if (IsModifier(aDate, lModifier, ref aModifier, aPrefix))
                {
                    aModifier = lModifier;
                    // The name is the abbreviation from _DateModifierEnglish, e.g. "ca" for
                    // dmCirca. dmAnd has no row there and yields an empty string.
                    aName = GetModifierAbbr(aModifier);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Wraps the bool overload and also reports the result through returnModifier, which
        /// becomes aModifier on a hit and dmNone on a miss.
        /// </summary>
        public static bool IsModifier(string aDate, EDateModifier aModifier, ref EDateModifier returnModifier, bool aPrefix = false)
        {
            //see notes for function IsModifier(string, EDateModifier, bool)
            if (IsModifier(aDate, aModifier, aPrefix))
            {
                returnModifier = aModifier;
                return true;
            }
            else
            {
                returnModifier = EDateModifier.dmNone;
                return false;
            }
        }

        public static bool IsModifier(string aDate, EDateModifier aModifier, bool aPrefix)  //ms_0_9
        {
            // Compare the Date String with a particular modifier
            // ----------------------
            // aDate - character string
            // aModifier - enumerated type
            // aPrefix - boolean; if true, sub prefix of aDate to File Version, modifier, ~-~
            // ----------------------
            // Returns true if the modifier is part of the date string
            // ----------------------

            EDateModifier mModifier = aModifier;
            string mPrefix;

            // Each _SearchModifier value is a list of "keyword~language" entries separated by "|".
            // Modifiers with no entry, such as dmNone, dmExact, dmFromTo and every phrase (dp)
            // value, skip straight to false.
            if (_SearchModifier.TryGetValue(mModifier, out mPrefix))
            {
                // Somehow I got an error. _SearchModifier key could not be found.
                // I suppose you could say the same with any other dictionaries
                // so I have wrapped the first reference in a if

                string[] mPrefixValues = mPrefix.ToUpper().Split('|');
                if (mPrefixValues.Length > 0)
                {
                    string mPrefixDate = "";
                    // In prefix mode, the date is cut before its first digit, so "ABT 1890" is
                    // tested as "ABT ". A date that starts with a digit leaves an empty prefix and
                    // can't match, and one with no digit at all is tested whole.
                    if (aPrefix)
                    {
                        int i = 0;
                        for (i = 0; i < aDate.Length; i++)
                        {
                            if (Char.IsDigit(aDate[i]))
                                break;
                        }
                        if (i > 0)
                            mPrefixDate = aDate.Substring(0, i);
                    }
                    else
                    {
                        // Without prefix mode, any word of the whole date can match, e.g. "1890 OR
                        // 1891" finds "OR".
                        mPrefixDate = aDate;
                    }
                    foreach (string modKey in mPrefixValues)
                    {
                        if (!string.IsNullOrEmpty(modKey))
                        {
                            // Element 0 is the keyword. The language tag after "~" plays no part
                            // in this test.
                            string[] mKeyword_Languages = modKey.Split('~');
                            // Words are split on single spaces only, so punctuation stays
                            // attached: "ABT." matches the "ABT." keyword, but "ABT," matches
                            // nothing. Doubled spaces produce empty words, which no keyword
                            // equals.
                            foreach (string wrd in mPrefixDate.Split(' '))
                            {
                                // string.Compare without an ignoreCase flag is case-sensitive,
                                // while the keywords were upper-cased above, so a caller that
                                // passes lower-case text gets false.
                                if (string.Compare(wrd, mKeyword_Languages[0]) == 0)
                                    return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// True only when the whole string is one or more ASCII digits. An empty string gives
        /// false, and a null string makes Regex throw ArgumentNullException.
        /// </summary>
        public static bool IsDigitsOnly(string testStr)
        {
            bool retValue = false;
            // "$" in .NET also matches before a final newline, so "123\n" counts as digits only as
            // well.
            if (Regex.Matches(testStr, "^[0-9]{1,}$").Count >= 1)
                retValue = true;
            return retValue;
        }

        /// <summary>
        /// Returns true if a month is found in aValue.
        /// </summary>
        /// <param name="aValue"></param>
        /// <returns></returns>
        public static bool IsMonth(string aValue)
        {
            // Convenience form that discards the month number and language found.
            int mnth = 0;
            EDateLanguage mnthLang = EDateLanguage.dlEnglish;
            return IsMonth(aValue, ref mnth, ref mnthLang);
        }
        /// <summary>
        /// Returns month number if a month is found in aValue
        /// </summary>
        /// <param name="aValue"></param>
        /// <param name="aNum"></param>
        /// <returns></returns>
        public static bool IsMonth(string aValue, ref int aNum)
        {
            // Reports the month number but discards the language found.
            EDateLanguage mnthLang = EDateLanguage.dlEnglish;
            return IsMonth(aValue, ref aNum, ref mnthLang);
        }

        /// <summary>
        /// Returns Month number and language if month found in avalue.
        /// </summary>
        /// <param name="aValue"></param>
        /// <param name="aNum"></param>
        /// <param name="aLanguage"></param>
        /// <returns></returns>
        public static bool IsMonth(string aValue, ref int aNum, ref EDateLanguage aLanguage)
        {
            // aNum is zeroed first, so it reads 0 after a miss. aLanguage is written only on a hit
            // and otherwise keeps the caller's value.
            aNum = 0;
            string lValueName, lValueAbbr;
            // Languages are tried in the dictionary's enumeration order, and the first table that
            // contains the value wins, so a word shared by several languages reports the first
            // one.
            foreach (EDateLanguage lLanguage in _MapDateLanguage.Keys)
            {
                string[] lValues;
                _MapDateLanguage.TryGetValue(lLanguage, out lValues);
                lValueName = lValues[2];
                lValueAbbr = lValues[3];

                // Full names are tried before abbreviations within each language. "mar" is not
                // found among the English names, where "march" continues with "c", but it is found
                // in the English abbreviations, giving month 3.
                if (IsMonth(aValue, lValueName, ref aNum, 0))
                {
                    aLanguage = lLanguage;
                    return true;
                }

                if (IsMonth(aValue, lValueAbbr, ref aNum, 1))
                {
                    aLanguage = lLanguage;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Finds aValue as a whole slot entry in one fixed-width month table, case-insensitively,
        /// and turns the match position into a month number.
        /// </summary>
        public static bool IsMonth(string aValue, string aMonthString, ref int aNum, int aFlag)
        {   // aFlag=0 0 MonthName | aFlag=1 MonthAbbr
            // space padding 
            // Any single month with a space before it or at the end of aValue counts...
            // so the DLL should catch "August"
            if (aFlag == 0)
            {
                // Padding the value with one space means it must be followed by a space in the
                // table, i.e. it must end where a table entry ends. "may" becomes "may ", which
                // hits the May slot at 48, so 48/12+1 = 5. Values already as long as the slot are
                // not padded.
                if (aValue.Length < MonthNameLen) aValue += " ";
            }
            else if (aValue.Length < ClzDateResources.MonthAbbrLen) aValue += " ";

            // Both strings are upper-cased so case is ignored. IndexOf(string) with no
            // StringComparison uses the current culture, and only its first occurrence is
            // examined.
            int mPos = aMonthString.ToUpper().IndexOf(aValue.ToUpper());
            // A hit past position 0 must follow a space, which rejects matches inside a longer
            // word: "ril " is found in "april", but the "p" before it turns the hit into a miss.
            if (mPos > 0 && aMonthString.Substring(mPos - 1, 1) != " ")
                mPos = -1;
            if (mPos >= 0)
            {
                if (aFlag == 0)
                    aNum = mPos / MonthNameLen + 1;
                else
                    aNum = mPos / ClzDateResources.MonthAbbrLen + 1;
                return true;
            }
            return false;
        }


        /// <summary>
        /// Returns Fenvalix languge but must know the string position before |DATELANG-FROMBASE|
        /// </summary>
        /// <param name="aSearchString"></param>
        /// <param name="aDate"></param>
        /// <param name="aLanguage"></param>
        /// <param name="aFirstLanguage"></param>
        /// <returns></returns>
        public static bool IsPrefix(string aSearchString, string aDate, ref EDateLanguage aLanguage, EDateLanguage aFirstLanguage)
        {
            // Looks for aDate followed by "~" anywhere in aSearchString, ignoring case, and reads
            // the two characters after the "~" as a language code. With "and~EN|y~ES|en~NL", the
            // value "en" first matches at "en~NL", so the language becomes Dutch.
            int mPos = aSearchString.ToUpper().IndexOf((aDate + "~").ToUpper());
            if (mPos >= 0)
            {
                // The code is taken from the original string, not the upper-cased copy, so the
                // comparisons below need upper-case codes in the search string. aSearchString must
                // also have two characters after the "~", or Substring throws.
                string mDateLanguageCode = aSearchString.Substring((mPos + aDate.Length + 1), 2);
                // "--" counts as English. A code that matches none of the branches still returns
                // true but leaves aLanguage as the caller passed it.
                if (mDateLanguageCode == "--" || mDateLanguageCode == "EN")
                    aLanguage = EDateLanguage.dlEnglish;
                else if (mDateLanguageCode == "NO")
                    aLanguage = EDateLanguage.dlNorwegian;
                else if (mDateLanguageCode == "FR")
                    aLanguage = EDateLanguage.dlFrench;
                else if (mDateLanguageCode == "NL")
                    aLanguage = EDateLanguage.dlDutch;
                else if (mDateLanguageCode == "ES")
                    aLanguage = EDateLanguage.dlSpanish;
                else if (mDateLanguageCode == "DE")
                    aLanguage = EDateLanguage.dlGerman;
                else if (mDateLanguageCode == "DA")
                    aLanguage = EDateLanguage.dlDanish;
                else if (mDateLanguageCode == "FI")
                    aLanguage = EDateLanguage.dlFinnish;
                else if (mDateLanguageCode == "SV")
                    aLanguage = EDateLanguage.dlSwedish;
                return true;
            }
            return false;
        }


        /// <summary>
        /// Scans each phrase list in _SearchPhrase for a keyword inside the date and returns the
        /// first phrase modifier found, along with its full English name.
        /// </summary>
        public static bool IsPrefixPhrase(string aDate, ref EDateModifier aModifier, ref string aName)
        {
            // tests for a prefix for the whole date string.  returns true if a modifier is found in the date string.  
            // only the first modifier in the date string is returned.

            aModifier = EDateModifier.dmNone;
            aName = "";
            // Phrase modifiers are tried in the dictionary's enumeration order, and within each
            // list entries are tried left to right; the first hit ends the search.
            foreach (EDateModifier lModifier in _SearchPhrase.Keys)
            {
                string lValue;
                _SearchPhrase.TryGetValue(lModifier, out lValue);
                // Entries are "keyword~language" separated by "|". The whole list is upper-cased
                // once so the test below can ignore case.
                string[] lPhrases = lValue.ToUpper().Split('|');
                if (lPhrases.Length > 0)
                {
                    foreach (string lPhrase in lPhrases)
                    {
                        string[] lSearch = lPhrase.Split('~');
                        int lPos;
                        // dpUnknown's keywords are "?" to "????", "unknown" and "unk", and they
                        // must equal the whole date. A substring test would flag any date that
                        // merely contains a question mark, such as "1890?".
                        if (lModifier == EDateModifier.dpUnknown)
                        {
                            if (aDate.ToUpper() == lSearch[0].ToUpper())
                                lPos = 0;
                            else
                                lPos = -1;
                        }
                        else
                            lPos = (aDate + "~").ToUpper().IndexOf(lSearch[0].ToUpper());

                        if (lPos >= 0)
                        {
                            aModifier = lModifier;
                            // The name is the full English word from _DateModifierEnglish, e.g.
                            // "stillborn".
                            aName = GetModifierName(aModifier);
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// ClzDateResources static
        /// </summary>
        /// <param name="aLanguage"></param>
        /// <param name="aVersion"></param>
        /// <returns></returns>
        public static EDateLanguage MapCodeLanguage(string aLanguage, string aVersion)
        {
            // Joins code and version into a key such as "05-01" for dlGerman. Any key not listed,
            // including one with a version other than "01", returns dlEnglish.
            EDateLanguage retLanguage;
            string mapKey = aLanguage + "-" + aVersion;
            if (_MapDateLanguageCode.TryGetValue(mapKey, out retLanguage))
                return retLanguage;
            else
                return EDateLanguage.dlEnglish;
        }

        /// <summary>
        /// E.g. ("38", "01") builds "38-01" and returns dmBefore. Unknown codes return dmNone, and
        /// "00" always decodes to dmNone, never dpNone.
        /// </summary>
        public static EDateModifier MapCodeModifier(string aModifier, string aVersion)
        {
            EDateModifier retModifier;
            string mapKey = aModifier + "-" + aVersion;
            if (_MapModifierCode.TryGetValue(mapKey, out retModifier))
                return retModifier;
            else
                return EDateModifier.dmNone;
        }

        /// <summary>
        /// E.g. ("02", "01") returns dsGEDCOM. A key not in the map returns the source whose code
        /// is "01".
        /// </summary>
        public static EDateSource MapCodeSource(string aSource, string aVersion)
        {
            EDateSource retSource;
            string mapKey = aSource + "-" + aVersion;
            if (_MapDateSourceCode.TryGetValue(mapKey, out retSource))
                return retSource;
            else
                return EDateSource.dsFenvalix;
        }

        /// <summary>
        /// E.g. ("2", "01") returns dtPeriod. An unlisted key returns dtSingle, not the dtText that
        /// code "0" stands for.
        /// </summary>
        public static EDateType MapCodeType(string aType, string aVersion)
        {
            EDateType retType;
            string mapKey = aType + "-" + aVersion;
            if (_MapDateTypeCode.TryGetValue(mapKey, out retType))
                return retType;
            else
                return EDateType.dtSingle;
        }

        /// <summary>
        /// Returns column 0 of the language row, e.g. "05" for dlGerman. A missing language gives
        /// "00", the same code as English.
        /// </summary>
        public static string MapLanguage(EDateLanguage aLanguage)
        {
            string[] mapReturn;
            if (_MapDateLanguage.TryGetValue(aLanguage, out mapReturn))
                return mapReturn[0];
            else
                return "00";
        }

        /// <summary>
        /// dmNone and dpNone both encode to "00", and MapCodeModifier turns "00" back into dmNone,
        /// so dpNone does not survive a round trip. dmAnd has no code and also yields "00".
        /// </summary>
        public static string MapModifier(EDateModifier aModifier)
        {
            string retModifier;
            if (_MapDateModifier.TryGetValue(aModifier, out retModifier))
                return retModifier;
            else
                return "00";
        }

        /// <summary>
        /// dpNone and dmAnd have no row in _MapModifierType and yield dtUnknown. Every other
        /// modifier gets its group from the code ranges noted at _MapModifierType.
        /// </summary>
        public static EDateType MapModifierType(EDateModifier aModifier)
        {
            EDateType lModType;
            if (_MapModifierType.TryGetValue(aModifier, out lModType))
                return lModType;
            else
                return EDateType.dtUnknown;
        }

        /// <summary>
        /// Returns column 0 of the source row, e.g. "02" for dsGEDCOM. A missing source gives "00",
        /// the user source's code.
        /// </summary>
        public static string MapSource(EDateSource aSource)
        {
            string[] lDateSource;
            if (_MapDateSource.TryGetValue(aSource, out lDateSource))
                return lDateSource[0];
            else
                return "00";
        }

        /// <summary>
        /// A type not in _MapDateType, such as dtUnknown, encodes as "0", the dtText code.
        /// MapCodeType decodes unknown codes to dtSingle, so the two defaults differ.
        /// </summary>
        public static string MapType(EDateType aType)
        {
            string lType;
            if (_MapDateType.TryGetValue(aType, out lType))
                return lType;
            else
                return "0";
        }

        #region DateResource_Search
        //****************************************************
        //The following methods are related to the display of extra 
        //info on search; i.e ... At the top of the search window 
        //indicates the last named date and the associated paramters
        //****************************************************
 
        //Used by getSortDate below..
        //****************************************************
        //Support method for GetSortDate below...
        //determine if the string sent has a year embedded
        //****************************************************
        static bool  HasYearPsn(string adatestr)
        {
            // Splits on space, slash, comma, period and colon, dropping empty pieces, and returns
            // true at the first piece of exactly four digits: "12 jan 1927" gives true, "12/1/27"
            // false. char.IsDigit also accepts non-ASCII decimal digits.
            bool retbool;
            string[] nsplt = adatestr.Split(new string[]{" ","/",",",".",":"},System.StringSplitOptions.RemoveEmptyEntries);
            for(int i=0;i<nsplt.Length;i++)
            {
                string str = nsplt[i];
                if(str.Length == 4)
                {
                    char[] tchrs = str.ToCharArray();
                    if(char.IsDigit(tchrs[0]) && char.IsDigit(tchrs[1]) && char.IsDigit(tchrs[2]) && char.IsDigit(tchrs[3]))
                    {
                      
                        retbool = true;
                        return retbool;
                    }
                }
            }
            retbool = false;
            return retbool;
        }
        //****************************************************
        //PreTest method for GetSortDate below...
        //to determine if there  is a need to work the problem
        //change the string to an evaluation str and sets the other str..
        //****************************************************
        static string  GetEvalStr(string fullstr, string delimch, ref string othstr)
        {

            // delimch must occur in fullstr; if it doesn't, IndexOf returns -1 and Substring(0,
            // -1) throws, which is why getSortDate checks Contains first. If the text before the
            // delimiter holds a four-digit year, only that part is returned and othstr is left
            // alone: "1920-1930" gives "1920".
            string strpick;
            string retstr = fullstr;

            int npsn = fullstr.IndexOf(delimch);

            strpick = fullstr.Substring(0,npsn);
            if(!HasYearPsn(strpick))
            {
                // When the delimiter is the last character, nothing follows it, so the whole
                // string, delimiter included, is kept for evaluation and othstr stays as it was.
                if((fullstr.Length-1) <= npsn)
                {
                    strpick = fullstr;
                }
                else
                {
                    // Otherwise the year-less part before the delimiter goes to othstr and the
                    // text after the delimiter's first character is evaluated: "jan-1930" returns
                    // "1930" with othstr "jan".
                    othstr = strpick;
                    strpick = fullstr.Substring(npsn+1,(fullstr.Length-npsn-1));
                }

                retstr = strpick;
            }
            else
            {
                retstr = strpick;
 
            }

            return retstr;
        }
        /// <summary>
        /// Builds the table on the first call and returns the same instance on every later one, so
        /// a change a caller makes to it is seen by all later callers.
        /// </summary>
        public static Hashtable GetFindExcludes()
        {
            if(FindExcludes == null)
            {
                // Keys 0 to 3 map to the column labels shown; key 0 maps to an empty label.
                FindExcludes = new Hashtable(){{0,""},{1,"Image"},{2,"Last Used"},{3,"# People Linked"}};
                return FindExcludes;
            }
            else
            { 
                return FindExcludes;
            }
        }

        //***************************************************
        //THIS IS ONE OF THE BIG METHODS
        //****************************************************
        public static string  getSortDate(string origuserdate)
        { 
            //vs2_0 if multiple dates i.e. in ranges only worry about first date...

            string retstat;

           //making two array that each use the " " and "/" as a deliminator 
            string[] dateArray ={" ","/",",",".",":"};

            // Derives an eight-character sort key yyyyMMdd from free text, using "00" for a
            // missing month or day and "00000000" when no four-digit year is found. For ranges
            // only one side is used: the text before the first delimiter when it holds a year,
            // otherwise the text after it. Examples: "12 jan 1927" gives "19270112", "jan 10 1927"
            // gives "19270110", "1927 mar 5" gives "19270305" and "1927" gives "19270000".
            string reformat ="";
            // Lower-cased so the English month prefixes below match any case, e.g. "JAN" or "Jan".
            string orig = origuserdate.ToLower();

            //working piece... %& and, until
            String upperstringbeyond ="";

            //if the incomming date has values from a range type real "Dates" happen
            //and the range is x to y .. don't work off of this.
             
            if((orig != null) &&(orig != ""))
            {
                try
                { 
                        // The four delimiter checks run in this order, and each one narrows orig
                        // further. When a later split moves a year-less part aside, it overwrites
                        // upperstringbeyond.
                        if(orig.Contains("-"))
                        {
                            orig = GetEvalStr(orig, "-", ref upperstringbeyond);
                        }
                        if(orig.ToLower().Contains("&"))
                        {
                            orig = GetEvalStr(orig, "&", ref upperstringbeyond);
                        }
                        if(orig.ToLower().Contains("and"))
                        {
                            orig = GetEvalStr(orig, "and", ref upperstringbeyond);
                        }
                        if(orig.ToLower().Contains("until"))
                        {
                            orig = GetEvalStr(orig, "until", ref upperstringbeyond);
                        }

                        //spilt them up..
                        string[] fsplit = orig.Split(dateArray,System.StringSplitOptions.RemoveEmptyEntries);
                        // upperstringbeyond holds the year-less part that GetEvalStr moved aside,
                        // e.g. "jan" from "jan-1930". It is empty when no split did that, in which
                        // case lsplit has no elements.
                        string[] lsplit = upperstringbeyond.Split(dateArray,System.StringSplitOptions.RemoveEmptyEntries);

                        //These values are used to find the month.
                        string[] Months = {"jan","feb","mar","apr","may","jun","jul","aug","sep","oct","nov","dec"};

                        //--------------------------------
                        //for each string that has the "4 charactor" string find
                        //the year - it's a possible spot
                        //--------------------------------
                        int nyrfoundItem = -1;
                        // tsti counts tokens so that nyrfoundItem ends up as the index of the
                        // first four-digit token in fsplit. Only that first year is used, and
                        // reformat starts with it, e.g. "1927".
                        int tsti = 0;
                        //-----------------------
                        // find something that matches "year" length and positional 'feel'
                        // we try to find something that meets the criteria first checking all the
                        // date parts and then when that's done we work the upper range date (if there is
                        // one see above to see how that and is parsed out..
                        //---------------------
                        foreach(string s1 in fsplit)
                        {
                          string nm; 
                          if(s1.Length == 4)
                          {
                              char[] lchs = s1.ToCharArray();

                              if(char.IsDigit(lchs[0]) && char.IsDigit(lchs[1]) && char.IsDigit(lchs[2]) && char.IsDigit(lchs[3]))
                              {
                                  nyrfoundItem = tsti;
                                  nm = s1;
                                  reformat = nm;
                                  break;
  
                              }
                          }
                          tsti++;

                        }
                        //-----------------------
                        // here is where we have found a number of 4 digits - now find what goes next..
                        // nyrfoundItem will be an index into the string arrays for the 4 digit number..
                        //              and a reference point..
                        //---------------------
                        if(nyrfoundItem > -1)
                        {
                        //we did find something..
                            //now what we do - is see what's before and after we have a 
                            //possible date..
                            //we can assume a year - this is "about" it.
                            //we have to find a month (or null) and then a day - max there..
                            int nmnth =1;


                            int nmnthgot=0;
                            //-------------------------------------
                            //find the months - by comparing all the posssible versions of the month
                            //-------------------------------------
                            foreach(string tsrs in Months)
                            {
                                //-------------------------------------
                                //if we find a "last day" this bumps up to find the
                                //month.
                                //-------------------------------------
                                if((nyrfoundItem > 0)&&(fsplit[nyrfoundItem-1].StartsWith(tsrs)))
                                {
                                    // A month right before the year ("12 jan 1927") breaks out
                                    // before nmnth is incremented, so nmnth equals the month's
                                    // position in Months: "jan" leaves it at 1.
                                    nmnthgot = nyrfoundItem-1;
                                    break;
                                }
                      
                              // This tests the token two places before the year ("jan 10 1927").
                              // Each month that fails both tests bumps nmnth, so 13 after the loop
                              // means no month was found before the year. When the year is at
                              // index 0 or 1, the two-before test is skipped and every miss
                              // counts.
                              if((nyrfoundItem <=1) || (!fsplit[nyrfoundItem-2].StartsWith(tsrs)))
                              {
                                  nmnth++;
                              }
                              else
                              {
                                  //-------------------------------------
                                  //found the position in the string that we will decide to 
                                  //use for the "final month of the date.
                                  //-------------------------------------
                                  nmnthgot = nyrfoundItem-2;
                                  break;
                              }

                            }
                            //-------------------------------------
                            // no month before the year - look for one after the year
                            //-------------------------------------
                            if(nmnth == 13)
                            {
                                // Only the token right after the year is tried ("1927 mar 5" finds
                                // "mar" at index 1 and nmnth 3). If the year is the last token,
                                // every month counts as a miss and nmnth returns to 13.
                                nmnth = 1;
                                foreach(string tsrs in Months)
                                {
                                    if((nyrfoundItem >= (fsplit.Length-1))|| (!fsplit[nyrfoundItem+1].StartsWith(tsrs)))
                                    {
                                        nmnth++;
                                    }
                                    else
                                    {
                                        //-------------------------------------
                                        //found the position in the string that we will decide to 
                                        //use for the "final month of the date.
                                        //-------------------------------------
                                        nmnthgot = nyrfoundItem+1;
                                        break;
                                    }

                                }
                            }
                            //-------------------------------------
                            // a month at the end of the upper range date wins
                            //-------------------------------------
                            if(upperstringbeyond.Length > 0)
                            {

                                int tm =1;
                                foreach(string tsrs in Months)
                                {
                                    // Only the last token of the moved-aside text is tested. A hit
                                    // replaces any month found so far, and the negative nmnthgot
                                    // makes the day step write "00": "jan-1930" gives "19300100".
                                    if((lsplit.Length == 0) || ((lsplit.Length != 0)&&(!lsplit[(lsplit.Length-1)].StartsWith(tsrs))))
                                    {
                                        tm++;
                                    }
                                    else
                                    {
                                        //-------------------------------------
                                        //found the position in the string that we will decide to 
                                        //use for the "final month of the date.
                                        //-------------------------------------
                                        nmnthgot = (-1)*lsplit.Length;
                                        nmnth = tm;
                                        break;
                                    }

                                }
                            }

                            // nmnth is 13 only when no month was found anywhere, which takes the
                            // else branch below and yields the year followed by "0000".
                            if(nmnth != 13)
                            {
                                //-------------------------
                                // add the resulting month to the date..
                                //-------------------------
                                reformat += nmnth.ToString("00");

                                int indexnextrec=-1;
                                if(nmnthgot >= 0)
                                {
                                    // Month after the year: the day comes from the token after the
                                    // month, so "1927 mar 5" reads "5" at index 2. When the month
                                    // is the last token, no day exists and "00" is written.
                                    if(nmnthgot >= nyrfoundItem)
                                    {
                                        indexnextrec =  nmnthgot+1;
                                        //if we have parsed all the date strings - go ahead and assume the date is the first of the month.. and leave it.
                                        if(indexnextrec == fsplit.Length)
                                        {
                                            indexnextrec = -1;
                                        }
                                    }
                                    else
                                    {
                                        //added - to support dates like jan 10 1927 - this would have failed
                                        //earlier.
                                        if(nmnthgot != (nyrfoundItem-1))
                                        {
                                            // Month two places before the year ("jan 10 1927"):
                                            // the day is the token between them, at index
                                            // nyrfoundItem-1.
                                            indexnextrec = (nyrfoundItem -1);

                                        }
                                        else
                                        {
                                            // Month right before the year ("12 jan 1927"): the day
                                            // is the token in front of the month. If the month is
                                            // the first token, this index is -1 and the day
                                            // becomes "00".
                                            indexnextrec = (nmnthgot -1);

                                        }


                                    }
                                }
                                // The day token must be one or two characters long. Longer tokens,
                                // such as a month name found in the day slot, write "00".
                                if(indexnextrec <= -1)
                                    reformat += "00";
                                else if (fsplit[indexnextrec].Length > 2)
                                    reformat += "00";
                                else
                                {
                                    int dayval = 0;
                                    char[] vchs = fsplit[indexnextrec].ToCharArray();
                                    if(fsplit[indexnextrec].Length == 2)
                                    {
                                        if((!Char.IsDigit(vchs[0]) )||( !Char.IsDigit(vchs[1])))
                                        {
                                            reformat += "00";

                                        }
                                        else
                                        {
                                            // Both characters must be digits. The value is copied
                                            // as it stands with no 1 to 31 range check, e.g. "12"
                                            // stays "12".
                                            dayval = int.Parse(fsplit[indexnextrec]);
                                            reformat += dayval.ToString("00");


                                        }
                                    }
                                    else
                                    {
                                        // A one-character token needs only to be a digit and is
                                        // zero-padded: "5" becomes "05".
                                        if(!Char.IsDigit(vchs[0]))
                                        {
                                            reformat += "00";

                                        }
                                        else
                                        {
                                                dayval = int.Parse(fsplit[indexnextrec]);
                                                reformat += dayval.ToString("00");
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Returns right away with month and day "0000", e.g. "19270000".
                                retstat = reformat + "0000";
                                return retstat;
                            }
                        }
                        //doesn't have a year..
                        else
                        {
                            // No four-digit token on the evaluated side means no usable date, so
                            // the whole key is zero.
                            reformat = "00000000";
                        }
                }
                catch(Exception ex)
                {
                    // Any exception during parsing is logged at Information priority with its
                    // details, and the key falls back to "00000000", the same as for input without
                    // a year.
                    LogUtil.Log("An exeception occurred in DateResources:getSortDate.",
                        ELogPriority.Information);
                    LogUtil.LogException(ex);
                    reformat = "00000000";
                }
                retstat = reformat;

            }
            else
            {

                // Empty input gets the all-zero key without any parsing.
                retstat = "00000000";

            }
            return retstat;
        }

        #endregion

        /// <summary>
        /// added to handle double dates - when someone typing something in a date toggles bc and double date
        /// flags...
        /// </summary>

        #region Double Dates
        public static bool DoubleDateMatch(int year, int aValue)
        {
            // Years below 1000 are rejected at once, whatever aValue holds.
            if (year < 1000)
                return false;
            // The expected second year is the next year, written with four digits: year 1731 gives
            // "1732", so aValue 1732 matches in full.
            string dYear = (year + 1).ToString("D4");
            string aYear = aValue.ToString("D4");
            if (dYear == aYear)
                return true;
            // A value under 100 is compared by its last two digits: 32 formats as "0032", giving
            // "32", which matches "1732". Across a century, year 1699 gives "1700", so aValue 0
            // matches "00".
            dYear = dYear.Substring(2, 2);
            aYear = aYear.Substring(2, 2);
            if (dYear == aYear && aValue < 100)
                return true;
            // Substring(1, 1) of the two-digit string is the last digit, so a one-digit value such
            // as 2 matches the second year of 1731 ("1732").
            dYear = dYear.Substring(1, 1);
            aYear = aYear.Substring(1, 1);
            if (dYear == aYear && aValue < 10)
                return true;
            return false;

        }

        #endregion


    }
}
