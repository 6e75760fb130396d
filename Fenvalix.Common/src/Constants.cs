/*
 * Holds the application's shared fixed values in one static class: layout sizes, month-name
 * tables, message texts passed between editors, and large numeric codes for roles, record fields,
 * navigation nodes, templates, event types, export fields and class groups. Most members are
 * const, so each reading assembly gets the value built into it, while the month arrays, the two
 * Boolean fields and the BUILDING_ arrays are static fields read at run time. MonthLookup and its
 * helper ItalianMonths are the only logic: MonthLookup picks a month-name source by language,
 * either ClzDateResources or the local Italian table.
 */
using System;
using Fenvalix.Common;

namespace Fenvalix.Common {
    /// <summary>
    /// Being static, the class cannot be created or inherited, and every member is reached through
    /// the type name, as in Constants.MAX_MRU_FILES or Constants.MonthLookup(lang, false, false).
    /// </summary>
    public static class Constants {
        public const string MAIL_TOKEN = "YOUR_MAIL_TOKEN";
        /// <summary>
        /// The default file extension has no leading dot.
        /// </summary>
        public const string DEFAULT_FENVALIX_EXT = "clz";
        /// <summary>
        /// The role event-type GUID keeps its braces and uppercase hex, which matters wherever it
        /// is compared as a string.
        /// </summary>
        public const string COMMON_ROLE_EVENTTYPEGUID = "{7073AE01-E706-4466-AF0A-61A8F3F4D43C}";
        /// <summary>
        /// Spacing and sizes are in WPF device-independent units. The int values feed Thickness and
        /// spacing, and the doubles feed Width and Height.
        /// </summary>
        public const int	DEFAULT_OUTER_MARGINS = 25;
		/// <summary>
		/// These int values assign to double properties such as Width or Thickness parts without a
		/// cast, because C# converts int to double implicitly. Going the other way, from a double
		/// such as DEFAULT_CONTROLWIDTH to an int, needs an explicit cast and drops any fraction.
		/// </summary>
		public const int    DEFAULT_TEXT2CONTROL_SPACING = 8;
        /// <summary>
        /// Worked sum for a layout that places a DEFAULT_LABELWIDTH label,
        /// DEFAULT_TEXT2CONTROL_SPACING and a DEFAULT_CONTROLWIDTH control side by side: 50 + 8 +
        /// 100 = 158 units. Adding DEFAULT_OUTER_MARGINS on both sides gives 25 + 158 + 25 = 208
        /// units.
        /// </summary>
        public const int	DEFAULT_INNER_SPACING = 20;
        /// <summary>
        /// These sizes are declared double with a .0 literal, so they go straight into Width and
        /// Height, which WPF types as double, without any conversion.
        /// </summary>
        public const double	DEFAULT_LABELWIDTH = 50.0;
        public const double	DEFAULT_CONTROLHEIGHT = 26.0;
        public const double	DEFAULT_CONTROLWIDTH = 100.0;
        /// <summary>
        /// The source editor uses its own sizes, wider than the defaults, for longer source fields.
        /// </summary>
        public const int    SOURCE_LABELWIDTH = 100;
        /// <summary>
        /// SOURCE_CONTROLHEIGHT equals DEFAULT_CONTROLHEIGHT in value (26) but is typed int, so
        /// arithmetic that mixes the two is done in double once the int is promoted.
        /// </summary>
        public const int    SOURCE_CONTROLHEIGHT = 26;
        public const int    SOURCE_CONTROLWIDTH = 250;
        /// <summary>
        /// SOURCE_LABELONLYWIDTH matches SOURCE_CONTROLWIDTH at 250 and is 2.5 times
        /// SOURCE_LABELWIDTH (100). Changing one of these does not change the others, because each
        /// is its own literal.
        /// </summary>
        public const int    SOURCE_LABELONLYWIDTH = 250;
        /// <summary>
        /// At 24.0 a default row is 2 units lower than DEFAULT_CONTROLHEIGHT (26.0). The two values
        /// are not interchangeable, so pick the one that matches what is being sized.
        /// </summary>
        public const double DEFAULT_ROW_HEIGHT = 24.0;
        /// <summary>
        /// Because this is a const bool, each assembly that tests it has the value true fixed in
        /// when that assembly is built. Changing it here has no effect on a reader until that
        /// reader is rebuilt.
        /// </summary>
        public const bool FORCE_ENGLISH_MONTHS = true;
        /// <summary>
        /// The most-recently-used list keeps at most 10 files.
        /// </summary>
        public const int MAX_MRU_FILES = 10;
        /// <summary>
        /// Unlike the consts, BooleanTrue and BooleanFalse are ordinary mutable static fields. Any
        /// code in the process can assign to them, and every later read sees the new value. Being
        /// fields, they can also be passed by ref or bound as a storage location, which a const
        /// cannot.
        /// </summary>
        public static bool   BooleanTrue = true;
        public static bool   BooleanFalse = false;
		/// <summary>
		/// Slot 0 is filler, so a month number indexes the array directly. For example, index 3 is
		/// the third month, and 13 entries cover months 1 to 12.
		/// </summary>
		public static string[] MonthLookupEN = new string [] { "",
                "January","February","March","April","May","June",
                "July","August","September","October","November","December"};
        /// <summary>
        /// Each month table, like MonthLookupEN, has 13 entries with an empty string in slot 0, so
        /// index m gives month m and index 0 gives "". The fields are public and not readonly, so
        /// code elsewhere can replace a whole array or overwrite one entry, and every later reader
        /// sees that change.
        /// </summary>
        public static string[] MonthLookupNO = new string [] { "",
                "januar","februar","mars","april","mai","juni",
                "juli","august","september","oktober","november","desember"};
        /// <summary>
        /// The French names keep their accented letters, for example février and août. Any
        /// comparison, sort or case change on these strings works on Unicode text, not plain ASCII.
        /// </summary>
        public static string[] MonthLookupFR = new string [] { "",
                "janvier","février","mars","avril","mai","juin",
                "juillet","août","septembre","octobre","novembre","décembre"};
        /// <summary>
        /// Dutch names in lower case, in the same 13-slot layout, with "" at index 0 and December
        /// at index 12.
        /// </summary>
        public static string[] MonthLookupNL = new string [] { "",
                "januari","februari","maart","april","mei","juni",
                "juli","augustus","september","oktober","november","december"};
        /// <summary>
        /// Spanish names in lower case, in the same 13-slot layout. MonthLookup does not read this
        /// table; the Spanish case in MonthLookup goes to ClzDateResources.
        /// </summary>
        public static string[] MonthLookupES = new string [] { "",
                "enero","febrero","marzo","abril","mayo","junio",
                "julio","agosto","septiembre","octubre","noviembre","diciembre"};
        public static string[] MonthLookupDE = new string [] { "",
                "Januar","Februar","Marts","April","Maj","Juni",
                "Juli","August","September","Oktober","November","December"};
        /// <summary>
        /// Danish names in lower case, same 13-slot layout, so MonthLookupDA[5] is "maj".
        /// </summary>
        public static string[] MonthLookupDA = new string [] { "",
                "januar","februar","marts","april","maj","juni",
                "juli","august","september","oktober","november","december"};
        public static string[] MonthLookupFI = new string [] { "",
                "tammikuu","helmikuu","maaliskuu","huhtikuu","toukokuu","kesäkuu",
                "heinäkuu","elokuu","syyskuu","lokakuu","marraskuu","joulukuu" };
        /// <summary>
        /// Swedish names in lower case, in the same 13-slot layout as the other tables.
        /// </summary>
        public static string[] MonthLookupSV = new string[] { "",
                "januari","februari","mars","april","maj","juni",
                "juli","augusti","september","oktober","november","december" };
        /// <summary>
        /// This is the only table MonthLookup reads directly, through ItalianMonths. Its entries
        /// must stay at three letters or more, because ItalianMonths cuts the first three letters
        /// for the short form.
        /// </summary>
        public static string[] MonthLookupIT = new string[] { "",
                "gennaio","febbraio","marzo","aprile","maggio","giugno",
                "luglio","agosto","settembre","ottobre","novembre","dicembre"};

        /// <summary>
        /// Maps an application language to its twelve month names. ELangType.Undetermined, and any
        /// value that no case lists, falls back to the English names from ClzDateResources.
        /// </summary>
        public static string[] MonthLookup(ELangType lang, Boolean abbrev, Boolean allCaps) {
			// Each listed case and the fallback after the switch returns at once, so no case falls
			// through to another. Every language except Italian goes to
			// ClzDateResources.GetMonthString with an EDateLanguage value, passing abbrev and
			// allCaps along unchanged.
			switch (lang) {
                case ELangType.Undetermined:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlEnglish);
                case ELangType.English:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlEnglish);
                case ELangType.Spanish:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlSpanish);
                case ELangType.French:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlFrench);
                case ELangType.German:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlGerman);
                case ELangType.Italian:
                    // Italian is the one case built locally, so its short form and capitals follow
                    // ItalianMonths rather than GetMonthString. A change to how other languages
                    // abbreviate or capitalize does not reach Italian.
                    return ItalianMonths(abbrev, allCaps);
                case ELangType.Norwegian:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlNorwegian);
                case ELangType.Swedish:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlSwedish);
                case ELangType.Dutch:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlDutch);
                case ELangType.Danish:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlDanish);
                case ELangType.Finnish:
                    return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlEnglish);
            }
            // Reached only for ELangType values that have no case above, so a new language added
            // to the enum will get English until it gets its own case.
            return Fenvalix.Common.ClzDateResources.GetMonthString(abbrev, allCaps, EDateLanguage.dlEnglish);
        }

        /// <summary>
        /// Builds a new 13-slot array on each call from MonthLookupIT, so a caller can change the
        /// result without touching the shared table. Example: with abbrev = true and allCaps =
        /// true, "settembre" becomes "set" and then "SET"; with both false, "settembre" is returned
        /// as stored.
        /// </summary>
        private static string[] ItalianMonths(Boolean abbrev, Boolean allCaps) {
            string[] result = new string[13];
            // Slot 0 is set to "" to keep the same layout as the source tables. Without this line
            // slot 0 would stay null, because a new string array starts with null entries.
            result[0] = "";
            // The loop runs from 1 to 12 only and skips the empty filler. Substring(0, 3) on ""
            // would throw ArgumentOutOfRangeException.
            for (int i = 1; i < 13; i++) {
                string name = MonthLookupIT[i];
                // Substring(0, 3) keeps the first three letters. Every Italian name here has at
                // least five letters, so the cut never runs past the end. The twelve results are
                // all different, for example "mar" for marzo and "mag" for maggio.
                if (abbrev) name = name.Substring(0, 3);
                // ToUpperInvariant uses the invariant culture, so the capitals do not change with
                // the machine's current culture. The cut runs first, so "gennaio" with both flags
                // set gives "GEN".
                result[i] = allCaps ? name.ToUpperInvariant() : name;
            }
            return result;
        }

        /// <summary>
        /// Message names are matched as exact strings by senders and receivers. Each must stay
        /// distinct from every other, and editing the text on one side alone breaks delivery.
        /// </summary>
        public const string NMSGDBOpen = "DB OPEN";
        /// <summary>
        /// NMSGDBOpen and NMSGDBClose differ only in their last word, so a receiver that compares
        /// whole strings tells them apart. A receiver that only checks the "DB " prefix would not.
        /// </summary>
        public const string NMSGDBClose = "DB CLOSE";
        /// <summary>
        /// The name and the text differ here: NMSGShowHomePage carries "SHOW BACKSTAGE", which
        /// pairs with NMSGHideBackstage's "HIDE BACKSTAGE". Matching goes by the text, so a search
        /// for "HOME PAGE" finds nothing.
        /// </summary>
        public const string NMSGShowHomePage = "SHOW BACKSTAGE";
        public const string NMSGHideBackstage = "HIDE BACKSTAGE";

        /// <summary>
        /// Each template message has a single form and a group form, and the group text appends
        /// GROUP to the single one, as in "SELECTED TEMPLATE" and "SELECTED TEMPLATEGROUP". A
        /// receiver that uses equality keeps them apart; a prefix or contains test for the shorter
        /// text would also match the group message.
        /// </summary>
        public const string NMSGSelTemplate = "SELECTED TEMPLATE";
        public const string NMSGSelTemplateGroup = "SELECTED TEMPLATEGROUP";
        public const string NMSGNewTemplate = "ADD NEW TEMPLATE";
        public const string NMSGNewTemplateGroup = "ADD NEW TEMPLATEGROUP";
        public const string NMSGDelTemplate = "DELETE TEMPLATE";
        public const string NMSGDelTemplateGroup = "DELETE TEMPLATEGROUP";

        /// <summary>
        /// Shutdown texts: CONFIRMING SHUTDOWN, DELAY SHUTDOWN FOR BACKUP, APPLICATION CLOSING and
        /// KILL SPLASH SCREEN. None of them shares its text with another constant in this class.
        /// </summary>
        public const string NMSGConfirmShutdown = "CONFIRMING SHUTDOWN";
        public const string NMSGWaitForBackup = "DELAY SHUTDOWN FOR BACKUP";
        public const string NMSGAppClosing = "APPLICATION CLOSING";
        public const string NMSGKillSplashScreen = "KILL SPLASH SCREEN";

        /// <summary>
        /// Each saving text names one kind of record. NMSGSavingTask carries "SAVING CURRENT
        /// ACTIVITY", not TASK, and NMSGSavingReport is "SAVING REPORT" without CURRENT, so senders
        /// and receivers must use these exact texts.
        /// </summary>
        public const string NMSGSavingDocument = "SAVING CURRENT DOCUMENT";
        public const string NMSGSerializeDocGrids = "SERIALIZE DOCUMENT GRIDS";
        public const string NMSGSavingSource = "SAVING CURRENT SOURCE";
        public const string NMSGSavingRepository = "SAVING CURRENT REPOSITORY";
        public const string NMSGSavingReport = "SAVING REPORT";
        public const string NMSGSavingProject = "SAVING CURRENT PROJECT";
        public const string NMSGSavingObjective = "SAVING CURRENT OBJECTIVE";
        public const string NMSGSavingTask = "SAVING CURRENT ACTIVITY";

        /// <summary>
        /// These texts cover title updates, subject change and save checks, a request for link
        /// settings and a theme change. Each is a whole uppercase phrase matched as written.
        /// </summary>
        public const string NMSGUpdateMainTitle = "UPDATE MAIN WINDOW TITLE";
        public const string NMSGOKToChangeSubjects = "OKAY TO CHANGE SUBJECTS";
        public const string NMSGOKToSaveSubjects = "OKAY TO SAVE SUBJECTS";
        public const string NMSGLastLinkSettingsRequest = "REQUEST FOR LAST LINK SETTINGS";
        public const string NMSGThemeChanged = "THEME CHANGED";

        /// <summary>
        /// NMSGUpdateNewsItems carries "NEWS ITEMS UPDATED", with the verb last, unlike the name.
        /// </summary>
        public const string NMSGUpdateNewsItems = "NEWS ITEMS UPDATED";
        public const string NMSGEditorActiveCheck = "EDITOR ACTIVE CHECK";

        /// <summary>
        /// Every saved-close text starts with "CLOSE SAVED". The plain close texts further down
        /// start with "CLOSE" followed straight by the record kind, so no saved-close text equals a
        /// plain one.
        /// </summary>
        public const string NMSGCloseSavedDocumentWindow = "CLOSE SAVED DOCUMENT WINDOW";
        public const string NMSGCloseSavedSourceWindow = "CLOSE SAVED SOURCE WINDOW";
        /// <summary>
        /// The "Saved" variants carry their own strings, apart from the plain close messages below,
        /// so a receiver can tell a close after saving from an ordinary close.
        /// </summary>
        public const string NMSGCloseSavedRepositoryWindow = "CLOSE SAVED REPOS WINDOW";
        public const string NMSGCloseSavedProjectWindow = "CLOSE SAVED PROJECT WINDOW";
        /// <summary>
        /// In these texts ResearchObj becomes OBJECTIVE, ResearchTask becomes ACTIVITY and
        /// SearchResult becomes RESULT, as in "CLOSE SAVED ACTIVITY WINDOW". The same word choice
        /// runs through the plain close, confirm, loaded and hiding groups below.
        /// </summary>
        public const string NMSGCloseSavedResearchObjWindow = "CLOSE SAVED OBJECTIVE WINDOW";
        public const string NMSGCloseSavedResearchTaskWindow = "CLOSE SAVED ACTIVITY WINDOW";
        public const string NMSGCloseSavedSearchResultWindow = "CLOSE SAVED RESULT WINDOW";
        public const string NMSGCloseSavedSubjectWindow = "CLOSE SAVED SUBJECT WINDOW";
        /// <summary>
        /// The report designer text keeps DESIGNER in it, "CLOSE SAVED REPORT DESIGNER WINDOW", so
        /// it is longer than the other saved-close texts.
        /// </summary>
        public const string NMSGCloseSavedReportDesignerWindow = "CLOSE SAVED REPORT DESIGNER WINDOW";


        /// <summary>
        /// The plain close texts mirror the saved ones kind for kind, nine in each set. Each pair
        /// differs only by the word SAVED.
        /// </summary>
        public const string NMSGCloseDocumentWindow = "CLOSE DOCUMENT WINDOW";
        public const string NMSGCloseSourceWindow = "CLOSE SOURCE WINDOW";
        public const string NMSGCloseRepositoryWindow = "CLOSE REPOS WINDOW";
        public const string NMSGCloseProjectWindow = "CLOSE PROJECT WINDOW";
        public const string NMSGCloseResearchObjWindow = "CLOSE OBJECTIVE WINDOW";
        public const string NMSGCloseResearchTaskWindow = "CLOSE ACTIVITY WINDOW";
        public const string NMSGCloseSearchResultWindow = "CLOSE RESULT WINDOW";
        public const string NMSGCloseSubjectWindow = "CLOSE SUBJECT WINDOW";
        public const string NMSGCloseReportDesignerWindow = "CLOSE REPORT DESIGNER WINDOW";

        /// <summary>
        /// "CLOSE NAV TREE POPUP" matches no window kind and has no saved or confirm partner.
        /// </summary>
        public const string NMSGCloseNavTreePopup = "CLOSE NAV TREE POPUP";

        /// <summary>
        /// The nine confirm texts cover document, subject, report, source, repository, project,
        /// objective, activity and result. Each differs from the hiding text of the same kind, for
        /// example "CONFIRMING DOCUMENT CLOSING" and "DOCUMENT CLOSING", so both can be told apart
        /// by equality.
        /// </summary>
        public const string NMSGConfirmDocumentClosing = "CONFIRMING DOCUMENT CLOSING";
        public const string NMSGConfirmSubjectClosing = "CONFIRMING SUBJECT CLOSING";
        public const string NMSGConfirmReportClosing = "CONFIRMING REPORT CLOSING";
        public const string NMSGConfirmSourceClosing = "CONFIRMING SOURCE CLOSING";
        public const string NMSGConfirmRepositoryClosing = "CONFIRMING REPOSITORY CLOSING";
        public const string NMSGConfirmProjectClosing = "CONFIRMING PROJECT CLOSING";
        public const string NMSGConfirmResearchObjClosing = "CONFIRMING OBJECTIVE CLOSING";
        public const string NMSGConfirmResearchTaskClosing = "CONFIRMING ACTIVITY CLOSING";
        public const string NMSGConfirmSearchResultClosing = "CONFIRMING RESULT CLOSING";

        /// <summary>
        /// Each editor kind has a text ending in "WINDOW LOADED". The report one reads "REPORT
        /// DESIGNER WINDOW LOADED" and the task one "ACTIVITY WINDOW LOADED".
        /// </summary>
        public const string NMSGDocumentEditorLoaded = "DOCUMENT WINDOW LOADED";
        public const string NMSGSubjectEditorLoaded = "SUBJECT WINDOW LOADED";
        public const string NMSGSourceEditorLoaded = "SOURCE WINDOW LOADED";
        public const string NMSGReposEditorLoaded = "REPOSITORY WINDOW LOADED";
        public const string NMSGReportEditorLoaded = "REPORT DESIGNER WINDOW LOADED";
        public const string NMSGProjectEditorLoaded = "PROJECT WINDOW LOADED";
        public const string NMSGObjectiveEditorLoaded = "OBJECTIVE WINDOW LOADED";
        public const string NMSGTaskEditorLoaded = "ACTIVITY WINDOW LOADED";
        public const string NMSGResultEditorLoaded = "RESULT WINDOW LOADED";


        /// <summary>
        /// The hiding texts end in CLOSING without WINDOW, such as "DOCUMENT CLOSING" and "SOURCE
        /// CLOSING". They are kept apart from the confirm texts, which begin with "CONFIRMING".
        /// </summary>
        public const string NMSGHidingDocumentWindow = "DOCUMENT CLOSING";
        /// <summary>
        /// This text is in mixed case, "Update Subject Vital Events", unlike the uppercase texts
        /// around it. Under an exact, case-sensitive comparison a copy typed in capitals does not
        /// equal it.
        /// </summary>
        public const string NMSGUpdateSubjectVitals = "Update Subject Vital Events";
        public const string NMSGHidingReportDesignerWindow = "REPORT DESIGNER CLOSING";
        public const string NMSGHidingSubjectWindow = "SUBJECT CLOSING";
        /// <summary>
        /// NMSGCleanViewsSubjectWindow has its own long text and does not share the "SUBJECT
        /// CLOSING" text of the hiding message just above it.
        /// </summary>
        public const string NMSGCleanViewsSubjectWindow = "SUBJECT EDITOR SUPPORTEDVIEWS NEEDS CLEANING";
        public const string NMSGHidingRepositoryWindow = "REPOSITORY CLOSING";
        public const string NMSGHidingProjectWindow = "PROJECT CLOSING";
        public const string NMSGHidingResearchObjWindow = "OBJECTIVE CLOSING";
        public const string NMSGHidingResearchTaskWindow = "ACTIVITY CLOSING";
        public const string NMSGHidingSearchResultWindow = "RESULT CLOSING";
        public const string NMSGHidingSourceWindow = "SOURCE CLOSING";

        /// <summary>
        /// The name speaks of an overlay window, but the text is "DOCUMENT BEING DESTROYED", and
        /// matching is done on that text.
        /// </summary>
        public const string NMSGDestroyingOverlayWindow = "DOCUMENT BEING DESTROYED";

        /// <summary>
        /// These four texts drive subject refresh, the startup panel, a return to the subject list
        /// and the common document view.
        /// </summary>
        public const string NMSGRefreshCurrentSubject = "REFRESH CURRENT SUBJECT";
        public const string NMSGDisplayStartupPanel = "DISPLAY STARTUP PANEL";
        public const string NMSGBackToDocSubjectList = "BACK TO SUBJECT LIST";
        public const string NMSGShowCommonDocView = "SHOW COMMON DOCUMENT VIEW";

        /// <summary>
        /// "NEW SUBJECT DOC LINK" is the one text in this class about a new link.
        /// </summary>
        public const string NMSGNewSubjectLinkAdded = "NEW SUBJECT DOC LINK";

        /// <summary>
        /// The data update texts all end in "DATA UPDATE", with the record kind first. RESEARCH
        /// covers research data as one kind.
        /// </summary>
        public const string NMSGDocumentDataUpdate = "DOCUMENT DATA UPDATE";
        public const string NMSGSubjectDataUpdate = "SUBJECT DATA UPDATE";
        public const string NMSGSourceDataUpdate = "SOURCE DATA UPDATE";
        public const string NMSGRepositoryDataUpdate = "REPOSITORY DATA UPDATE";
        public const string NMSGResearchDataUpdate = "RESEARCH DATA UPDATE";
        public const string NMSGReportDataUpdate = "REPORT DATA UPDATE";
        /// <summary>
        /// NMSGExpandDTMItems and NMSGCloseDTM both use DTM in their text, but their wording
        /// differs, so each is matched separately.
        /// </summary>
        public const string NMSGExpandDTMItems = "EXPAND DTM INCLUSION ITEMS";
        public const string NMSGCloseDTM = "CLOSE DTM SCREEN";

        /// <summary>
        /// Both upgrade texts are in mixed case and differ only in "started" and "completed".
        /// </summary>
        public const string NMSGDBUpgradeStarted = "DB Upgrade has started";
        public const string NMSGDBUpgradeCompleted = "DB Upgrade has completed";

        /// <summary>
        /// These texts refresh the document header view and the events panel, and save the media
        /// viewer settings.
        /// </summary>
        public const string NMSGDocEditorHdrRefresh = "REFRESH THE DOCUMENT HEADER VIEW";
        public const string NMSGEventPanelRefresh = "REFRESH THE EVENTS PANEL VIEW";
        public const string NMSGSaveViewerSettings = "SAVE THE MEDIA VIEWER SETTINGS";

        /// <summary>
        /// NMSGTextViewerError is the one error text in this class.
        /// </summary>
        public const string NMSGTextViewerError = "ERROR IN THE TEXT VIEWER";

        // USED IN MESSAGE INTERCOMMUNICATIONS BETWEEN EDITORS
        public const string NMSGCancelFenvalixDBTransactions = "CANCEL ANY CLOOZDB TRANSACTIONS";
        /// <summary>
        /// The refresh texts begin "REFRESH THE" and end with the list named, for example "REFRESH
        /// THE TASKS LIST". NMSGRefreshAnalysisNeeded further down ends in GRID, and
        /// NMSGRefreshSubjectEditorLists ends in LISTS.
        /// </summary>
        public const string NMSGRefreshDocumentsNeeded = "REFRESH THE DOCUMENTS LIST";
        public const string NMSGRefreshSubjectsNeeded = "REFRESH THE SUBJECTS LIST";
        public const string NMSGRefreshSourcesNeeded = "REFRESH THE SOURCES LIST";
        public const string NMSGRefreshRepositoriesNeeded = "REFRESH THE REPOSITORIES LIST";
        public const string NMSGRefreshResearchersNeeded = "REFRESH THE RESEARCHERS LIST";
        public const string NMSGRefreshProjectsNeeded = "REFRESH THE PROJECTS LIST";
        public const string NMSGRefreshObjectivesNeeded = "REFRESH THE OBJECTIVES LIST";
        public const string NMSGRefreshTasksNeeded = "REFRESH THE TASKS LIST";
        /// <summary>
        /// The text differs from NMSGCloseRepositoryWindow ("CLOSE REPOS WINDOW"), so the two are
        /// separate messages and must not be merged by making their strings equal.
        /// </summary>
        public const string NMSGCloseRepositoryDialog = "CLOSE REPOSITORY WINDOW";
        public const string NMSGRefreshSubjectEditorLists = "REFRESH THE SUBJECT EDITOR LISTS";
        public const string NMSGRefreshExternalFilesNeeded = "REFRESH THE EXTERNAL FILES LIST";
        public const string NMSGRefreshReportsNeeded = "REFRESH THE REPORTS LIST";
        public const string NMSGRefreshAnalysisNeeded = "REFRESH THE ANALYSIS GRID";

        /// <summary>
        /// The text reads "UPDATE THE USER FIELD COLUMNS", while the name speaks of text having
        /// changed.
        /// </summary>
        public const string NMSGUserFieldTextChanged = "UPDATE THE USER FIELD COLUMNS";
        /// <summary>
        /// The name is in capitals here, unlike its neighbors, but it is read like any other
        /// message constant.
        /// </summary>
        public const string NMSGSCROLLINTOVIEW = "SCROLL GRID ITEM INTO VIEW";
        /// <summary>
        /// There are two resort texts, one for the details grid and one for the subject list grid,
        /// each with its own wording.
        /// </summary>
        public const string NMSGResortDetailsGrid = "RESORT THE DETAILS GRID";
        public const string NMSGResortSubjListGrid = "RESORT SUBJECT LIST GRID";
        /// <summary>
        /// These three texts cover an option property change, a grid size check and a finished
        /// export transfer.
        /// </summary>
        public const string NMSGOptionPropertyChanged = "OPTION PROPERTY CHANGED";
        public const string NMSGCheckForSizeAdjustment = "CHECK FOR SIZE CHANGE OF GRID";
        public const string NMSGExportActionCompleted = "EXPORT TRANSFER COMPLETED";

        /// <summary>
        /// Changing any const here also means rebuilding every assembly that reads it, because C#
        /// copies const values into the caller at compile time. The static fields and arrays
        /// further down are read at run time instead.
        /// </summary>
        public const long CLASSIC_PLACEFORMATCODE = 50921468921123578L;

        /// <summary>
        /// Both option texts are fixed strings in angle brackets that differ only in their last
        /// digit. Code that compares a chosen option with them needs the exact text, brackets and
        /// space included.
        /// </summary>
        public const string ADVANCED_SURNAME_OPTION = "<advanced 1>";
        public const string ADVANCED_OTHERSURNAME_OPTION = "<advanced 2>";

        /// <summary>
        /// Role codes are stored in the database as they are, so a value here must match the stored
        /// row and cannot be renumbered.
        /// </summary>
        public const long ROLECODE_FATHER = 50923478584588921L; // 11
        public const long ROLECODE_MOTHER = 50923478584723244L; // 12
        /// <summary>
        /// The BIOL codes are their own values, apart from ROLECODE_FATHER and ROLECODE_MOTHER. A
        /// test for the plain father role therefore does not match the biological father, and the
        /// reverse also holds.
        /// </summary>
        public const long ROLECODE_FATHER_BIOL = 117829766601655218L; // "3049D8-01846791"; // 121
        public const long ROLECODE_MOTHER_BIOL = 117829766608467346L; // "3049D8-01850601"; // 122
        public const long ROLECODE_SPOUSE = 50923478584328994L; // 13
        /// <summary>
        /// Bride and groom are separate codes from ROLECODE_SPOUSE, so a test for spouse does not
        /// match either of them.
        /// </summary>
        public const long ROLECODE_BRIDE = 50923478584421595L; // 21
        public const long ROLECODE_GROOM = 50923478584565040L; // 22
        public const long ROLECODE_INFORMANT = 50923478584537756L; // 910
        public const long ROLECODE_DEPENDENT = 117699313706759342L; // 3049A4-01394259  901
        /// <summary>
        /// ROLECODE_PRINCIPAL has no trailing note, unlike its neighbors. Like the other role
        /// codes, it is compared by value.
        /// </summary>
        public const long ROLECODE_PRINCIPAL = 50923478582096505L;
        public const long ROLECODE_DECEASED = 118617003841950684L; // 3049A8-01590364"; // 1001
        /// <summary>
        /// ROLECODE_TESTATOR is ROLECODE_DECEASED plus one. The two stay distinct, so a role check
        /// for one never matches the other.
        /// </summary>
        public const long ROLECODE_TESTATOR = 118617003841950685L; // 125
        public const long ROLECODE_HEADOFHOUSEHOLD = 118617003851170819L; // 3049A8-01591713

        /// <summary>
        /// The role codes from here to ROLECODE_LANDPLACE are named for places rather than people.
        /// The same rule applies: they must match stored values and cannot be renumbered.
        /// </summary>
        public const long ROLECODE_BIRTHPLACE = 114395194882152669L; // 3049AA-01283533
        public const long ROLECODE_FUNERALPLACE = 114395194868553248L; // 3049AA-01283567
        public const long ROLECODE_MOTHERRESIDENCE = 114395194885741917L; // 3049AA-01283551
        public const long ROLECODE_FATHERRESIDENCE = 114395194887627174L; //3049AA-01283541
        public const long ROLECODE_RESIDENCE = 114395194890482137L; // 3049AA-01283531
        public const long ROLECODE_PREVRESIDENCE = 114395988593335118L; // 3049AC-01397226
        public const long ROLECODE_1935RESIDENCE = 117418739037077512L; // 306003-01182844
        public const long ROLECODE_DESTINATION = 114395988607567877L; // 3049AC-01397228
        public const long ROLECODE_DEATHPLACE = 114449424896095006L; // 303A05-02019530
        public const long ROLECODE_BURIALPLACE = 117410766999730088L; // 305F03-01900025
        public const long ROLECODE_MARRIAGEPLACE = 116993048306486081L; // 305192-01794208
        public const long ROLECODE_LANDPLACE = 118678758905126700L; // 3050A0-00491865
        /// <summary>
        /// Info-type codes identify record fields in the database. Several names below deliberately
        /// share one value, so they cannot both be case labels in the same switch.
        /// </summary>
        public const long PERSFILEID_INFOTYPECODE = 50922524713689408L; // 3049A0-00994001
        /// <summary>
        /// DOC_DESC_INFOTYPECODE and the date parts after it are their own values. None of them
        /// repeats PERSFILEID_INFOTYPECODE, the first field code above.
        /// </summary>
        public const long DOC_DESC_INFOTYPECODE = 50922524713898100L; // 3049A0-01347331
        /// <summary>
        /// The document date has one code each for year, month and day. Code that reads or writes
        /// the document date handles the three separately.
        /// </summary>
        public const long DOC_YEAR_INFOTYPECODE = 50922524713979081L; // 3049A0-01382556
        public const long DOC_MONTH_INFOTYPECODE = 50922524713768157L; // 3049A0-00968258
        public const long DOC_DAY_INFOTYPECODE = 50922524714065293L; // 3049A0-01495208

        /// <summary>
        /// The event date has a whole-date code next to separate year, month and day codes. A
        /// lookup must name the code it wants, since the whole date and its parts never match each
        /// other.
        /// </summary>
        public const long DOC_EVENT_DATE_INFOTYPECODE = 76247490993570318L; // 3049D6-01704325"; // event date
        public const long DOC_EVENT_YEAR_INFOTYPECODE = 50922524713957059L; // 3049A0-01382528
        public const long DOC_EVENT_MONTH_INFOTYPECODE = 50922524713693617L; // 3049A0-01310934
        public const long DOC_EVENT_DAY_INFOTYPECODE = 50922524714202988L; // 3049A0-01574987
        /// <summary>
        /// DOC_EVENTTYPE_INFOTYPECODE and DOC_SUBEVENTID_INFOTYPECODE are different values even
        /// though their trailing notes look alike. Only the value is compared.
        /// </summary>
        public const long DOC_EVENTTYPE_INFOTYPECODE = 60485731686735675L; // 3049A4-00352502
        public const long DOC_SUBEVENTID_INFOTYPECODE = 110946717861716070L; // 3049A4-00352501
        public const long DOC_ACCESSDATE_INFOTYPECODE = 77446841385181009L; // 3049A0-01813654
        /// <summary>
        /// The remarks field has a memo code and a grid code with different values. The general
        /// field further on likewise has DOC_GENERAL_MEMO and DOC_GENERAL_GRIDMEMO, so the memo and
        /// grid forms are separate fields.
        /// </summary>
        public const long DOC_REMARKS_MEMO_INFOTYPECODE = 50922524714162516L; // 3049A0-01565553
        public const long DOC_REMARKS_GRID_INFOTYPECODE = 62454807022302365L; // 3049A2-01453110
        public const long DOC_GENERAL_MEMO_INFOTYPECODE = 80885580334866181L; // 3049A6-00826728
        public const long DOC_GENERAL_GRIDMEMO_INFOTYPECODE = 80885592360910500L; // 3049A6-01017985
        public const long DOC_AUTHORED_INFOTYPECODE = 60485767727295561L; // 3049A4-00492096
        public const long DOC_ORIGINALITY_INFOTYPECODE = 60485779293367246L; // 3049A4-00501875
        /// <summary>
        /// The place summary, latitude and longitude each have their own code.
        /// </summary>
        public const long DOC_PLACESUM_INFOTYPECODE = 61115412403851665L; // 3049A4-01681773
        public const long DOC_PLACELAT_INFOTYPECODE = 60485806739797126L; // 3049A4-00515554
        public const long DOC_PLACELONG_INFOTYPECODE = 60485833242281941L; // 3049A4-00592589
        /// <summary>
        /// The two user fields are separate codes, USERFLD1 and USERFLD2.
        /// </summary>
        public const long DOC_USERFLD1_INFOTYPECODE = 61115316273134452L; // 3049A4-01641280
        public const long DOC_USERFLD2_INFOTYPECODE = 61115336805190286L; // 3049A4-01667707
        /// <summary>
        /// Same value as PERSFILEID_INFOTYPECODE, so both names resolve to one field.
        /// </summary>
        public const long DOC_PERSONALFILENUM_INFOTYPECODE = 50922524713689408L; // 3049A0-00994001
        /// <summary>
        /// Arrival and departure ports, their dates and the ship name each have their own code. The
        /// ship name value is shared with SUBJ_DOC_SHIPNAME_INFOTYPECODE, so a change to it must be
        /// made in both places.
        /// </summary>
        public const long DOC_ARRIVALPORT_INFOTYPECODE = 60483550983443676L; // 3049A4-00342232
        public const long DOC_DEPARTUREPORT_INFOTYPECODE = 60483534371286898L; // 3049A4-00338257
        public const long DOC_ARRIVAL_DATE_INFOTYPECODE = 50922524721187123L; // 3049A0-01542619
        public const long DOC_DEPARTURE_DATE_INFOTYPECODE = 118752617940303518L; // 304B09-01904213
        public const long DOC_SHIP_NAME_INFOTYPECODE = 60483484773791206L; // 3049A4-00332260
        /// <summary>
        /// The code for export as christening, the user rating, and the two file button codes are
        /// all different values. The two button codes differ in their last digits only.
        /// </summary>
        public const long DOC_EXPORT_AS_CHRISTENING_INFOTYPECODE = 117832900331336340L; // 304A3E-01161451
        public const long DOC_USER_RATING_INFOTYPECODE = 124451996257303595L; // 304F21-01142493
        public const long DOC_FILE_SELECT_BUTTON_INFOTYPECODE = 110598296901269881L; // 3049ED-01577118
        public const long DOC_FILE_VIEW_BUTTON_INFOTYPECODE = 110598365146091278L; // 3049ED-01577119
        public const long DOC_NAME_INFORMANT_INFOTYPECODE = 110936863349209388L; // 3049A8-01406154
        /// <summary>
        /// This value is reused by SOURCE_NAMEINTERVIEWER_INFOTYPECODE near the end of the source
        /// codes. If it changes, change both, or the two names stop naming one field.
        /// </summary>
        public const long DOC_NAME_INTERVIEWER_INFOTYPECODE = 110936921912337417L; // 3049A8-01405132
        /// <summary>
        /// DOC_URL lacks the INFOTYPECODE suffix but is a long code of the same kind.
        /// </summary>
        public const long DOC_URL = 303613502379114910L; // 304398-00552642
        /// <summary>
        /// The media file path, file type and subject codes are used for media records and do not
        /// repeat any DOC_ value above.
        /// </summary>
        public const long MEDIA_FILEPATH_INFOTYPECODE = 50922524721431332L; // 3049A0-01844476
        public const long MEDIA_FILETYPE_INFOTYPECODE = 79348032389362156L; // 3049A6-00623056
        public const long MEDIA_SUBJECT_INFOTYPECODE = 79347745612503560L; // 3049A6-00553495
        /// <summary>
        /// The SUBJ_DOC_ name codes here and the SUBJ_ name codes starting at
        /// SUBJ_SURNAME_INFOTYPECODE hold different values. For example,
        /// SUBJ_DOC_SURNAME_INFOTYPECODE never equals SUBJ_SURNAME_INFOTYPECODE, so code that reads
        /// surnames must handle each set.
        /// </summary>
        public const long SUBJ_DOC_SURNAME_INFOTYPECODE = 50922524713815216L; // 3049A0-01169556
        public const long SUBJ_DOC_GIVENNAME_INFOTYPECODE = 50922524713932581L; // 3049A0-01357057
        public const long SUBJ_DOC_PREFIXNAME_INFOTYPECODE = 50922524721962890L; // 3049A0-00949636
        public const long SUBJ_DOC_SUFFIXNAME_INFOTYPECODE = 50922524721816677L; // 3049A0-00978523
        public const long SUBJ_DOC_BUSINESSNAME_INFOTYPECODE = 50922524721245718L; // 3049A0-02126703
        /// <summary>
        /// SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE has its own value, apart from the business,
        /// building and ship name codes around it.
        /// </summary>
        public const long SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE = 79695149254341597L; // 3049A7-00893465"; // Directories 'Shipname (Business name or Building name or ...)
        public const long SUBJ_DOC_OWNERNAME_INFOTYPECODE = 50922524721797043L; // 3049A0-01887510
        public const long SUBJ_DOC_BLDG_OWNERNAME_INFOTYPECODE = 256430139743633605L; // 3049AA-02022405
        public const long SUBJ_DOC_BUILDINGNAME_INFOTYPECODE = 50922524721169605L; // 3049A0-01667305
        /// <summary>
        /// Same value as DOC_SHIP_NAME_INFOTYPECODE.
        /// </summary>
        public const long SUBJ_DOC_SHIPNAME_INFOTYPECODE = 60483484773791206L; // 3049A4-00332260
        /// <summary>
        /// SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE is not the same value as
        /// SUBJ_DOC_SHIPNAME_INFOTYPECODE just above, so the two ship name fields are separate.
        /// </summary>
        public const long SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE = 256397323669853457L; // 304A1B-01774612
        public const long SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE = 200732512290985530L; // 304689-00243353
        public const long SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE = 200903824592535146L; // 30491A-02092155
        public const long SUBJ_DOC_SHIPOWNER_INFOTYPECODE = 204042399644568900L; // 305C07-01177924
        /// <summary>
        /// Artifact name, maker, original owner and current owner each have their own code, both
        /// here in the SUBJ_DOC_ set and again in the SUBJ_ set further down.
        /// </summary>
        public const long SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE = 200583198874438432L; // 3048F5-01536136
        public const long SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE = 200732604127353960L; // 3048F5-01929402
        public const long SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE = 200732625134553461L; // 3048F5-01941421
        public const long SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE = 200732657043759779L; // 3048F5-01958201
        /// <summary>
        /// The subject type codes for business, building, ship and artifact are four different
        /// values.
        /// </summary>
        public const long SUBJ_BUSINESSTYPE_INFOTYPECODE = 200729218838089937L; // 3048E4-00796843
        public const long SUBJ_BUILDINGTYPE_INFOTYPECODE = 200729335670194580L; // 3048E5-00169521
        public const long SUBJ_SHIPTYPE_INFOTYPECODE = 200729387923433806L; // 3048E5-00281738
        public const long SUBJ_ARTIFACTTYPE_INFOTYPECODE = 200729414757766841L; // 3048E5-00313919
        /// <summary>
        /// The SUBJ_ name codes start here. Each differs from its SUBJ_DOC_ counterpart above; for
        /// example, SUBJ_SHIPNAME_INFOTYPECODE and SUBJ_DOC_SHIPNAME_INFOTYPECODE never match.
        /// </summary>
        public const long SUBJ_SURNAME_INFOTYPECODE = 241833475002632240L; // 30532A-01230941
        public const long SUBJ_GIVENNAME_INFOTYPECODE = 241833616058944025L; // 30532A-01270542
        public const long SUBJ_PREFIXNAME_INFOTYPECODE = 241833695499691893L; // 30532A-01306077
        public const long SUBJ_SUFFIXNAME_INFOTYPECODE = 241833757182418203L; // 30532A-01321314
        public const long SUBJ_CURRENTSTREET_INFOTYPECODE = 241834129576851828L; // 305329-01203005
        public const long SUBJ_FORMERSTREET_INFOTYPECODE = 241834204099079403L; // 30532A-01349246
        /// <summary>
        /// The SUBJ_ business, owner and building name codes are their own values and do not match
        /// the SUBJ_DOC_ codes with the same words.
        /// </summary>
        public const long SUBJ_BUSINESSNAME_INFOTYPECODE = 316627388555172162L; // 305329-01202802
        public const long SUBJ_OWNERNAME_INFOTYPECODE = 241834275273569021L; // 305329-01203211
        public const long SUBJ_BUILDINGNAME_INFOTYPECODE = 316627527216192174L; // 30532A-02078108
        public const long SUBJ_SHIPNAME_INFOTYPECODE = 316627823319609897L; // 305322-01161111
        public const long SUBJ_SHIPREGISTRATION_INFOTYPECODE = 241834314842008942L; // 305329-01224911
        public const long SUBJ_SHIPOWNER_INFOTYPECODE = 241834349139299790L; // 30532A-01207747
        public const long SUBJ_ARTIFACTNAME_INFOTYPECODE = 316627270992300626L; // 30531F-02038121
        public const long SUBJ_ARTIFACTMAKER_INFOTYPECODE = 241834389700114128L; // 30532A-01231822
        public const long SUBJ_ARTIFACT_ORIG_OWNER_INFOTYPECODE = 241834412513279678L; // 30532A-01554351
        public const long SUBJ_ARTIFACT_CURRENT_OWNER_INFOTYPECODE = 241834438913711185L; // 30532B-01179518
        /// <summary>
        /// The principal, role and relation codes are separate. The relation to informant code
        /// after them is yet another value.
        /// </summary>
        public const long SUBJ_DOC_PRINCIPAL_INFOTYPECODE = 50922524721086872L; // 3049A0-01536682
        public const long SUBJ_DOC_ROLE_INFOTYPECODE = 50922524714726524L; // 3049A0-01756600
        public const long SUBJ_DOC_RELATION_INFOTYPECODE = 50922524720807730L; // 3049A0-01846249
        /// <summary>
        /// The trailing note here reads like the one on DOC_NAME_INFORMANT_INFOTYPECODE, but the
        /// values differ. Go by the value.
        /// </summary>
        public const long SUBJ_DOC_RELATIONTOINFORMANT_INFOTYPECODE = 110936979892539194L; // 3049A8-01406154
        public const long SUBJ_DOC_PAGE_INFOTYPECODE = 50922524713849788L; // 3049A0-00996668
        public const long SUBJ_DOC_LINE_INFOTYPECODE = 50922524713702291L; // 3049A0-00969555
        /// <summary>
        /// SUBJ_DOC_COLUMN_INFOTYPECODE lies far from the page and line codes in value, but like
        /// them it is compared only for equality.
        /// </summary>
        public const long SUBJ_DOC_COLUMN_INFOTYPECODE = 223381801116012728L; // 3049A0-00996663
        public const long SUBJ_DOC_FULLNAME_INFOTYPECODE = 50922524721048290L; // 3049A0-01530176
        public const long SUBJ_DOC_LIFESTATUS_INFOTYPECODE = 117831664569792518L; // 304A35-00986185
        /// <summary>
        /// The name ends in INTOFTYPECODE and is used as it stands. Its value differs from
        /// CBuilding_STYLE further down.
        /// </summary>
        public const long SUBJ_BUILDING_STYLE_INTOFTYPECODE = 84550694951605100L; // 305030-01005090
        public const long SUBJ_DOC_ELECTORALROLLNUM_INFOTYPECODE = 116711098996191803L; // 30479E-00665463
        /// <summary>
        /// The 1935 city, county and state each have their own code, apart from the general city
        /// code.
        /// </summary>
        public const long SUBJ_DOC_1935_CITY_INFOTYPECODE = 50922524720052272L; // 3049A0-01236610
        public const long SUBJ_DOC_1935_COUNTY_INFOTYPECODE = 50922524720301290L; // 3049A0-01301002
        public const long SUBJ_DOC_1935_STATE_INFOTYPECODE = 50922524720343578L; // 3049A0-01313293
        /// <summary>
        /// This value is reused by SUBJ_DOC_DWELLINGNO_INFOTYPECODE. If it changes, change both, or
        /// the two names stop naming one field.
        /// </summary>
        public const long SUBJ_DOC_DWELLINGNUM_INFOTYPECODE = 50922524714174828L; // 3049A0-01498081
        public const long SUBJ_DOC_HOUSENUM_INFOTYPECODE = 50922524713732858L; // 3049A0-00959521
        public const long SUBJ_DOC_STREET_INFOTYPECODE = 50922524714161339L; // 3049A0-01498118
        public const long SUBJ_DOC_FORMERLY_INFOTYPECODE = 50922524721911197L; // 3049A0-01832481
        public const long SUBJ_DOC_ADDRESS_INFOTYPECODE = 50922524720833481L; // 3049A0-01851469
        public const long SUBJ_DOC_PLACE_HABITATION_INFOTYPECODE = 79768377692413626L; // 3049A7-00077394
        public const long SUBJ_DOC_PLACE_RESIDENCE_INFOTYPECODE = 114140977265482669L; // 32BF12-01223925
        public const long SUBJ_DOC_LAST_RESIDENCE_INFOTYPECODE = 117411421449092179L; // 3049A8-01406140
        /// <summary>
        /// This value is the same as PLACE_INFOTYPE_CITY, so a city check against either name
        /// matches the same field.
        /// </summary>
        public const long SUBJ_DOC_CITY_INFOTYPECODE = 50922524714645677L; // 3049A0-01711521
        /// <summary>
        /// The age codes are all different values: age, age next, rounded to five, at death, male,
        /// and the year and month parts. The age at first marriage code further down is yet another
        /// value.
        /// </summary>
        public const long SUBJ_DOC_AGE_INFOTYPECODE = 50922524714005540L; // 3049A0-01317208
        public const long SUBJ_DOC_RACE_INFOTYPECODE = 50922524714433548L; // 3049A0-02010771
        public const long SUBJ_DOC_AGENEXT_INFOTYPECODE = 50922524720713004L; // 3049A0-01751079
        public const long SUBJ_DOC_AGERND5_INFOTYPECODE = 50922524720815894L; // 3049A0-01803276
        public const long SUBJ_DOC_AGEDEATH_INFOTYPECODE = 50922524720755785L; // 3049A0-01899039
        public const long SUBJ_DOC_AGEMALE_INFOTYPECODE = 50922524720524978L; // 3049A0-01436812
        public const long SUBJ_DOC_AGEYEAR_INFOTYPECODE = 183105698916426549L; // 303E36-01182979
        public const long SUBJ_DOC_AGEMONTHS_INFOTYPECODE = 183105810514736472L; // 303E36-00977333
        /// <summary>
        /// The birth date has a whole-date code and separate day, month and year codes.
        /// </summary>
        public const long SUBJ_DOC_BIRTHDATE_INFOTYPECODE = 50922524720610339L; // 3049A0-01315576
        public const long SUBJ_DOC_BIRTHDAY_INFOTYPECODE = 50922524714201076L; // 3049A0-00967516
        public const long SUBJ_DOC_BIRTHMONTH_INFOTYPECODE = 50922524714063248L; // 3049A0-01495163
        public const long SUBJ_DOC_BIRTHYEAR_INFOTYPECODE = 50922524713841696L; // 3049A0-01022791
        /// <summary>
        /// Each birthplace field for a region or form has its own code, from the Canada, England
        /// and Ireland variants to the general, parish and US ones.
        /// </summary>
        public const long SUBJ_DOC_B1851_INFOTYPECODE = 50922524720880146L; // 3049A0-00969885
        public const long SUBJ_DOC_BPLACECANADA_INFOTYPECODE = 50922524721094436L; // 3049A0-01542022
        public const long SUBJ_DOC_BPLACE_ENG_IRELAND_INFOTYPECODE = 50922524720945819L; // 3049A0-01332838
        public const long SUBJ_DOC_BPLACE_ENG_SCOT_IREL_INFOTYPECODE = 50922524720964333L; // 3049A0-01332162
        public const long SUBJ_DOC_BPLACE_GENERAL_INFOTYPECODE = 50922524714147297L; // 3049A0-01498120
        public const long SUBJ_DOC_BPLACE_PARISH_INFOTYPECODE = 114452674930478259L; // 32C27C-01335804
        public const long SUBJ_DOC_BPLACE_SCOT_IREL_INFOTYPECODE = 50922524720911742L; // 3049A0-01332830
        public const long SUBJ_DOC_BPLACE_US_INFOTYPECODE = 50922524721337851L; // 3049A0-01666262
        /// <summary>
        /// Born in the same county, and mother or father born abroad, are three separate codes.
        /// </summary>
        public const long SUBJ_DOC_BORNSAMECOUNTY_INFOTYPECODE = 50922524720980022L; // 3049A0-01820367
        public const long SUBJ_DOC_MOTHERFOREIGNBORN_INFOTYPECODE = 50922524719543729L; // 3049A0-01821758
        public const long SUBJ_DOC_FATHERFOREIGNBORN_INFOTYPECODE = 50922524719486388L; // 3049A0-01820497
        /// <summary>
        /// Cause of death, contributing cause and days ill each have their own code.
        /// </summary>
        public const long SUBJ_DOC_CAUSEDEATH_INFOTYPECODE = 50922524714565451L; // 3049A0-01666239
        public const long SUBJ_DOC_CONTRIBCAUSEDEATH_INFOTYPECODE = 50922524721245589L; // 3049A0-01666284
        public const long SUBJ_DOC_NUMBERDAYSILL_INFOTYPECODE = 50922524721385083L; // 3049A0-01666281
        /// <summary>
        /// SUBJ_DOC_DIEDVOYAGE_INFOTYPECODE differs from SUBJ_DOC_DIED_ON_VOYAGEYN_INFOTYPECODE
        /// further down, so the two voyage-death fields are separate.
        /// </summary>
        public const long SUBJ_DOC_DIEDVOYAGE_INFOTYPECODE = 116986755369461474L; // 30497E-01874416
        /// <summary>
        /// The death date has a whole-date code plus day, month and year codes. The funeral date,
        /// burial date and burial address follow with their own codes.
        /// </summary>
        public const long SUBJ_DOC_DEATHDATE_INFOTYPECODE = 50922524721291744L; // 3049A0-01573049
        public const long SUBJ_DOC_DEATHDAY_INFOTYPECODE = 50922524720550486L; // 3049A0-01334159
        public const long SUBJ_DOC_DEATHMONTH_INFOTYPECODE = 50922524720513289L; // 3049A0-01270330
        public const long SUBJ_DOC_DEATHYEAR_INFOTYPECODE = 50922524720763598L; // 3049A0-01410788
        public const long SUBJ_DOC_FUNERALDATE_INFOTYPECODE = 118752652144786496L; // 304B09-02165011
        public const long SUBJ_DOC_BURIALDATE_INFOTYPECODE = 118752670665837020L; // 304B09-02210425
        public const long SUBJ_DOC_BURIALADDRESS_INFOTYPECODE = 50922524714367428L; // 3049A0-01666276
        /// <summary>
        /// The marriage fields are marital status, the date, month and year, years married, age at
        /// first marriage, maiden surname, number of marriages and marriage in the past year, each
        /// with its own code.
        /// </summary>
        public const long SUBJ_DOC_MARITALSTATUS_INFOTYPECODE = 50922524714489499L; // 3049A0-01754304
        public const long SUBJ_DOC_MARRDATE_INFOTYPECODE = 75132283779391651L; // 3049CF-02067414
        public const long SUBJ_DOC_MARRMONTH_INFOTYPECODE = 50922524720392034L; // 3049A0-01266003
        public const long SUBJ_DOC_MARRYEAR_INFOTYPECODE = 50922524720530715L; // 3049A0-01341405
        public const long SUBJ_DOC_YEARSMARRIED_INFOTYPECODE = 50922524720173115L; // 3049A0-01301530
        public const long SUBJ_DOC_AGEFIRSTMARRIAGE_INFOTYPECODE = 50922524720574864L; // 3049A0-01401478
        public const long SUBJ_DOC_MAIDENSURNAME_INFOTYPECODE = 114452612991724898L; // 32C27C-01019892
        public const long SUBJ_DOC_NUMBER_OF_MARRIAGES_INFOTYPECODE = 80503358501375594L; // 3049A6-01401478
        public const long SUBJ_DOC_MARRMONPASTYR_INFOTYPECODE = 100250285282143162L; // 3049AD-00941621
        /// <summary>
        /// Language, naturalization and nationality fields each have their own code. That includes
        /// the two France codes and the passage and treatment codes.
        /// </summary>
        public const long SUBJ_DOC_MTONGUE_INFOTYPECODE = 50922524720378216L; // 3049A0-01265213
        public const long SUBJ_DOC_NATYEAR_INFOTYPECODE = 50922524720487789L; // 3049A0-01353404
        public const long SUBJ_DOC_IMMIGRATIONYEAR_INFOTYPECODE = 50922524720363838L; // 3049A0-01267301
        public const long SUBJ_DOC_NATURALIZATIONSTATUS_INFOTYPECODE = 50922524720139924L; // 3049A0-01280134
        public const long SUBJ_DOC_BORNINFRANCE_INFOTYPECODE = 75906008914889961L; // 3049C8-01564600
        public const long SUBJ_DOC_NATURALIZEDINFRANCE_INFOTYPECODE = 75906042740641792L; // 3049C8-01564622
        public const long SUBJ_DOC_NATIONALITY_INFOTYPECODE = 50922524721082570L; // 3049A0-01674457
        public const long SUBJ_DOC_PLANSTOBECITIZEN_INFOTYPECODE = 116986823819535242L; // 30497E-02113533
        public const long SUBJ_DOC_PASSAGE_PAID_BY_INFOTYPECODE = 119241216508497988L; // 30512D-01152606
        public const long SUBJ_DOC_TREAT_IMMIGRANT_INFOTYPECODE = 80967806839498637L; // 3049AD-01162902
        /// <summary>
        /// SUBJ_DOC_OCCUPATION_INFOTYPECODE and SUBJ_DOC_INDUSTRY_INFOTYPECODE differ by one in
        /// their trailing notes. The values themselves are far apart.
        /// </summary>
        public const long SUBJ_DOC_OCCUPATION_INFOTYPECODE = 50922524714002578L; // 3049A0-01509763
        public const long SUBJ_DOC_OCCUPATION1935_INFOTYPECODE = 114449532212808297L; // 32C27C-00523145
        public const long SUBJ_DOC_INDUSTRY_INFOTYPECODE = 50922524720299331L; // 3049A0-01509764
        public const long SUBJ_DOC_RELIGION_INFOTYPECODE = 50922524720552453L; // 3049A0-01410779
        public const long SUBJ_DOC_GRAVEMARKERTYPE_INFOTYPECODE = 226067049658966845L; // 30495D-00774459
        /// <summary>
        /// The employment fields each have their own code: employer, place, position, job
        /// description, and start and end dates.
        /// </summary>
        public const long SUBJ_DOC_EMPLOYERNAME_INFOTYPECODE = 50922524714186014L; // 3049A0-01349238
        public const long SUBJ_DOC_PLACEEMPLOYMENT_INFOTYPECODE = 50922524721187985L; // 3049A0-01542760
        public const long SUBJ_DOC_WORKPOSITION_INFOTYPECODE = 117616368408155507L; // 304F4C-01056859
        public const long SUBJ_DOC_JOBDESC_INFOTYPECODE = 117616439320417192L; // 304F4C-01260071
        public const long SUBJ_DOC_STARTDATE_EMPLOYMENT_INFOTYPECODE = 117616181144697881L; // 304F4C-02021465
        public const long SUBJ_DOC_ENDDATE_EMPLOYMENT_INFOTYPECODE = 117616289219424856L; // 304F4C-01800677
        /// <summary>
        /// The enumeration date has day, month and year codes plus a whole-date code,
        /// SUBJ_DOC_ENUMDATE_INFOTYPECODE.
        /// </summary>
        public const long SUBJ_DOC_ENUMDAY_INFOTYPECODE = 50922524714610257L; // 3049A0-01708512
        public const long SUBJ_DOC_ENUMMONTH_INFOTYPECODE = 50922524714607544L; // 3049A0-01708978
        public const long SUBJ_DOC_ENUMYEAR_INFOTYPECODE = 50922524714630385L; // 3049A0-01708264
        public const long SUBJ_DOC_ENUMDATE_INFOTYPECODE = 118757653798070029L; // 3049DC-00415230
        /// <summary>
        /// Children born, dead and living are three separate counts, each with its own code.
        /// </summary>
        public const long SUBJ_DOC_CHILDRENBORN_INFOTYPECODE = 50922524720398754L; // 3049A0-01264813
        public const long SUBJ_DOC_CHILDRENDEAD_INFOTYPECODE = 50922524714434501L; // 3049A0-01699302
        public const long SUBJ_DOC_CHILDRENLIVING_INFOTYPECODE = 50922524714545885L; // 3049A0-01752258
        public const long SUBJ_DOC_SEX_INFOTYPECODE = 50922524714169122L; // 3049A0-01487058
        /// <summary>
        /// Real estate, personal estate and owned or rented are separate codes. The SSN code
        /// follows them.
        /// </summary>
        public const long SUBJ_DOC_REALESTATE_INFOTYPECODE = 50922524715481387L; // 3049A0-01456744
        public const long SUBJ_DOC_PERSONALESTATE_INFOTYPECODE = 50922524719738680L; // 3049A0-01349233
        public const long SUBJ_DOC_OWNEDRENTED_INFOTYPECODE = 50922524720042964L; // 3049A0-01464125
        public const long SUBJ_DOC_SSN_INFOTYPECODE = 50922524714536961L; // 3049A0-01821743
        public const long SUBJ_DOC_DIED_ON_VOYAGEYN_INFOTYPECODE = 119599561427927075L; // 30521F-02159131
        /// <summary>
        /// The name-of-place fields each have a code: place, church, school, funeral, death, birth,
        /// burial and court. The court ID comes after them with its own code.
        /// </summary>
        public const long SUBJ_DOC_NAME_PLACE_INFOTYPECODE = 50922524721001405L; // 3049A0-01340082
        /// <summary>
        /// This value is shared with PLACE_CHURCH. The funeral and burial place names here share
        /// theirs with PLACE_FUNERAL and PLACE_BURIAL, so a change to one name of a pair must be
        /// made to the other.
        /// </summary>
        public const long SUBJ_DOC_NAMECHURCH_INFOTYPECODE = 50922524721152629L; // 3049A0-01532340
        public const long SUBJ_DOC_NAMESCHOOL_INFOTYPECODE = 50922524721156305L; // 3049A0-01533176
        public const long SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE = 80956340184419648L; // 3049AA-01284400
        public const long SUBJ_DOC_NAMEDEATHPLACE_INFOTYPECODE = 50922524714638869L; // 3049A0-01713434
        public const long SUBJ_DOC_NAMEBIRTHPLACE_INFOTYPECODE = 50922524721491818L; // 3049A0-01363416
        public const long SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE = 50922524714527011L; // 3049A0-01752310
        public const long SUBJ_DOC_NAMECOURT_INFOTYPECODE = 50922524721032059L; // 3049A0-01538282
        public const long SUBJ_DOC_COURTID_INFOTYPECODE = 117829279121554250L; // 3049F3-01472651
        /// <summary>
        /// The online grave ID and online credit codes are distinct values.
        /// </summary>
        public const long SUBJ_DOC_ONLINE_GRAVEID_INFOTYPECODE = 226898029849379982L; // 3049C2-01775953
        public const long SUBJ_DOC_ONLINE_CREDIT_INFOTYPECODE = 314165921386933668L; // 304687-02055732
        /// <summary>
        /// The personal characteristics codes cover general, height, weight, feet, inches,
        /// complexion, eyes, hair and marks. HGT and WGT carry the same trailing note but different
        /// values, and only the value is compared.
        /// </summary>
        public const long SUBJ_DOC_PERSCHAR_GEN_INFOTYPECODE = 50922524721127387L; // 3049A0-01520694
        public const long SUBJ_DOC_PERSCHAR_HGT_INFOTYPECODE = 114396769118373148L; // 3049CC-01103386
        public const long SUBJ_DOC_PERSCHAR_WGT_INFOTYPECODE = 114396808747089507L; // 3049CC-01103386
        public const long SUBJ_DOC_PERSCHAR_HGTFT_INFOTYPECODE = 114396779321051049L; // 3049CC-01103387
        public const long SUBJ_DOC_PERSCHAR_HGTIN_INFOTYPECODE = 114396790429273140L; // 3049CC-02070635
        public const long SUBJ_DOC_PERSCHAR_COMPLEX_INFOTYPECODE = 114396756429558073L; // 3049CC-02068678
        public const long SUBJ_DOC_PERSCHAR_EYE_INFOTYPECODE = 114396718182280635L; // 3049CC-02068122
        public const long SUBJ_DOC_PERSCHAR_HAIR_INFOTYPECODE = 114396743904714621L; // 3049CC-02062842
        public const long SUBJ_DOC_PERSCHAR_MARKS_INFOTYPECODE = 114396820871115252L; // 3049CC-02068813
        /// <summary>
        /// The land description fields each have a code: lot, property description, range,
        /// township, section and acres. The description has plain, memo and grid forms with three
        /// distinct values.
        /// </summary>
        public const long SUBJ_DOC_LOTNO_INFOTYPECODE = 50922524713861731L; // 3049A0-00999051
        public const long SUBJ_DOC_PROPDESC_INFOTYPECODE = 80884560780198036L; // 3049A6-00815362
        public const long SUBJ_DOC_PROPDESCMEMO_INFOTYPECODE = 79769288290518896L; // Memo
        public const long SUBJ_DOC_PROPDESCGRID_INFOTYPECODE = 79700168046006645L; // Grid
        public const long SUBJ_DOC_RANGENO_INFOTYPECODE = 50922524713684864L; // 3049A0-00980931
        public const long SUBJ_DOC_TOWNSHIPNO_INFOTYPECODE = 50922524714103602L; // 3049A0-00968041
        public const long SUBJ_DOC_SECTIONNO_INFOTYPECODE = 50922524713796182L; // 3049A0-02129961
        public const long SUBJ_DOC_ACRES_INFOTYPECODE = 50922524713736826L; // 3049A0-00962390
        /// <summary>
        /// Same value as SUBJ_DOC_DWELLINGNUM_INFOTYPECODE.
        /// </summary>
        public const long SUBJ_DOC_DWELLINGNO_INFOTYPECODE = 50922524714174828L; // 3049A0-01498081
        /// <summary>
        /// The family, petition, certificate and enumeration district numbers are four distinct
        /// codes.
        /// </summary>
        public const long SUBJ_DOC_FAMILYNO_INFOTYPECODE = 50922524715738101L; // 3049A0-01833797
        public const long SUBJ_DOC_PETITIONNUM_INFOTYPECODE = 116710274569661750L; // 30479A-00631175
        public const long SUBJ_DOC_CERTIFICATENUM_INFOTYPECODE = 77446637764541726L; // 3049A0-01720598
        public const long SUBJ_DOC_ENUMDISTR_INFOTYPECODE = 50922524713276075L; // 3049A0-00924762
        /// <summary>
        /// Activities, office held and honors come as grid-memo and memo pairs with different
        /// values. Each also has a plain field, so the three forms of one field never match each
        /// other.
        /// </summary>
        public const long SUBJ_DOC_ACTIVITIES_GRIDMEMO_INFOTYPECODE = 118969111420205288L; // 304B76-00356284
        public const long SUBJ_DOC_ACTIVITIES_MEMO_INFOTYPECODE = 118969086846357294L; // 304B76-00306474
        public const long SUBJ_DOC_ACTIVITIES_DESC_INFOTYPECODE = 50922524713898680L; // 3049A0-01347340
        public const long SUBJ_DOC_OFFICE_HELD_GRIDMEMO_INFOTYPECODE = 119166352108311352L; // 304D1D-00110865
        public const long SUBJ_DOC_OFFICE_HELD_MEMO_INFOTYPECODE = 119166288842598246L; // 304D1D-01258893
        public const long SUBJ_DOC_OFFICE_HELD_INFOTYPECODE = 50922524713782721L; // 3049A0-00992062
        /// <summary>
        /// The admission, discharge and enlistment dates each have their own code.
        /// </summary>
        public const long SUBJ_DOC_ADMISSIONDATE_INFOTYPECODE = 119176302019446098L; // 304D1D-01654601
        public const long SUBJ_DOC_DISCHARGEDATE_INFOTYPECODE = 80296231087359520L; // 3049A6-00059251
        public const long SUBJ_DOC_ENLISTMENTDATE_INFOTYPECODE = 80296193443345561L; // 3049A6-00053483
        public const long SUBJ_DOC_HONORS_REC_GRIDMEMO_INFOTYPECODE = 119174669407506267L; // 304D1D-00111784
        public const long SUBJ_DOC_HONORS_REC_MEMO_INFOTYPECODE = 119174612385654485L; // 304D1D-00349557
        public const long SUBJ_DOC_ACCOMPLISHMENT_INFOTYPECODE = 119174532087737358L; // 304D1D-00272762
        /// <summary>
        /// The school fields are all distinct: within the year, financial aid, study program, year
        /// in school and grade completed.
        /// </summary>
        public const long SUBJ_DOC_SCHOOL_WITHIN_YEAR_INFOTYPECODE = 50922524715602323L; // 3049A0-01828703
        public const long SUBJ_DOC_FINANCIAL_ASSISTANCE_INFOTYPECODE = 119177312678432444L; // 304D1D-00406410
        public const long SUBJ_DOC_STUDY_PROGRAM_INFOTYPECODE = 118969146957926043L; // 304B76-00356280
        public const long SUBJ_DOC_YEAR_IN_SCHOOOL_INFOTYPECODE = 50922524713839730L; // 3049A0-01022751
        public const long SUBJ_DOC_SCHOOL_GRADE_COMPLETED_INFOTYPECODE = 50922524720448285L; // 3049A0-01341648
        /// <summary>
        /// The military fields each have their own code, covering branch, organization, unit, rank,
        /// service number, length of service and means of entry. The next of kin, grave number,
        /// veteran and war service codes follow.
        /// </summary>
        public const long SUBJ_DOC_MILITARY_SVC_BRANCH_INFOTYPECODE = 80296161750077217L; // 3049A6-00054705
        public const long SUBJ_DOC_MILITARY_ORGANIZATION_INFOTYPECODE = 80296127185706394L; // 3049A6-00055522
        public const long SUBJ_DOC_MILITARY_UNIT_INFOTYPECODE = 80296100402694877L; // 3049A6-00058244
        public const long SUBJ_DOC_MILITARY_RANK_INFOTYPECODE = 80296073281355179L; // 3049A6-00063218
        public const long SUBJ_DOC_MILITARY_SVC_NUMBER_INFOTYPECODE = 117615933300200934L; // 304F4C-01067843
        public const long SUBJ_DOC_MILITARY_LENGTH_SVC_INFOTYPECODE = 80296259708556070L; // 3049A6-00052800
        public const long SUBJ_DOC_MILITARY_MEANS_ENTRY_INFOTYPECODE = 117616542391627429L; // 304F4C-01034191
        public const long SUBJ_DOC_NEXT_KIN_INFOTYPECODE = 114140931370963446L; // 32BF12-01292598
        public const long SUBJ_DOC_GRAVE_NUMBER_INFOTYPECODE = 80958425755159174L; // 3049AA-01050274
        public const long SUBJ_DOC_VETERAN_INFOTYPECODE = 50922524720885844L; // 3049A0-00973674
        public const long SUBJ_DOC_WAR_SERVICE_INFOTYPECODE = 50922524720832864L; // 3049A0-01884510
        /// <summary>
        /// Property name, plot size and cremated are separate codes.
        /// </summary>
        public const long SUBJ_DOC_PROPERTY_NAME_INFOTYPECODE = 118889312657145532L; // 304B3A-00495531
        public const long SUBJ_DOC_PLOT_SIZE_INFOTYPECODE = 119247147886031043L; // 30510D-01978195
        public const long SUBJ_DOC_CREMATED_INFOTYPECODE = 50922524721028725L; // 3049A0-01530194
        /// <summary>
        /// The five general memo codes are distinct values numbered 1 to 5 in their names. They are
        /// not consecutive numbers.
        /// </summary>
        public const long SUBJ_DOC_GENERAL_1_MEMO_INFOTYPECODE = 119245636484868673L; // 30510D-00121738
        public const long SUBJ_DOC_GENERAL_2_MEMO_INFOTYPECODE = 119245699087927050L; // 30510D-00247340
        public const long SUBJ_DOC_GENERAL_3_MEMO_INFOTYPECODE = 119245710137088691L; // 30510D-00246815
        public const long SUBJ_DOC_GENERAL_4_MEMO_INFOTYPECODE = 119245721541638989L; // 30510D-00212501
        public const long SUBJ_DOC_GENERAL_5_MEMO_INFOTYPECODE = 119245733027761462L; // 30510D-00285176
        /// <summary>
        /// The UK class, piece and folio codes come next, then the schedule number and municipal
        /// borough codes, each a separate value.
        /// </summary>
        public const long SUBJ_DOC_UKCLASS_INFOTYPECODE = 50922524720546853L; // 3049A0-01709147
        public const long SUBJ_DOC_UKPIECE_INFOTYPECODE = 50922524720743642L; // 3049A0-01750469
        public const long SUBJ_DOC_UKFOLIO_INFOTYPECODE = 50922524720874925L; // 3049A0-01807320
        public const long SUBJ_DOC_SCHEDULE_NO_INFOTYPECODE = 50922524720562412L; // 3049A0-01709119
        public const long SUBJ_DOC_MUNICIPALBOROUGH_INFOTYPECODE = 50922524713373993L; // 3049A0-00930601
        /// <summary>
        /// The research codes rise in value in the order they are declared, from title to the
        /// objective summary. Only equality matters when they are compared.
        /// </summary>
        public const long RESEARCH_TITLE_INFOTYPECODE = 130148934418327662L; // 3049D7-00988069
        public const long RESEARCH_ALTID_INFOTYPECODE = 130149011777540362L; // 3049D7-00092026
        public const long RESEARCH_STATUS_INFOTYPECODE = 130149033690769550L; // 3049D7-00733468
        public const long RESEARCH_PURPOSE_INFOTYPECODE = 130149200491573633L; // 3049D7-01013265
        public const long RESEARCH_DESC_INFOTYPECODE = 130149239476454840L; // 3049D7-01013356
        public const long RESEARCH_COMMENTS_INFOTYPECODE = 130149252175074644L; // 3049D7-01013266
        public const long RESEARCH_PRIORITY_INFOTYPECODE = 130149286881543050L; // 3049D7-01013264
        public const long RESEARCH_COMPLETED_INFOTYPECODE = 130149317878180894L; // 3049D7-01013267
        public const long RESEARCH_HIDDEN_INFOTYPECODE = 130149338730928745L; // 3049D7-01013262
        public const long RESEARCH_ID_INFOTYPECODE = 130149360198672003L; // 3049D7-00823503
        public const long RESEARCH_OBJECTIVE_INFOTYPECODE = 130149387297795389L; // 3049D7-00299150
        public const long RESEARCH_KNOWN_INFOTYPECODE = 130149401593291340L; // 3049D7-01024368
        public const long RESEARCH_THEORY_INFOTYPECODE = 130149412972962956L; // 3049D7-01024370
        public const long RESEARCH_RESULTS_INFOTYPECODE = 130149422459603305L; // 3049D7-01024372
        public const long RESEARCH_USERRATING_INFOTYPECODE = 130149437622055970L; // 3049D7-01024355
        public const long RESEARCH_TASKTYPE_INFOTYPECODE = 130149467891530934L; // 3049D7-01024374
        public const long RESEARCH_RESEARCHERID_INFOTYPECODE = 130149501135816302L; // 3049D7-01024378
        public const long RESEARCH_SEARCHPARAMS_INFOTYPECODE = 130149555423680286L; // 3049D7-01024386
        public const long RESEARCH_STARTDATE_INFOTYPECODE = 130149578016484238L; // 3049D7-00920613
        public const long RESEARCH_ENDDATE_INFOTYPECODE = 130149591038041269L; // 3049D7-00920614
        public const long RESEARCH_PROJSUM_INFOTYPECODE = 130152668416141595L; // 3049D7-00091974
        public const long RESEARCH_OBJSUM_INFOTYPECODE = 130152697751926723L; // 3049D7-00091973
        /// <summary>
        /// Date created and date updated are the two record timestamp fields, each with its own
        /// code.
        /// </summary>
        public const long DATE_CREATED_INFOTYPECODE = 130214658422669781L; // 3049D8-00107529
        public const long DATE_UPDATED_INFOTYPECODE = 130214676049067803L; // 3049D8-00091546
        
        /// <summary>
        /// The LOC_ codes and the matching PLACE_INFOTYPE_ codes further down hold the same values
        /// for country, admin orders, parish, township and locality.
        /// </summary>
        public const long LOC_COUNTRY_INFOTYPECODE = 50922524710717917L; // 3049A0-00529999
        public const long LOC_1ST_ORDER_INFOTYPECODE = 50922524721441076L; // 3049A0-01920099
        public const long LOC_2ND_ORDER_INFOTYPECODE = 50922524721093122L; // 3049A0-01530000
        public const long LOC_3RD_ORDER_INFOTYPECODE = 50922524721353574L; // 3049A0-01660000
        public const long LOC_TOWNSHIP_INFOTYPECODE = 50922524713647603L; // 3049A0-00940000
        public const long LOC_PARISH_INFOTYPECODE = 50922524713265689L; // 3049A0-01200000
        public const long LOC_LOCALITY_INFOTYPECODE = 50922524713571722L; // 3049A0-00920000
        /// <summary>
        /// LOC_VILLAGE_INFOTYPECODE and LABEL_ONLY_INFOTYPECODE have no PLACE_INFOTYPE_ twin. The
        /// LOC_ codes above them do.
        /// </summary>
        public const long LOC_VILLAGE_INFOTYPECODE = 50922524713465347L; // 3049A0-00826676
        public const long LABEL_ONLY_INFOTYPECODE = 50922524720682173L; // 3049A0-01240295

        /// <summary>
        /// Navigation node codes. Each is paired with the XML file named in its comment, which lays
        /// out that screen or group.
        /// </summary>
        public const long DOCUMENTS_IMAGES_SCREEN = 50919782746319187L; // 3049A0-00260422 NavigationData.xml
        public const long GENERIC_GROUP = 50919782746649404L; // 3049A0-00261380 GenericDocuments.xml
        public const long RELIGIOUS_RECS_GROUP = 50919782746476683L; // 3049A0-00261381 ReligiousRecords.xml
        public const long DIRECTORIES_GROUP = 50919782746299556L; // 3049A0-00261384 Directories.xml
        public const long NEWSPAPERS_GROUP = 50919782746392794L; // 3049A0-00261385 Newspapers.xml
        public const long CORRESPONDENCE_GROUP = 50919782746225440L; // 3049A0-00261466 Correspondence.xml
        public const long IMAGES_GROUP = 50919782746216930L; // 3049A0-00261467 Images.xml
        public const long BUSINESS_RECS_GROUP = 50919782746301421L; // 3049A0-00261468 BusinessRecords.xml
        public const long VITAL_RECS_GROUP = 50919782746321721L; // 3049A0-00261469 VitalRecords.xml
        public const long LAND_PROP_GROUP = 50919782746372850L; // 3049A0-00261592 LandProperty.xml
        public const long WILLS_PROBATE_GROUP = 50919782746538141L; // 3049A0-00261620 Probate.xml
        public const long DOCUMENT_OVERVIEW_GROUP = 50919782746631922L; // 3049A0-00314086 DocumentGroup.xml
        /// <summary>
        /// Several of these codes carry NavigationData.xml in their note. The codes themselves are
        /// all different values.
        /// </summary>
        public const long CENSUS_USSTATE_GROUP = 50919782747095480L; // 3049A0-01541864 NavigationData.xml
        public const long MILITARY_RECS_GROUP = 50919782746638557L; // 3049A0-00261386 MilitaryRecords.xml
        public const long FAVORITE_RECS_GROUP = 50919782746507724L; // 3049A0-01329680 Favorites.xml
        public const long MIGRATION_TRAVEL_GROUP = 50919782746898266L; // 3049A0-01542704 MigrationTravel.xml
        public const long LEGAL_RECS_GROUP = 62841861126295730L; // 3049A3-01244681 LegalRecords.xml
        public const long HISTORICAL_RECS_GROUP = 84516745283697346L; // 3049A7-01205406 HistoricalRecs.xml
        public const long ALL_CENSUSES = 82928144543919057L; // 3049A7-01037290 NavigationData.xml
        public const long ALL_DOCUMENTS = 82927114939883488L; // 3049A7-01051966 NavigationData.xml
        /// <summary>
        /// Same value as DOCUMENTS_IMAGES_SCREEN, so a test against either name matches the same
        /// node.
        /// </summary>
        public const long ALL_DOCUMENTS_AND_IMAGES = 50919782746319187L; // 505d16cae196fba
        /// <summary>
        /// ALL_SOURCES, CIVIL_RECORDS_GROUP and MEDIA_EXPLR_GROUP are separate nodes, each with its
        /// own value.
        /// </summary>
        public const long ALL_SOURCES = 96511117867637844L; // 3049AE-00949932 NavigationData.xml
        public const long CIVIL_RECORDS_GROUP = 82926535877273819L; // 3049A7-01043139 CivilRecords.xml
        public const long MEDIA_EXPLR_GROUP = 305994984583697557L; // 304557-01709252 MediaGroup.xml
        public const long SUBJECT_EVENTS_LIST = 113467256832813813L; // 3049A8-00034407 SubjectEvents.xml
        public const long SUBJECT_FAMILY_LIST = 113472437378033361L; // 3049A8-00035731 SubjectFamily.xml
        public const long SUBJECT_GROUPS_LIST = 113472448921606353L; // 32BF12-01315851 SubjectGroups.xml
        public const long SUBJECT_CENSUSES_LIST = 113472457820781243L; // 3049A8-00035896 SubjectCensuses.xml
        public const long SUBJECT_DIRECTORIES_LIST = 113472465519078630L; // 3049A8-00035977 SubjectDirectories.xml
        /// <summary>
        /// Most SUBJECT_*_LIST codes from SUBJECT_DIRECTORIES_LIST to SUBJECT_ARTIFACT_OTHER_LIST
        /// sit one apart in value, in a different order from the one they are declared in. A new
        /// list needs a value none of them already holds.
        /// </summary>
        public const long SUBJECT_CIVIL_LIST = 113472465519078631L; // 3049A8-00035510 SubjectCivilRecords.xml
        public const long SUBJECT_GENERIC_LIST = 113472465519078639L; // 3049A8-00035976 SubjectGenericRecords.xml
        public const long SUBJECT_COMMUNICATIONS_LIST = 113472465519078640L; // 3049A8-00035723 SubjectCommunications.xml
        public const long SUBJECT_RELIGIOUS_LIST = 113472465519078632L; // 3049A8-00035578 SubjectReligiousRecords.xml
        public const long SUBJECT_LAND_LIST = 113472465519078641L; // 3049A8-00035717 SubjectLand.xml
        public const long SUBJECT_NEWS_LIST = 113472465519078633L; // 3049A8-00035713 SubjectNews.xml
        public const long SUBJECT_BUSINESS_LIST = 113472465519078634L; // 3049A8-00035920 SubjectBusiness.xml
        public const long SUBJECT_HISTORICAL_LIST = 113472465519078635L; // 3049A8-00035790 SubjectHistorical.xml
        public const long SUBJECT_P_OTHER_LIST = 113472465519078636L; // 3049A8-00034139 SubjectPersonOthers.xml
        public const long SUBJECT_BUS_OTHER_LIST = 113472465519078637L; // 3049A8-00035782 SubjectBusinessOthers.xml
        public const long SUBJECT_BLDG_OTHER_LIST = 113472465519078638L; // 3049A8-00035490 SubjectBuildingOthers.xml
        public const long SUBJECT_SHIP_OTHER_LIST = 113472465519078642L; // 304536-02132480 SubjectShipOthers.xml
        public const long SUBJECT_ARTIFACT_OTHER_LIST = 113472465519078643L; // 304536-02141441 SubjectArtifactOthers.xml
        public const long SUBJECT_IMAGES_LIST = 113472470906457694L; // 3049A8-00035220 SubjectImages.xml
        public const long SUBJECT_TASKS_LIST = 113472477268758699L; // 3049A8-00035765 SubjectTasks.xml
        public const long SUBJECT_LINKS_LIST = 113472483465194788L; // 3049A8-01300766 SubjectLinksHost.xml
        /// <summary>
        /// The planning lists come next. SOURCE_INFORECS_LIST below is PLANNING_SEARCHRESULTS_LIST
        /// plus one, and the two are still different nodes.
        /// </summary>
        public const long PLANNING_OBJECTIVES_LIST = 130986808952196037L; // 3049A8-00043697 ResearchObjectives.xml
        public const long PLANNING_TASKS_LIST = 130987118591740995L; // 3049A8-00043710 PlanningTasks.xml
        public const long PLANNING_SEARCHRESULTS_LIST = 131762954243777787L; // 30495F-00043814 PlanningResults.xml
        public const long SOURCE_INFORECS_LIST = 131762954243777788L; // 3049A8-00035843 SourceInfoRecs.xml
        /// <summary>
        /// Each kind of source (book, certificate, journal, news, register, document, image,
        /// website, communications) has its own list code. SOURCE_ALL_INFORECS_LIST covers all of
        /// them.
        /// </summary>
        public const long SOURCE_BOOK_INFORECS_LIST = 273908250448047249L; // 30521E-01273920 SourceInfoRecsBook.xml
        public const long SOURCE_CERT_INFORECS_LIST = 273908272593753978L; // 30521E-01273923 SourceInfoRecsCert.xml
        public const long SOURCE_JOURNAL_INFORECS_LIST = 273908280185512363L; // 30521E-01273921 SourceInfoRecsJournal.xml
        public const long SOURCE_NEWS_INFORECS_LIST = 273908287583886614L; // 30521E-01273926 SourceInfoRecsNews.xml
        public const long SOURCE_REG_INFORECS_LIST = 273908292018955009L; // 30521E-01273922 SourceInfoRecsReg.xml
        public const long SOURCE_DOC_INFORECS_LIST = 273908296104579926L; // 30521E-01273924 SourceInfoRecsDoc.xml
        public const long SOURCE_IMAGE_INFORECS_LIST = 273908305103689131L; // 30521E-01273925 SourceInfoRecsImage.xml
        public const long SOURCE_WEBSITE_INFORECS_LIST = 273908374288193502L; // SourceInfoRecsWebsite.xml
        public const long SOURCE_COMMS_INFORECS_LIST = 273908383012261688L; // 30521E-01273928 SourceInfoRecsComms.xml
        public const long SOURCE_ALL_INFORECS_LIST = 273908386546342957L; // 30521E-01273929 SourceInfoRecsAll.xml
        /// <summary>
        /// The document, source and repository task lists are three separate codes.
        /// EXTERNAL_LINKS_LIST follows.
        /// </summary>
        public const long DOC_TASKS_LIST = 134929273774849531L; // 30521E-01400494 DocumentTasks.xml
        public const long SOURCE_TASKS_LIST = 134929309812365058L; // 30521E-01400493 SourceTasks.xml
        public const long REPOS_TASKS_LIST = 134929668575522158L; // 30521E-01400487 ReposTasks.xml
        public const long EXTERNAL_LINKS_LIST = 50919782746565912L; // 3049A0-00360311 ExtLinks.xml
        public const long DTM_FENVALIX_GRID = 208822081011283152L; // 3049C1-01628061
        /// <summary>
        /// The media templates for map, photo, audio and video are four distinct codes.
        /// </summary>
        public const long MAP_TEMPLATE = 50922030588526043L; // 3049A1-00855680
        public const long PHOTO_TEMPLATE = 50922030588982680L; // 3049A1-00820181
        public const long AUDIO_TEMPLATE = 50922030589909349L; // 3049A1-00832008
        public const long VIDEO_TEMPLATE = 50922030589897915L; // 3049A1-00835785
        public const long EARLYSHIP_TEMPLATE = 50922030588832502L; // 3049A1-00803953
        /// <summary>
        /// Each ship template has a tab variant with a different value. For example,
        /// EARLYSHIP_TEMPLATE and EARLYSHIPTAB_TEMPLATE never match.
        /// </summary>
        public const long EARLYSHIPTAB_TEMPLATE = 101166872666813571L; // 30492E-00803953
		public const long LATERSHIP_TEMPLATE = 50922030588902601L; // 3049A1-00807035
        public const long LATERSHIPTAB_TEMPLATE = 101164701580753858L; // 30492E-00807035
        public const long GENERIC_SHIP_TEMPLATE = 200869209215009388L; // 3049019-01486121
        /// <summary>
        /// The name is spelled CORRESPONDECE_TEMPLATE and used as it stands.
        /// </summary>
        public const long CORRESPONDECE_TEMPLATE = 50922030588521848L; // 3049A1-00810234
        public const long INTERVIEW_TEMPLATE = 80958889161387545L; // 3049A6-01709175

        /// <summary>
        /// The subjects screen node and its four groups: people, businesses, buildings and ships.
        /// ARTIFACTS_GROUP comes last.
        /// </summary>
        public const long SUBJECTS_SCREEN = 50919782746522858L; // 30492D-02071164 NavigationData.xml
        public const long PEOPLE_GROUP = 50919782746606561L;  // 30492D-01784304 People.xml
        public const long BUSINESSES_GROUP = 50919782746344993L; // 30492D-01784306 Business.xml
        public const long BUILDINGS_GROUP = 50919782746533625L; // 30492D-01784322 Building.xml
        public const long SHIPS_GROUP = 200522600511637897L; // 3048E5-00715633” // 304180-01048513
        public const long ARTIFACTS_GROUP = 200522633360880048L; // 3048E5-00715635” // 304180-01434160

        /// <summary>
        /// The research planning screen and its groups. After them come the project, objective and
        /// task template codes and the objective selector list, each a distinct value.
        /// </summary>
        public const long RESEARCH_PLANNING_SCREEN = 50919782746660202L; // 30492D-02117188 NavigationData.xml
        public const long RESEARCHERS_GROUP = 50919782746169657L; // 30492D-00543881 Researchers.xml
        public const long PROJECTS_GROUP = 50919782746421329L; // 30492D-01784307 Projects.xml
        public const long RESEARCH_OBJECTIVES_GROUP = 50919782746550724L; // 30492D-01784311 ResearchObjectives.xml
        public const long RESEARCH_TASKS_GROUP = 129128648335416395L; // 30492D-00277209 PlanningTasks.xml
        public const long RESEARCH_PROJECT_TEMPLATE = 130148875943155461L; // 30492D-01925179“
        public const long RESEARCH_OBJECTIVE_TEMPLATE = 130150608030171064L; // 30492D-01013352“
        public const long RESEARCH_TASK_TEMPLATE = 130151962444383733L; // 30492D-01013353
        public const long OBJECTIVE_SELECTOR_LIST = 135002843870193738L; // Added for preformed selector 30492D-01013396” // 30492D-02073473

        /// <summary>
        /// Most report areas have a group code plus a record (REC) and a list (LIST) code. Events
        /// and families have only a group and a list, and OTHER_REPORTS_GROUP stands alone.
        /// </summary>
        public const long ALL_REPORTS_GROUP = 222273121447557028L; // 30492D-02038045 AllReportsGroup.xml
        /// <summary>
        /// SUBJECT_REPORTS_GROUP carries the same trailing note as SUBJECTS_SCREEN, but the two
        /// values differ, and only the value is compared.
        /// </summary>
        public const long SUBJECT_REPORTS_GROUP = 222189547906090553L; // 30492D-02071164 SubjectsReportGroup.xml
        public const long SUBJECT_REC_REPORTS_GROUP = 223457779808357841L; // 3049AF-02054073 SubjectReportRecGroup.xml
        public const long SUBJECT_LIST_REPORTS_GROUP = 223457817010915066L; // 3049AF-02057426 SubjectRecReportGroup.xml

        public const long INFOREC_REPORTS_GROUP = 222189675071699035L; // 30492D-02079545 InfoRecReportsGroup.xml
        public const long INFOREC_REC_REPORTS_GROUP = 223457996854470768L; // 3049AF-02065343 InfoRecRecReportGroup.xml
        public const long INFOREC_LIST_REPORTS_GROUP = 223458184393465657L; // 3049AF-02079545

        public const long SOURCE_REPORTS_GROUP = 222189724222748428L; // 30492D-02086191 SourceReportsGroup.xml
        public const long SOURCE_REC_REPORTS_GROUP = 223458837172730157L; // 3049B0-00014100 SourceRecReportsGroup.xml
        public const long SOURCE_LIST_REPORTS_GROUP = 223458848489601616L; // 3049B0-00014109 SourceListReportsGroup.xml

        public const long REPOS_REPORTS_GROUP = 222189833739529908L; // 30492D-02086192 ReposReportsGroup.xml
        public const long REPOS_REC_REPORTS_GROUP = 223458912287023746L; // 3049B0-00044929 ReposRecReportGroup.xml
        public const long REPOS_LIST_REPORTS_GROUP = 223458927595998034L; // 3049B0-00045101 ReposListRecReportGroup.xml

        public const long PROJECT_REPORTS_GROUP = 222188855211987091L; // 30492D-02078850 ProjectReportsGroup.xml
        public const long PROJECT_REC_REPORTS_GROUP = 223459036385755448L; // 3049B0-00030237 ProjectRecReportsGroup.xml
        /// <summary>
        /// PROJECT_LIST_REPORTS_GROUP shares its trailing note with PROJECT_REC_REPORTS_GROUP, but
        /// their values differ.
        /// </summary>
        public const long PROJECT_LIST_REPORTS_GROUP = 223459049951370593L; // 3049B0-00030237

        public const long OBJECTIVE_REPORTS_GROUP = 222188919774534357L; // 30492D-02085950 ObjectiveReportsGroup.xml
        public const long OBJECTIVE_REC_REPORTS_GROUP = 223459075632221701L; //  3049B0-00048023 ObjectiveRecReportGroup.xml
        public const long OBJECTIVE_LIST_REPORTS_GROUP = 223459089547281081L; // 3049B0-00048230 ObjectiveListReportsGroup.xml

        public const long TASK_REPORTS_GROUP = 222189144048679426L; // 30492D-02086834 TaskReportsGroup.xml
        public const long TASK_REC_REPORTS_GROUP = 223459222455182307L; // 3049B0-00055262 TaskRecReportGroup.xml
        public const long TASK_LIST_REPORTS_GROUP = 223459303811382814L; // 3049B0-00055265 TaskListReportGroup.xml

        public const long OTHER_REPORTS_GROUP = 222189896813385245L; // 30492D-02067842 OtherReportsGroup.xml

        public const long EVENTS_REPORTS_GROUP = 223459423914167194L; // 3049B0-00084947 EventsReportGroup.xml
        public const long EVENTS_LIST_REPORTS_GROUP = 223459818514709561L; // 3049B0-00101510 EventsListReportGroup.xml

        public const long FAMILIES_REPORTS_GROUP = 223459439206912485L; // FamilyReportGroup.xml
        public const long FAMILIES_LIST_REPORTS_GROUP = 223459459027437357L; // 3049B0-00085735 FamilyListReportGroup.xml

        public const long EXTFILES_REPORTS_GROUP = 223459478187491773L; // 3049B0-00086481 ExtFilesReportGroup.xml
        public const long EXTFILES_REC_REPORTS_GROUP = 223459518108962065L; // 3049B0-00095291 ExtFilesRecReportGroup.xml
        public const long EXTFILES_LIST_REPORTS_GROUP = 223459552308998883L; // 3049B0-00095295 ExtFilesListReportGroup.xml

        public const long MEDIA_REPORTS_GROUP = 223459395275022184L; // 3049B0-00102407 MediaReportGroup.xml
        public const long MEDIA_REC_REPORTS_GROUP = 223459778015198384L; // 3049B0-00102405 MediaRecReportGroup.xml
        public const long MEDIA_LIST_REPORTS_GROUP = 223459804901736673L; // 3049B0-00101508 MediaListReportsGroup.xml

        public const long SUBJECT_LINKS = 98213871738143052L; // 3049B6-01320072 SubjectLinks.xml
        public const long PEOPLE_LINKS = 98213981537952510L; // 3049B6-01320073 PersonLinks.xml
        /// <summary>
        /// BUSINESSES_LINKS and BUSINESS_LINKS further down differ by one letter in their names and
        /// both note BusinessLinks.xml, but they are different values. Use the exact name that is
        /// meant.
        /// </summary>
        public const long BUSINESSES_LINKS = 98214094566495624L; // 3049B6-01320074 BusinessLinks.xml
        public const long SHIPS_LINKS = 200523554112767093L; // 304B0A-01220223 ShipLinks.xml
        public const long ARTIFACTS_LINKS = 200523572266655848L; // 304B0A-01220224 ArtifactsLinks.xml
        public const long BUILDINGS_LINKS = 98214119437376067L; // 3049B6-01320075 BuildingLinks.xml
        public const long DOCUMENT_LINKS = 122615619322959922L; // 3049B9-01581342 DocumentLinks.xml
        public const long GENERIC_LINKS = 122615654255646334L; // 3049B9-01581343 GenericLinks.xml
        public const long CENSUS_LINKS = 122615675515289208L; // 3049B9-01581344 CensusLinks.xml
        public const long CIVIL_LINKS = 122615687541279102L; // 3049B9-01581345 CivilLinks.xml
        public const long RELIGIOUS_LINKS = 122615692856849235L; // 3049B9-01581346 ReligiousLinks.xml
        public const long LAND_LINKS = 162941317984816454L; // 3049B8-02042350 LandLinks.xml
        public const long NEWS_LINKS = 122615719898066058L; // 3049B9-01581348 NewsLinks.xml
        public const long BUSINESS_LINKS = 122624554281792289L; // 3049B9-01584011 BusinessLinks.xml
        public const long HIST_LINKS = 122624566611719420L; // 3049B9-01584012 HistoricalLinks.xml
        public const long DIRECTORY_LINKS = 122615707502329992L; // 3049B9-01581347 DirectoryLinks.xml
        public const long COMMS_LINKS = 122615724416087369L; // 3049B9-01581349 CommsLinks.xml
        public const long OTHER_LINKS = 122615732983816066L; // 3049B9-01581350 OtherLinks.xml
        /// <summary>
        /// IMAGE_LINKS notes OtherLinks.xml like OTHER_LINKS, but has its own value.
        /// </summary>
        public const long IMAGE_LINKS = 122615738032099294L; // 3049B9-01581354 OtherLinks.xml
        public const long ALLRECORD_LINKS = 134029557269219289L; // 3049B9-01581351 SourceBuildLinks.xml
        public const long PLANNING_LINKS = 130986797699673466L; // 3049B9-01581355 ResearchTasksLinks.xml

        /// <summary>
        /// Same value as DOC_ACCESSDATE_INFOTYPECODE.
        /// </summary>
        public const long ACCESS_DATE = 77446841385181009L; // 3049A0-01813654
        /// <summary>
        /// The CBuilding_ codes are their own set, apart from the DOC_ and LOC_ codes.
        /// CBuilding_PFID shares the trailing note of ACCESS_DATE, but not its value.
        /// </summary>
        public const long CBuilding_PFID = 84517116035587706L; // 3049A0-01813654
        public const long CBuilding_DOCDAY = 84517116042797339L; // 3049AA-00526795
        public const long CBuilding_DOCMONTH = 84517116043008846L; // 3049AA-00533459
        public const long CBuilding_DOCYEAR = 84517116042583800L; // 3049AA-00511402
        public const long CBuilding_STYLE = 84550869855334153L; // 3049AA-00652550
        /// <summary>
        /// The CBuilding_ place parts are country, state, county, township and locality. None of
        /// them equals the LOC_ or PLACE_INFOTYPE_ codes.
        /// </summary>
        public const long CBuilding_COUNTRY = 84517116042947666L; // 3049AA-00543622
        public const long CBuilding_STATE = 84517116042644070L; // 3049AA-00507006
        public const long CBuilding_COUNTY = 84517116042946388L; // 3049AA-00530850
        public const long CBuilding_TWSP = 84517116043050380L; // 3049AA-00527524
        public const long CBuilding_LOCALITY = 84517116042809954L; // 3049AA-00516756
        public const long CBuilding_HOUSENO = 84550507507116500L; // 3049AA-00615840
        public const long CBuilding_STREET = 84550510734278738L; // 3049AA-00624934
        public const long CBuilding_FORMERST = 84550532034950384L; // 3049AA-00687315
        /// <summary>
        /// Built, destroyed and description end the CBuilding_ set.
        /// </summary>
        public const long CBuilding_BUILT = 84551259273591565L; // 3049AA-01831212
        public const long CBuilding_DESTROYED = 84555599347692339L; // 3049AB-00057560
        public const long CBuilding_DESC = 84517116042916854L; // 3049AA-00530678

        /// <summary>
        /// The analysis, sources and report screens are the top-level nodes that sit beside
        /// DOCUMENTS_IMAGES_SCREEN, SUBJECTS_SCREEN and RESEARCH_PLANNING_SCREEN.
        /// </summary>
        public const long ANALYSIS_SCREEN = 50919782746385589L; // Analysis screen 3049A0-02102071 NavigationData.xml

        public const long SOURCES_SCREEN = 50919782746622472L; // 3049A0-00036950 NavigationData.xml

        public const long REPORT_SCREEN = 50919782746359646L; // 3049A0-02124438 NavigationData.xml

        /// <summary>
        /// There is one template code for each source form: book, certificate, document, image,
        /// journal, newspaper, register, website and communications.
        /// </summary>
        public const long SOURCE_TEMPLATE_BOOK = 77729153271532533L; // 3049B2-00627201 BookForm.xml
        public const long SOURCE_TEMPLATE_CERTIFICATE = 77761008260643179L; // 3049B2-00627704 CertificateForm.xml
        public const long SOURCE_TEMPLATE_DOCUMENT = 77765378580141533L; // 3049B2-00618162 DocumentForm.xml
        public const long SOURCE_TEMPLATE_IMAGE = 77765382027983851L; // 3049B2-00630493 ImageForm.xml
        public const long SOURCE_TEMPLATE_JOURNAL = 77763030526919243L; // 3049B2-00629555 JournalForm.xml
        public const long SOURCE_TEMPLATE_NEWSPAPER = 77764373485236449L; // 3049B2-00619583 NewspaperForm.xml
        public const long SOURCE_TEMPLATE_REGISTER = 77765119095430818L; // 3049B2-00630515 RegisterForm.xml
        public const long SOURCE_TEMPLATE_WEBSITE = 77765383651985061L; // 3049B2-00630517 WebsiteForm.xml
        public const long SOURCE_TEMPLATE_COMMUNICATIONS = 77765906724393739L; // 3049B2-00731150 CommunicationsForm.xml

        /// <summary>
        /// The source field codes run from ID to the news topic. Most of them lie close in value
        /// because they differ only in the later digits.
        /// </summary>
        public const long SOURCE_ID_INFOTYPECODE = 77796439747425673L; // 3049B2-00013440 
        public const long SOURCE_ALTERNATEID_INFOTYPECODE = 227828759825790315L; // 3047F8-00774627
        public const long SOURCE_SRCDOCTYPEID_INFOTYPECODE = 77445824747626738L; // 3049A0-02115485
        public const long SOURCE_TITLE_INFOTYPECODE = 77446341275453667L; // 3049A0-02117617
        public const long SOURCE_LABEL_INFOTYPECODE = 77446541792033949L; // 3049A0-02117618
        public const long SOURCE_AUTHORID_INFOTYPECODE = 77446710276827771L; // 3049A0-02117619
        public const long SOURCE_WEBSITEOWNERID_INFOTYPECODE = 226269192341769017L; // 3047B0-00469898
        public const long SOURCE_PUBLISHERID_INFOTYPECODE = 77446859820997381L; // 3049A0-02117621
        public const long SOURCE_SOURCELOCATION_INFOTYPECODE = 77446553633773434L; // 3049A0-02117622
        public const long SOURCE_SRCCALLNUM_INFOTYPECODE = 77447203235627144L; // 3049A0-02117623
        public const long SOURCE_SRCMPUB_INFOTYPECODE = 77446963284137059L; // 3049A0-02117624
        /// <summary>
        /// The lowercase l suffix marks a long literal just as L does. The value is read the same
        /// either way.
        /// </summary>
        public const long SOURCE_SRCROLLNUM_INFOTYPECODE = 77446973196213217l; // 3049A0-02117625
        public const long SOURCE_BULKCAPTURE_INFOTYPECODE = 77446893406756347L; // 3049A0-02117626
        public const long SOURCE_QUICKCAPTUREURL_INFOTYPECODE = 208889786541007581L; // 307203-00585226
        public const long SOURCE_SRCNOTE_INFOTYPECODE = 77446946852777403L; // 3049A0-02117627
        public const long SOURCE_PUBLYEAR_INFOTYPECODE = 77446364636571272L; // 3049A0-02117628
        public const long SOURCE_EDITIONNUMBER_INFOTYPECODE = 77446405108890012L; // 3049A0-02117629
        public const long SOURCE_VOLUMENUMBER_INFOTYPECODE = 77446416543343937L; // 3049A0-02117630
        public const long SOURCE_NUMBEROFVOLUMES_INFOTYPECODE = 77446432680513854L; // 3049A0-02117631
        public const long SOURCE_REPRINTYEAR_INFOTYPECODE = 77446462371436261L; // 3049A0-02117632
        public const long SOURCE_COST_INFOTYPECODE = 77446476026236262L; // 3049A0-02117633
        public const long SOURCE_SRCDIGITALFILE_INFOTYPECODE = 77446487242548413L; // 3049A0-02117634
        public const long SOURCE_SRCURL_INFOTYPECODE = 77446507955593618L; // 3049A0-02117635
        public const long SOURCE_CDPUBLISHERID_INFOTYPECODE = 77446568764480099L; // 3049A0-02117636
        public const long SOURCE_CDCALLNUMBER_INFOTYPECODE = 77446598220656292L; // 3049A0-02117637
        public const long SOURCE_CDITEMNUMBER_INFOTYPECODE = 77446615401836485L; // 3049A0-02117638
        public const long SOURCE_PERSONNAME_INFOTYPECODE = 77446625087895816L; // 3049A0-02117639
        public const long SOURCE_LOCATIONCITE_INFOTYPECODE = 77446650223358771L; // 3049A0-02117640
        public const long SOURCE_ARTICLETITLE_INFOTYPECODE = 77446691887644885L; // 3049A0-02117641
        public const long SOURCE_PUBLMONTH_INFOTYPECODE = 77446734493499162L; // 3049A0-02117642
        public const long SOURCE_PUBLDAY_INFOTYPECODE = 77446772493557780L; // 3049A0-02117643
        public const long SOURCE_ITEMNUMBER_INFOTYPECODE = 77446785656728392L; // 3049A0-02117644
        public const long SOURCE_FILENUMBER_INFOTYPECODE = 77446805511390755L; // 3049A0-02117645
        public const long SOURCE_COLLECTIONNUMBER_INFOTYPECODE = 77446817097325794L; // 3049A0-02117646
        public const long SOURCE_FILEORCOLLECTIONNAME_INFOTYPECODE = 77446827613822494L; // 3049A0-02117647
        public const long SOURCE_REPOSITORYID_INFOTYPECODE = 77447014846768789L; // 3049A0-02117648
        public const long SOURCE_LOCATIONNAMEID_INFOTYPECODE = 77447168884000305L; // 3049A0-02117649
        public const long SOURCE_FILINGREF_INFOTYPECODE = 77447190710290785L; // 3049A0-02117650
        public const long SOURCE_CREDITLINE_INFOTYPECODE = 77447211444147785L; // 3049A0-02117651
        public const long SOURCE_ITEMTYPEID_INFOTYPECODE = 77447224201577202L; // 3049A0-02117652
        public const long SOURCE_MEDIATYPEID_INFOTYPECODE = 77447242398366979L; // 3049A0-02117653
        public const long SOURCE_CDPUBLYEAR_INFOTYPECODE = 77447258426737022L; // 3049A0-02117654
        /// <summary>
        /// The creator ID and data collection codes come after the long run of source fields and
        /// are distinct from all of them.
        /// </summary>
        public const long SOURCE_CREATORID_INFOTYPECODE = 77797312589667099L; // 3049B2-01303268      
        public const long SOURCE_DATACOLLECTION_INFOTYPECODE = 111005900018016949L; // 3049EF-02024052
        /// <summary>
        /// This value equals DOC_NAME_INTERVIEWER_INFOTYPECODE, so both names match the same field.
        /// A change must be made to both.
        /// </summary>
        public const long SOURCE_NAMEINTERVIEWER_INFOTYPECODE = 110936921912337417L; // 304F3D-01315462
        /// <summary>
        /// DOC_NEWSTOPIC_INFOTYPECODE is grouped here with the source fields, but it has a DOC_
        /// prefix.
        /// </summary>
        public const long DOC_NEWSTOPIC_INFOTYPECODE = 241752592797381584L; // 304D99-02142349

        /// <summary>
        /// PLACE_INFOTYPE_COUNTRY through PLACE_INFOTYPE_LOCALITY repeat the LOC_ values above, so
        /// code may compare a place part against either set.
        /// </summary>
        public const long PLACE_FORMAT_NONE = 80888703471576237L; // 3049A6-01726265
        public const long PLACE_INFOTYPE_COUNTRY = 50922524710717917L; // 3049A0-00529999
        public const long PLACE_INFOTYPE_1STADMIN = 50922524721441076L; // 3049A0-01920099
        public const long PLACE_INFOTYPE_2NDADMIN = 50922524721093122L; // 3049A0-01530000
        public const long PLACE_INFOTYPE_3RDADMIN = 50922524721353574L; // 3049A0-01660000
        /// <summary>
        /// PLACE_INFOTYPE_STATE and PLACE_INFOTYPE_COUNTY have no LOC_ twin, unlike the codes
        /// around them.
        /// </summary>
        public const long PLACE_INFOTYPE_STATE = 50922524713302401L; // 3049A0-00930000
        public const long PLACE_INFOTYPE_COUNTY = 50922524713326748L; // 3049A0-00930004
        public const long PLACE_INFOTYPE_PARISH = 50922524713265689L; // 3049A0-01200000
        public const long PLACE_INFOTYPE_TOWNSHIP = 50922524713647603L; // 3049A0-00940000
        public const long PLACE_INFOTYPE_LOCALITY = 50922524713571722L; // 3049A0-00920000
        /// <summary>
        /// This value equals SUBJ_DOC_CITY_INFOTYPECODE, so a city test against either name matches
        /// the same field.
        /// </summary>
        public const long PLACE_INFOTYPE_CITY = 50922524714645677L; // 3049A0-01710000
        /// <summary>
        /// Same values as the church, burial and funeral name-place info types in the SUBJ_DOC
        /// block.
        /// </summary>
        public const long PLACE_CHURCH = 50922524721152629L; // 3049A0-01532340
        /// <summary>
        /// PLACE_MARRIAGE has its own value and no SUBJ_DOC_ twin, unlike the church, burial and
        /// funeral codes next to it.
        /// </summary>
        public const long PLACE_MARRIAGE = 80964300511058584L; // 3049AA-01258958
        public const long PLACE_BURIAL = 50922524714527011L; // 3049A0-01752310
        public const long PLACE_FUNERAL = 80956340184419648L; // 3049AA-01284400

        /// <summary>
        /// Each document template has its own code: generic, generic tabular, and the tabular
        /// business and building variant. Templates for birth, death, marriage and other records
        /// follow.
        /// </summary>
        public const long DOC_GENERIC_TEMPLATECODE = 50922030588839667L; // 3049A1-00785363
        public const long DOC_GENERIC_TABULAR_TEMPLATECODE = 50922030589683320L; // 3049A1-00802079
        public const long DOC_GENERIC_TABULAR_BussBldg_TEMPLATECODE = 113961377399145750L; // 303EAB-01265809
        public const long DOC_BIRTH_TEMPLATECODE = 50922030588627883L; // 3049A1-00782994
        public const long DOC_DEATH_TEMPLATECODE = 50922030588689107L; // 3049A1-00789370
        public const long DOC_MARRIAGE_TEMPLATECODE = 50922030588696673L; // 3049A1-00799405
        public const long DOC_DEED_TEMPLATECODE = 50922030588797220L; // 3049A1-00807641
        public const long DOC_BURIAL_TEMPLATECODE = 50922030588667240L; // 3049A1-00786333
        public const long DOC_NATURALIZATION_TEMPLATECODE = 50922030588873597L; // 3049A1-00820422
        public const long DOC_SSDI_TEMPLATECODE = 50922030588762716L; // 3049A1-00792005
        public const long DOC_VOTERSLIST_TEMPLATECODE = 50922030588495297L; // 3049A1-00801009
        public const long DOC_IRISHVAL_TEMPLATECODE = 50922030588621468L; // 3049A1-00807540
        public const long DOC_IRISHTITHE_TEMPLATECODE = 50922030588760339L; // 3049A1-00809554

        /// <summary>
        /// The voting rolls, obituary and news article templates come after the main block, with
        /// values of their own.
        /// </summary>
        public const long DOC_AUSIE_VOTINGROLLS_TEMPLATECODE = 117267338762739724L; // 304935-00895436
        public const long DOC_OBITUARY_TEMPLATECODE = 50922030587102069L; // 3049A1-00763632
        public const long DOC_NEWSARTICLE_TEMPLATECODE = 117763316331499440L; // 304F1C-00511773

        /// <summary>
        /// The event type codes are all distinct values. Code that branches on event type compares
        /// against them one by one.
        /// </summary>
        public const long BIRTH_EVENTTYPE = 50921392429831852L; // 3049A0-00285557
        public const long TRAVEL_EVENTTYPE = 50921392431433241L; // 3049A0-00285488
        /// <summary>
        /// TRAVEL_EVENTTYPE and DEED_EVENTTYPE carry the same trailing note, but their values
        /// differ.
        /// </summary>
        public const long DEED_EVENTTYPE = 50921392431450268L; // 3049A0-00285488
        public const long CENSUS_EVENTTYPE = 50921392431450691L; // 3049A0-01539821
        public const long BURIAL_EVENTTYPE = 50921392431819928L; // 3049A0-00285502
        public const long NATURALIZATION_EVENTTYPE = 50921392431665739L; // 3049A0-00285494
        public const long DEATH_EVENTTYPE = 50921392431870872L; // 3049A0-00285468
        public const long OBITUARY_EVENTTYPE = 121134352343122171L; // 304280-01100261
        public const long MARRIAGE_EVENTTYPE = 50921392431732041L; // 3049A0-00285495
        public const long RESIDENCE_EVENTTYPE = 50921392431580834L; // 3049A0-00285487
        public const long CORRESPONDENCE_EVENTTYPE = 50921392431646032L; // 3049A0-00285489
        public const long INTERVIEW_EVENTTYPE = 91937971830975726L; // 3049A0-00285520
        public const long LAND_EVENTTYPE = 50921392431924792L; // 3049A0-00285511
        public const long EDUCATION_EVENTTYPE = 50921392431872523L; // 3049A0-00285498
        public const long SSDI_EVENTTYPE = 50921392431777052L; // 3049A0-00285507
        public const long IMMIGRATION_EVENTTYPE = 50921392431492977L; // 3049A0-00285491
        public const long RELIGION_EVENTTYPE = 50921392431698928L; // 3049A0-00285515
        public const long ADOPTION_EVENTTYPE = 117627388527407384L; // 304A05-01799170
        public const long MARRIAGE_BANNS_EVENTTYPE = 117686967170068045L; // 304A17-00589705
        public const long MARRIAGE_CONTRACT_EVENTTYPE = 117686970429055638L; // 304A17-00589696
        public const long ENGAGEMENT_EVENTTYPE = 115729294971576693L; // 304719-00435318
        public const long DIVORCE_FILED_EVENTTYPE = 117626029043241483L; // 3049FB-01655409
        /// <summary>
        /// Several event types here share one trailing note with ENGAGEMENT_EVENTTYPE: divorce,
        /// annulment, separation, emigration and christening. Each still has its own value, and
        /// only the value is compared.
        /// </summary>
        public const long DIVORCE_EVENTTYPE = 115729112784287400L; // 304719-00435318
        public const long ANNULMENT_EVENTTYPE = 115729234958448152L; // 304719-00435318
        public const long SEPARATION_EVENTTYPE = 115729455317432565L; // 304719-00435318
        public const long FUNERAL_EVENTTYPE = 50921392431470987L; // 3049A0-00285494
        public const long EMIGRATION_EVENTTYPE = 115729253151174818L; // 304719-00435318
        public const long CITIZENSHIP_EVENTTYPE = 117685280548710729L; // 304A13-00648940
        public const long OCCUPATION_EVENTTYPE = 50921392431653100L; // 3049A0-00285518
        public const long EMPLOYMENT_EVENTTYPE = 117626036423745432L; // 304F4C-00775072
        public const long MILITARY_SERVICE_EVENTTYPE = 117626916012031277L; // 3049FE-01407610
        /// <summary>
        /// The military service, entry and separation codes are three different values.
        /// </summary>
        public const long MILITARY_ENTRY_EVENTTYPE = 118682588479909080L; // 304B0D-02180099
        public const long MILITARY_SEPARATION_EVENTTYPE = 118682603550401050L; // 304B0D-02180099
        public const long BAPTISM_EVENTTYPE = 81658910404653512L; // 3049A7-01778242
        public const long CHRISTENING_EVENTTYPE = 115729097255000166L; // 304719-00435318
        public const long CONFIRMATION_EVENTTYPE = 91977176404258984L; // 3049A8-01039846
        public const long BAR_MITZVAH_EVENTTYPE = 91977182521265146L; // 3049A8-01039733
        public const long BAT_MITZVAH_EVENTTYPE = 117626109396214176L; // 304F4C-00778422
        public const long GRADUATION_EVENTTYPE = 115729328586320163L; // 3047C0-00956886
        public const long PHYSICAL_DESCRIPTION_EVENTTYPE = 118472768642574569L; // 304B03-01869793
        public const long VOTER_REG_EVENTTYPE = 50921392431541729L; // 3049A0-00273746
        public const long TAXES_EVENTTYPE = 50921392431885840L; // 3049A0-01399658
        public const long MEMBERSHIP_EVENTTYPE = 117627203879010089L; // 304A13-00566109
        public const long COURT_CIVIL_EVENTTYPE = 117686817441450213L; // 304A17-00589693
        /// <summary>
        /// COURT_CRIMINAL_EVENTTYPE carries the same trailing note as DIVORCE_FILED_EVENTTYPE, but
        /// the two values differ.
        /// </summary>
        public const long COURT_CRIMINAL_EVENTTYPE = 50921392431952692L; // 3049FB-01655409
        public const long WILL_EVENTTYPE = 115729388025810582L; // 3049A0-00273807
        public const long PROBATE_SETTLEMENT_EVENTTYPE = 115729339238234716L; // 3049A0-00273808
        /// <summary>
        /// The three building event codes are history, built and destroyed.
        /// </summary>
        public const long BUILD_HISTORY_EVENTTYPE = 92010092700004715L; // 3049A8-01215054
        public const long BUILD_BUILT_EVENTTYPE = 84550605452925861L; // 3049AA-00341748
        public const long BUILD_DESTROYED_EVENTTYPE = 84550614959679256L; // 3049AA-00343652

        /// <summary>
        /// NONE_EVENTTYPE is a real code, not zero, so a test for "no event type" must compare
        /// against this value.
        /// </summary>
        public const long NONE_EVENTTYPE = 50921392431600557L; // 3049A0-01145766 

        /// <summary>
        /// Export field numbers are grouped by hundreds. The base of a block (10, 100, 300, 400,
        /// 500, 600, 950) is the heading written before that block's detail fields. A new field
        /// should take a free number inside its own block.
        /// </summary>
        public const int EXPORT_SUBJECT_GROUPHDR = 10; // Subject heading before subject specific details
        /// <summary>
        /// The subject detail numbers run 11 to 22 in steps of one, right after the heading number
        /// 10.
        /// </summary>
        public const int EXPORT_SUBJECT = 11;
        public const int EXPORT_SUBJ_SEX = 12;
        public const int EXPORT_SUBJ_BIRTHDATE = 13;
        public const int EXPORT_SUBJ_BIRTHLOC = 14;
        public const int EXPORT_SUBJ_DEATHDATE = 15;
        public const int EXPORT_SUBJ_DEATHLOC = 16;
        public const int EXPORT_SUBJ_USERID = 17;
        public const int EXPORT_SUBJ_AFN = 18;
        public const int EXPORT_SUBJ_FSID = 19;
        public const int EXPORT_SUBJ_ALTID = 20;
        public const int EXPORT_SUBJ_USERFIELD1 = 21;
        public const int EXPORT_SUBJ_USERFIELD2 = 22;
        /// <summary>
        /// Cited sources use this number, but they are written in the ExportData source phase (5),
        /// not next to the subject.
        /// </summary>
        public const int EXPORT_CITE_SOURCE_NAME = 50; // Note: All cited sources incl media sources will be output during the ExportData Source Phase (5)
        /// <summary>
        /// The event block uses 100 as the heading and 101 to 104 for its details. EXPORT_PRIVATE
        /// at 110 also falls in this block.
        /// </summary>
        public const int EXPORT_EVENT = 100; // Event heading before each event
        public const int EXPORT_EVENT_DATE = 101;
        public const int EXPORT_EVENT_LOCATION = 102;
        public const int EXPORT_EVENT_PLACEDETAIL = 103;
        public const int EXPORT_EVENT_DESC = 104;
        public const int EXPORT_PRIVATE = 110;
        /// <summary>
        /// This number may appear more than once for one subject, once for each alternate name.
        /// </summary>
        public const int EXPORT_ALT_NAME = 210; // May be more than one if used
        /// <summary>
        /// The 200s have no heading number of their own. They run 210 to 214, 220 to 222 and 230 to
        /// 233, so there are three runs by tens.
        /// </summary>
        public const int EXPORT_PRIMARY = 211;
        public const int EXPORT_NOTE = 212;
        public const int EXPORT_CAUSE = 213;
        public const int EXPORT_AGE = 214;
        public const int EXPORT_SRC_DETAIL = 220;
        public const int EXPORT_SRCDETAIL_COMMENTS = 221;
        public const int EXPORT_FILINGREF = 222;
        public const int EXPORT_RATIONALE = 230;
        public const int EXPORT_INFORATING = 231;
        public const int EXPORT_ASSESSMENT = 232;
        public const int EXPORT_INFORMANT = 233;

        /// <summary>
        /// The name parts use 901 to 907, below the media heading at 950.
        /// </summary>
        public const int EXPORT_NAME_PREFIX = 901;
        public const int EXPORT_NAME_GIVEN = 902;
        public const int EXPORT_NAME_SURNAME = 903;
        public const int EXPORT_NAME_SUFFIX = 904;
        public const int EXPORT_AKANOTE = 905;
        public const int EXPORT_NAME_NICKNAME = 906;
        public const int EXPORT_NAME_ALIAS = 907;

        /// <summary>
        /// The media heading is 950, and its items start ten higher, at 960 to 964.
        /// </summary>
        public const int EXPORT_MEDIA_GROUPHDR = 950; 
        public const int EXPORT_MEDIA = 960;
        public const int EXPORT_MEDIA_CAPTION = 961;
        public const int EXPORT_MEDIA_DESC = 962;
        public const int EXPORT_MEDIA_FILINGREF = 963;
        public const int EXPORT_MEDIA_DATE = 964;

        /// <summary>
        /// The source block uses 300 as the heading and 301 to 307 for its details.
        /// </summary>
        public const int EXPORT_SOURCE = 300;
        public const int EXPORT_SOURCE_LABEL = 301;
        public const int EXPORT_SOURCE_TITLE = 302; // document information
        public const int EXPORT_SOURCE_AUTHOR = 303;
        public const int EXPORT_SOURCE_PUBLFACTS = 304;
        public const int EXPORT_SOURCE_COMMENTS = 305;
        public const int EXPORT_SOURCE_FILINGREF = 306;
        public const int EXPORT_SOURCE_CALLNUM = 307;

        /// <summary>
        /// The repository block uses 400 as the heading and 401 to 412 for name, address, phones,
        /// email, URL and notes.
        /// </summary>
        public const int EXPORT_REPOS = 400;
        public const int EXPORT_REPOS_NAME = 401;
        public const int EXPORT_REPOS_ADDR1 = 402;
        public const int EXPORT_REPOS_ADDR2 = 403;
        public const int EXPORT_REPOS_CITY = 404;
        public const int EXPORT_REPOS_STATE = 405;
        public const int EXPORT_REPOS_ZIP = 406;
        public const int EXPORT_REPOS_COUNTRY = 407;
        public const int EXPORT_REPOS_PHONE1 = 408;
        public const int EXPORT_REPOS_PHONE2 = 409;
        public const int EXPORT_REPOS_EMAIL = 410;
        public const int EXPORT_REPOS_URL = 411;
        public const int EXPORT_REPOS_NOTES = 412;

        /// <summary>
        /// The family block is 500 followed by 501 and 502 for the mother and father relations.
        /// </summary>
        public const int EXPORT_FAMILY = 500;
        public const int EXPORT_MOTHER_CHILD_RELATION = 501;
        public const int EXPORT_FATHER_CHILD_RELATION = 502;

        /// <summary>
        /// EXPORT_EVENT_ROLE is 600 and has no detail numbers after it.
        /// </summary>
        public const int EXPORT_EVENT_ROLE = 600;

        /// <summary>
        /// The class codes name groups of fields: personal info, vitals, education, occupation,
        /// health, military, family, property, place parts and details, census and record info,
        /// source citation, research, dates and general. Each group has its own code.
        /// </summary>
        public const long CLASSCODE_PERSINFO = 50922413180353321L; // 3049A0-02047507
        public const long CLASSCODE_VITALS = 50922413180343997L; // 3049A0-02071982
        public const long CLASSCODE_EDUCATION = 50922413180475978L; // 3049A0-00285553
        public const long CLASSCODE_OCCUPATION = 172156451196377864L; // 3048EB-01159324
        public const long CLASSCODE_HEALTH = 50922413180398136L; // 3049A0-00285534
        public const long CLASSCODE_MILITARY = 50922413180445582L; // 3049A0-02089243
        public const long CLASSCODE_FAMILY = 50922413180405936L; // 3049A0-00285554
        public const long CLASSCODE_PROPERTY = 50922413180825997L; // 3049A0-00285560
        public const long CLASSCODE_PLACESPARTS = 50922413180704052L; // 3049A0-00285570
        public const long CLASSCODE_PLACESUK = 50922413180470792L; // 3049A0-01539877
        public const long CLASSCODE_PLACESOLD = 50922413178722776L; // 3049A0-01539875
        public const long CLASSCODE_PLACESDETAILS = 50922413180450920L; // 3049A0-01539876
        public const long CLASSCODE_CENSUSDETAILS = 50922413180623668L; // 3049A0-00766130
        public const long CLASSCODE_RECORDINFO = 50922413180501161L; // 3049A0-00285565
        public const long CLASSCODE_SOURCECITEDETAILS = 50922413180448933L; // 3049A0-02071976
        public const long CLASSCODE_SOURCECITEFIELDS = 77445659750203144L; // 3049A0-02071977
        public const long CLASSCODE_RESEARCH = 130148900718438308L; // 3049A0-02071975
        public const long CLASSCODE_DATES = 50922413180471417L; // 3049A0-02071963
        public const long CLASSCODE_EARLYCENSUS = 50922413180444581L; // 3049A0-00285535
        public const long CLASSCODE_GENERAL = 50922413180427994L; // 3049A0-00285539
        public const long CLASSCODE_MEDIA = 79346954872637283L; // 3049A6-00476905
        /// <summary>
        /// The business and buildings, religion and immigration class codes are the last three,
        /// with values apart from the rest.
        /// </summary>
        public const long CLASSCODE_BUSS_BUILDINGS = 172156305456899178L; //303D3E-0123270
        public const long CLASSCODE_RELIGION = 172156464048542913L; // 3048E3-0029200
        public const long CLASSCODE_IMMIGRATION = 172156518120461030L; // 3048E3-0029201

        // Name part indexes for thw WrapNames method.
        public const int PersonSurnameIdx = 0; // Identify the type of name to wrap
        /// <summary>
        /// The indexes run from 0 up. Each must stay different from every other, or two name parts
        /// would share one slot.
        /// </summary>
        public const int PersonGivenIdx = 1;
        public const int PersonPrefixIdx = 2;
        public const int PersonSuffixIdx = 3;
        public const int BusinessOwnerIdx = 4;
        public const int BusinessTypeIdx = 5;
        public const int BuildingStreetIdx = 6;
        public const int BuildingFormerStIdx = 7;
        public const int BuildingCountryIdx = 8;
        public const int Building1stOrderIdx = 9;
        public const int Building2ndOrderIdx = 10;
        public const int BuildingParishIdx = 11;
        public const int BuildingTownshipIdx = 12;
        public const int BuildingLocalityIdx = 13;
        public const int BuildingTypeIdx = 14;
        /// <summary>
        /// Out of sequence on purpose: index 23 comes after PersonSexIdx (22) because it was the
        /// last one assigned.
        /// </summary>
        public const int BuildingOwner = 23;
        /// <summary>
        /// ShipRegIdx to ArtifactTypeIdx fill 15 to 20, ShipOwnerIdx is 21 and PersonSexIdx is 22.
        /// With 0 to 14 and BuildingOwner at 23, the indexes cover 0 to 23 once each, so an array
        /// of 24 slots holds one entry per index.
        /// </summary>
        public const int ShipRegIdx = 15;
        public const int ShipTypeIdx = 16;
        public const int ShipOwnerIdx = 21;
        public const int ArtifactMakerIdx = 17;
        public const int ArtifactOrigOwnerIdx = 18;
        public const int ArtifactCurOwnerIdx = 19;
        public const int ArtifactTypeIdx = 20;
        public const int PersonSexIdx = 22;

        /// <summary>
        /// Each BUILDING_ array has three slots, in the order of the three layouts named here:
        /// PAGE, PAGEFS and PAGEDIR. Code picks the slot by layout, so the order must be the same
        /// in every array.
        /// </summary>
        public static readonly long[] BUILDING_PAGES = new long[3] {
            84517116108279944L, // PAGE
            84517116108279944L, // PAGEFS
            84517116108279944L }; // PAGEDIR

        /// <summary>
        /// Slot order as in BUILDING_PAGES, so SURNAME, OWNER and BUILDING are the name fields for
        /// the three layouts.
        /// </summary>
        public static readonly long[] BUILDING_NAME = new long[3] {
            84517116108162251L, // SURNAME
            84517116108387042L, // OWNER
            84517116108144218L }; // BUILDING

        /// <summary>
        /// A 0L slot marks a layout that has no field of this kind.
        /// </summary>
        public static readonly long[] BUILDING_GIVEN = new long[3] {
            84517116108559830L, // GIVEN
            84517116108167569L, // GROUPOWNED
            0L };

        /// <summary>
        /// readonly stops the field from being pointed at a new array, but any entry can still be
        /// overwritten at run time, and that changes it for every reader. BUILDING_PAGES above
        /// holds one code in all three slots, so the chosen layout does not change the page code.
        /// </summary>
        public static readonly long[] BUILDING_ROLE = new long[3] {
            84517116108557064L, // ROLE
            84556992171112793L, // TISROLE
            0L };

        /// <summary>
        /// From here to BUILDING_IMRPV, slots 0 and 1 hold the PAGE and PAGEFS codes and slot 2 is
        /// 0L. For example, BUILDING_APT[1] gives the PAGEFS code and BUILDING_APT[2] gives 0L.
        /// </summary>
        public static readonly long[] BUILDING_APT = new long[3] {
            84554903847420726L, // HOUSE 1
            84555106786908804L, // HOUSE 1 FS
            0L };

        public static readonly long[] BUILDING_OWNRENT = new long[3] {
            84554907060521978L, // RENT 1
            84555109402741444L, // RENT 1 FS
            0L };

        public static readonly long[] BUILDING_DATEPURCH = new long[3] {
            84554918768901299L, // DATEPUR 1
            84555112064981305L, // DATEPUR 1 FS
            0L };

        /// <summary>
        /// The name is spelled BUILDING_INSTURMENT and used as it stands.
        /// </summary>
        public static readonly long[] BUILDING_INSTURMENT = new long[3] {
            84554931978251260L, // INSTRUMENT 1
            84555114533143672L, // INSTRUMENT 1 FS
            0L };

        public static readonly long[] BUILDING_PPRICE = new long[3] {
            84554933312217754L, // PPRICE 1
            84555115860292717L, // PPRICE 1 FS
            0L };

        public static readonly long[] BUILDING_PFROM = new long[3] {
            84554937578070442L, // PFROM 1
            84555118831225030L, // PFROM 1 FS
            0L };

        public static readonly long[] BUILDING_DATESOLD = new long[3] {
            84554941831040288L, // DATESOLD 1
            84555121964648235L, // DATESOLD 1 FS
            0L };

        public static readonly long[] BUILDING_SPRICE = new long[3] {
            84554943974580779L, // SPRICE 1
            84555129854811168L, // SPRICE 1 FS
            0L };

        public static readonly long[] BUILDING_SOLDTO = new long[3] {
            84554948107741427L, // SOLDTO 1
            84555138470696218L, // SOLDTO 1 FS
            0L };

        /// <summary>
        /// The name is spelled BUILDING_IMRPV and used as it stands.
        /// </summary>
        public static readonly long[] BUILDING_IMRPV = new long[3] {
            84554955955764681L, // IMPRV 1
            84555142066490750L, // IMPRV 1 FS
            0L };

        /// <summary>
        /// Unlike the arrays just above it, BUILDING_REMARKS fills all three slots, so every layout
        /// has a remarks field.
        /// </summary>
        public static readonly long[] BUILDING_REMARKS = new long[3] {
            84554957830832762L, // REMARKS 1
            84555143236481257L, // REMARKS 1 FS
            84517116116580819L }; // REMARKS

        /// <summary>
        /// Only the third layout has the fields from here down, so the first two slots are 0L.
        /// </summary>
        public static readonly long[] BUILDING_HISTORY = new long[3] {
            0L,
            0L,
            84553489086275545L }; // SHISTORY

        /// <summary>
        /// Here the value sits in slot 2, like the other third-layout arrays. The first two slots
        /// are 0L.
        /// </summary>
        public static readonly long[] BUILDING_CFUNC = new long[3] {
            0L, // CFUNC
            0L,
            84553372772879793L };

        public static readonly long[] BUILDING_HISFUNC = new long[3] {
            0L,
            0L,
            84553380868749851L }; // HFUNC

        public static readonly long[] BUILDING_OWNERSHIP = new long[3] {
            0L,
            0L,
            84553399761760964L }; // OWNERSHIP

        public static readonly long[] BUILDING_FOUNDATION = new long[3] {
            0L,
            0L,
            84553432398516556L }; // SFOUND

        public static readonly long[] BUILDING_WALLS = new long[3] {
            0L,
            0L,
            84553433708848438L }; // SWALLS

        public static readonly long[] BUILDING_ROOF = new long[3] {
            0L,
            0L,
            84553434827549562L }; // SROOF

        public static readonly long[] BUILDING_OTHER = new long[3] {
            0L,
            0L,
            84553437569763188L }; // SOTHER

        public static readonly long[] BUILDING_FEATURES = new long[3] {
            0L,
            0L,
            84553440740246284L }; // FEATURES

        /// <summary>
        /// The original owner field exists only in the third layout. BUILDING_ORIGOWNER[0] and
        /// BUILDING_ORIGOWNER[1] are 0L.
        /// </summary>
        public static readonly long[] BUILDING_ORIGOWNER = new long[3] {
            0L,
            0L,
            84554258375816772L }; // ORIGOWNER

        public static readonly long[] BUILDING_MAPS = new long[3] {
            0L,
            0L,
            84553480440983918L }; // MAP

        public static readonly long[] BUILDING_TITLE = new long[3] {
            0L,
            0L,
            84553490235836810L }; // TITLE

        public static readonly long[] BUILDING_HISTSIG = new long[3] {
            0L,
            0L,
            84553492091248553L }; // HSIG

        /// <summary>
        /// BUILDING_SIG and BUILDING_HISTSIG are separate third-layout fields with different codes.
        /// </summary>
        public static readonly long[] BUILDING_SIG = new long[3] {
            0L,
            0L,
            84553494347214624L }; // SIG

        /// <summary>
        /// Census navigation nodes grouped by country.
        /// </summary>
        public const long Nav_CanadianCensuses = 50919782746273033L; // 3049A0-01324079
		/// <summary>
		/// There is one census node per country: Canada, Denmark, Germany, Ireland, France, the UK,
		/// the US, Norway and the Netherlands. Each is compared by value.
		/// </summary>
		public const long Nav_DenmarkCensuses = 126075609019805425L; // 3049AC-00763816
        public const long Nav_GermanCensuses = 50919782746614251L; // 3049A0-00261464
        public const long Nav_IrishCensuses = 50919782746296172L; // 3049A0-01921609
        public const long Nav_FrenchCensuses = 50919782746671041L; // 3049A0-01541237
        public const long Nav_UKCensuses = 50919782746494364L; // 3049A0-01541316
        public const long Nav_USCensuses = 50919782746262116L; // 3049A0-00261393
		public const long Nav_NorwegianCensuses = 50919782746268206L; // 3049A0-00255565
		public const long Nav_NetherlandsCensuses = 258080074383368926L; // 30471E-00669137

        /// <summary>
        /// Drill-down codes for the analysis grid.
        /// </summary>
        public const long DrillDown_Qty = 300585695991589157L; // 304536-01193914
        /// <summary>
        /// The four drill-down codes are quantity, events, families and subjects. They are distinct
        /// values that lie close together.
        /// </summary>
        public const long DrillDown_Events = 300585710835392377L; // 304536-01180810
        public const long DrillDown_Families = 300585731134834672L; // 304536-01175174
        public const long DrillDown_Subjects = 300585740360213354L; // 304536-01176155


		/// <summary>
		/// Template codes for early US census layouts, one per census decade from 1790 to 1840.
		/// </summary>
		public const long US_1790_Census_Template = 50922030588121483L; // 3049A1-00261456
		/// <summary>
		/// The US census templates run one per decade from 1790 to 1840. Their values are not in
		/// year order.
		/// </summary>
		public const long US_1800_Census_Template = 50922030588873096L; // 3049A1-00274370
		public const long US_1810_Census_Template = 50922030588626241L; // 3049A1-00261459
		public const long US_1820_Census_Template = 50922030588941674L; // 3049A1-00261457
		public const long US_1830_Census_Template = 50922030589503851L; // 3049A1-01538684
		public const long US_1840_Census_Template = 50922030589299932L; // 3049A1-01539080

		/// <summary>
		/// The head-of-household template is a single code, apart from the census year templates.
		/// </summary>
		public const long Generic_HeadHousehold_Template = 50922030587953652L; // 3049A1-01539549

		/// <summary>
		/// The Canadian census templates come in language or regional variants for each year, each
		/// with its own code.
		/// </summary>
		public const long CanadaE_1825_Census_Template = 64506852105617868L; // 3049B9-00649243
        /// <summary>
        /// Each Canadian year has an English and a French template (E and Fr), and 1842 also has a
        /// WEng variant. The 1851 and 1861 codes are Nova Scotia, plus Prince Edward Island for
        /// 1861, each with its own value.
        /// </summary>
        public const long CanadaFr_1825_Census_Template = 50922030589615851L; // 3049A1-01537327
        public const long CanadaE_1831_Census_Template = 75414069352256020L; // 3049BD-01056528
        public const long CanadaFr_1831_Census_Template = 50922030589548530L; // 3049A1-01538898
        public const long CanadaE_1842_Census_Template = 74919061280166030L; // 3049BC-01014572
        public const long CanadaFr_1842_Census_Template = 50922030590033899L; // 3049A1-01538899
        public const long CanadaWEng_1842_Census_Template = 98480318249237878L; // 3049BC-01014573
        public const long CanadaNS_1851_Census_Template = 50922030589503614L; // 3049A1-01537324
        public const long CanadaNS_1861_Census_Template = 50922030589523941L; // 3049A1-01537325
        public const long CanadaPEI_1861_Census_Template = 76383665865855795L; // 3049BE-00025035

	}
}
