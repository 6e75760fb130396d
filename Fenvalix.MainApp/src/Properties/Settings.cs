/*
 * Holds the program's per-user preferences as typed properties on one shared
 * ApplicationSettingsBase instance, reached through Default. Each getter and setter goes through
 * the base class's string indexer, using a key equal to the property's own name. The base class
 * builds its list of settings from the attributed members and loads stored values on first access.
 * When no value is stored, it converts the DefaultSettingValue text to the property's type. Most
 * entries are pane lengths kept as strings or window geometry kept as doubles; two bools, one int
 * and one WindowState cover the rest. Changes stay in memory until Save is called on the shared
 * instance.
 */
namespace Fenvalix.MainApp.Properties {

    /// <summary>
    /// The program's user settings (user.config, one folder per version; App.ApplicationUpdateCheck
    /// carries them over). Sizes of panes are stored as "value;unit" strings (XTools), an empty string
    /// giving the default length. A window position or size of 0 means "never saved": App.OnStartup
    /// then places the main window at 50,50 sized to the primary screen less 100, and the dialogs fall
    /// back to their own placement; dialog sizes start at 800x600.
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {

        /// <summary>
        /// Built once, when the type is first touched, and kept for the life of the program.
        /// Synchronized marks the settings object so the base class locks around value access,
        /// which lets code on any thread go through Default. The cast back to Settings needs the
        /// returned object to be a Settings.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        /// <summary>
        /// Every caller shares this one object. A change made in one window is visible everywhere
        /// at once, and a single Save writes every pending change, not only the caller's own.
        /// </summary>
        public static Settings Default {
            get { return defaultInstance; }
        }

        /// <summary>
        /// UserScoped gives each user their own value and keeps the setter usable at run time. With
        /// an empty default, the getter returns an empty string rather than null until a value is
        /// stored.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DocDetailsHgt {
            // The indexer finds the entry by this exact key among the properties the base class
            // gathered from the attributed members. A key that matches no property throws
            // SettingsPropertyNotFoundException. The first read loads stored values, and any that
            // are missing fall back to the attribute text.
            get { return ((string)(this["DocDetailsHgt"])); }
            // Assigning through the indexer raises SettingChanging, where a handler may cancel the
            // change, and then PropertyChanged. Nothing reaches user.config until Save is called.
            set { this["DocDetailsHgt"] = value; }
        }

        /// <summary>
        /// The key also names the stored entry. Renaming this property and its key together leaves
        /// any value saved under the old name unread, and the default comes back.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DocInfoViewHgt {
            get { return ((string)(this["DocInfoViewHgt"])); }
            set { this["DocInfoViewHgt"] = value; }
        }

        /// <summary>
        /// Number-valued lengths are doubles whose default is given as text: with nothing stored,
        /// "600" here becomes 600.0. They hold a bare number, unlike the string pane lengths around
        /// them.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double DocSelectorHgt {
            // The cast is an unboxing, so it succeeds only when the stored object is a double. The
            // base class converts saved text using the property's declared type, which keeps file
            // values in that shape.
            get { return ((double)(this["DocSelectorHgt"])); }
            set { this["DocSelectorHgt"] = value; }
        }

        /// <summary>
        /// Read with DocSelectorHgt, a fresh profile gives 800.0 wide by 600.0 high; neither value
        /// depends on the other.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double DocSelectorWidth {
            get { return ((double)(this["DocSelectorWidth"])); }
            set { this["DocSelectorWidth"] = value; }
        }

        /// <summary>
        /// The getter returns whatever text was last stored, with no check of its form, so any
        /// parsing happens where the value is read.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DocSubjectsHgt {
            get { return ((string)(this["DocSubjectsHgt"])); }
            set { this["DocSubjectsHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DocTabCtrlWidth {
            get { return ((string)(this["DocTabCtrlWidth"])); }
            set { this["DocTabCtrlWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DrillDownHgt {
            get { return ((string)(this["DrillDownHgt"])); }
            set { this["DrillDownHgt"] = value; }
        }

        /// <summary>
        /// Paired with EarlyCensusWidth below: a profile that has never stored either reads 800.0
        /// wide by 600.0 high.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double EarlyCensusHeight {
            get { return ((double)(this["EarlyCensusHeight"])); }
            set { this["EarlyCensusHeight"] = value; }
        }

        /// <summary>
        /// This and EarlyCensusSplitWidth keep a height and a width as separate strings. Each can
        /// be empty on its own and falls back to its default independently.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string EarlyCensusSplitHgt {
            get { return ((string)(this["EarlyCensusSplitHgt"])); }
            set { this["EarlyCensusSplitHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string EarlyCensusSplitWidth {
            get { return ((string)(this["EarlyCensusSplitWidth"])); }
            set { this["EarlyCensusSplitWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double EarlyCensusWidth {
            get { return ((double)(this["EarlyCensusWidth"])); }
            set { this["EarlyCensusWidth"] = value; }
        }

        /// <summary>
        /// Only one column width is kept for this editor, as a string with an empty default, like
        /// the pane lengths.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string EvtLocEditorRightColWidth {
            get { return ((string)(this["EvtLocEditorRightColWidth"])); }
            set { this["EvtLocEditorRightColWidth"] = value; }
        }

        /// <summary>
        /// The Exporter group holds all four of Left, Top, Width and Height. With nothing stored
        /// they read 0.0, 0.0, 800.0 and 600.0, so a fresh profile has a size but sits at 0,0.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double ExporterHeight {
            get { return ((double)(this["ExporterHeight"])); }
            set { this["ExporterHeight"] = value; }
        }

        /// <summary>
        /// Left and Top default to the number 0 rather than to an empty string, so "nothing stored"
        /// and "stored at 0" read the same through this getter.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double ExporterLeft {
            get { return ((double)(this["ExporterLeft"])); }
            set { this["ExporterLeft"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double ExporterTop {
            get { return ((double)(this["ExporterTop"])); }
            set { this["ExporterTop"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double ExporterWidth {
            get { return ((double)(this["ExporterWidth"])); }
            set { this["ExporterWidth"] = value; }
        }

        /// <summary>
        /// ExtViewer follows the same four-value pattern as the Exporter: 600 and 800 for the size,
        /// 0 for the position.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double ExtViewerHeight {
            get { return ((double)(this["ExtViewerHeight"])); }
            set { this["ExtViewerHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double ExtViewerLeft {
            get { return ((double)(this["ExtViewerLeft"])); }
            set { this["ExtViewerLeft"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double ExtViewerTop {
            get { return ((double)(this["ExtViewerTop"])); }
            set { this["ExtViewerTop"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double ExtViewerWidth {
            get { return ((double)(this["ExtViewerWidth"])); }
            set { this["ExtViewerWidth"] = value; }
        }

        /// <summary>
        /// InfoPanelWidth and InfoTopRowHeight are independent strings. Setting one leaves the
        /// other at its own stored or default text.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string InfoPanelWidth {
            get { return ((string)(this["InfoPanelWidth"])); }
            set { this["InfoPanelWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string InfoTopRowHeight {
            get { return ((string)(this["InfoTopRowHeight"])); }
            set { this["InfoTopRowHeight"] = value; }
        }

        /// <summary>
        /// The text "True" converts to the bool true. A profile with no stored value reads true
        /// until false is assigned and saved.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool InitialDisplay {
            get { return ((bool)(this["InitialDisplay"])); }
            set { this["InitialDisplay"] = value; }
        }

        /// <summary>
        /// Only a size is kept for LinkViewer, with no Left or Top, so these settings hold nothing
        /// to place it by.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double LinkViewerHeight {
            get { return ((double)(this["LinkViewerHeight"])); }
            set { this["LinkViewerHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double LinkViewerWidth {
            get { return ((double)(this["LinkViewerWidth"])); }
            set { this["LinkViewerWidth"] = value; }
        }

        /// <summary>
        /// ListEditorLeftColWidth stores a single column width as text; an empty default means no
        /// width has been stored yet.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ListEditorLeftColWidth {
            get { return ((string)(this["ListEditorLeftColWidth"])); }
            set { this["ListEditorLeftColWidth"] = value; }
        }

        /// <summary>
        /// All four MaxWindow values default to 0, including the size. This differs from the dialog
        /// groups, whose width and height start at 800 and 600.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MaxWindowHeight {
            get { return ((double)(this["MaxWindowHeight"])); }
            set { this["MaxWindowHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MaxWindowLeft {
            get { return ((double)(this["MaxWindowLeft"])); }
            set { this["MaxWindowLeft"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MaxWindowTop {
            get { return ((double)(this["MaxWindowTop"])); }
            set { this["MaxWindowTop"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MaxWindowWidth {
            get { return ((double)(this["MaxWindowWidth"])); }
            set { this["MaxWindowWidth"] = value; }
        }

        /// <summary>
        /// MediaExplorer has the full four-value set. With nothing stored, its getters give Left
        /// 0.0, Top 0.0, Width 800.0 and Height 600.0.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double MediaExplorerHeight {
            get { return ((double)(this["MediaExplorerHeight"])); }
            set { this["MediaExplorerHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MediaExplorerLeft {
            get { return ((double)(this["MediaExplorerLeft"])); }
            set { this["MediaExplorerLeft"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double MediaExplorerTop {
            get { return ((double)(this["MediaExplorerTop"])); }
            set { this["MediaExplorerTop"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double MediaExplorerWidth {
            get { return ((double)(this["MediaExplorerWidth"])); }
            set { this["MediaExplorerWidth"] = value; }
        }

        /// <summary>
        /// MediaGallery keeps only a size, like LinkViewer and NewSubj, so a fresh profile reads
        /// 800.0 by 600.0 with no stored position.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double MediaGalleryHeight {
            get { return ((double)(this["MediaGalleryHeight"])); }
            set { this["MediaGalleryHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double MediaGalleryWidth {
            get { return ((double)(this["MediaGalleryWidth"])); }
            set { this["MediaGalleryWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double NewSubjHeight {
            get { return ((double)(this["NewSubjHeight"])); }
            set { this["NewSubjHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double NewSubjWidth {
            get { return ((double)(this["NewSubjWidth"])); }
            set { this["NewSubjWidth"] = value; }
        }

        /// <summary>
        /// ObjSelector mirrors DocSelector: two doubles defaulting to 600 high and 800 wide, with
        /// no position entries.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double ObjSelectorHgt {
            get { return ((double)(this["ObjSelectorHgt"])); }
            set { this["ObjSelectorHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double ObjSelectorWidth {
            get { return ((double)(this["ObjSelectorWidth"])); }
            set { this["ObjSelectorWidth"] = value; }
        }

        /// <summary>
        /// The Obj, Proj and Task groups each pair a side panel width with a sub-items height, all
        /// as strings that default to empty.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ObjSidePanelWidth {
            get { return ((string)(this["ObjSidePanelWidth"])); }
            set { this["ObjSidePanelWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ObjSubItemsHgt {
            get { return ((string)(this["ObjSubItemsHgt"])); }
            set { this["ObjSubItemsHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ProjSidePanelWidth {
            get { return ((string)(this["ProjSidePanelWidth"])); }
            set { this["ProjSidePanelWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ProjSubItemsHgt {
            get { return ((string)(this["ProjSubItemsHgt"])); }
            set { this["ProjSubItemsHgt"] = value; }
        }

        /// <summary>
        /// The Repos, Src and Subj groups store view heights and tab control widths as strings.
        /// Each value is read and written on its own, with no link between height and width.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ReposEditViewHgt {
            get { return ((string)(this["ReposEditViewHgt"])); }
            set { this["ReposEditViewHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ReposTabCtrlWidth {
            get { return ((string)(this["ReposTabCtrlWidth"])); }
            set { this["ReposTabCtrlWidth"] = value; }
        }

        /// <summary>
        /// RptViewer geometry uses the same defaults as the other four-value groups: "600" and
        /// "800" for the size, "0" for Left and Top.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double RptViewerHgt {
            get { return ((double)(this["RptViewerHgt"])); }
            set { this["RptViewerHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double RptViewerLeft {
            get { return ((double)(this["RptViewerLeft"])); }
            set { this["RptViewerLeft"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double RptViewerTop {
            get { return ((double)(this["RptViewerTop"])); }
            set { this["RptViewerTop"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double RptViewerWidth {
            get { return ((double)(this["RptViewerWidth"])); }
            set { this["RptViewerWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SrcEditViewHgt {
            get { return ((string)(this["SrcEditViewHgt"])); }
            set { this["SrcEditViewHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SrcTabCtrlWidth {
            get { return ((string)(this["SrcTabCtrlWidth"])); }
            set { this["SrcTabCtrlWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SubjEditViewHgt {
            get { return ((string)(this["SubjEditViewHgt"])); }
            set { this["SubjEditViewHgt"] = value; }
        }

        /// <summary>
        /// SubjInfoViewHgt sits beside SubjEditViewHgt. Each keeps its own text, so storing one
        /// height does not change the other.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SubjInfoViewHgt {
            get { return ((string)(this["SubjInfoViewHgt"])); }
            set { this["SubjInfoViewHgt"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SubjTabCtrlWidth {
            get { return ((string)(this["SubjTabCtrlWidth"])); }
            set { this["SubjTabCtrlWidth"] = value; }
        }

        /// <summary>
        /// SubjectComparer keeps only a size. With nothing stored, it reads 600.0 high by 800.0
        /// wide.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("600")]
        public double SubjectComparerHeight {
            get { return ((double)(this["SubjectComparerHeight"])); }
            set { this["SubjectComparerHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("800")]
        public double SubjectComparerWidth {
            get { return ((double)(this["SubjectComparerWidth"])); }
            set { this["SubjectComparerWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string TaskSidePanelWidth {
            get { return ((string)(this["TaskSidePanelWidth"])); }
            set { this["TaskSidePanelWidth"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string TaskSubItemsHgt {
            get { return ((string)(this["TaskSubItemsHgt"])); }
            set { this["TaskSubItemsHgt"] = value; }
        }

        /// <summary>
        /// Like InitialDisplay, this bool starts as true from the "True" text and stays true until
        /// false is assigned and saved.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool UpdateRequired {
            get { return ((bool)(this["UpdateRequired"])); }
            set { this["UpdateRequired"] = value; }
        }

        /// <summary>
        /// The only int setting. The getter unboxes to int, so the stored object must be an int;
        /// with nothing stored, the "0" text gives 0.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int ViewerUseMode {
            get { return ((int)(this["ViewerUseMode"])); }
            set { this["ViewerUseMode"] = value; }
        }

        /// <summary>
        /// The main window's geometry defaults to 0 for every value, height and width included. A
        /// fresh profile therefore reads a 0 by 0 size at 0,0 here.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double WindowHeight {
            get { return ((double)(this["WindowHeight"])); }
            set { this["WindowHeight"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double WindowLeft {
            get { return ((double)(this["WindowLeft"])); }
            set { this["WindowLeft"] = value; }
        }

        /// <summary>
        /// The "Normal" text is converted to WindowState.Normal through the enum's type converter.
        /// The getter unboxes to System.Windows.WindowState, which ties this setting to that WPF
        /// enum.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Normal")]
        public global::System.Windows.WindowState WindowState {
            // The stored value comes back as the enum itself, so callers can assign it straight to
            // a window's WindowState without parsing.
            get { return ((global::System.Windows.WindowState)(this["WindowState"])); }
            set { this["WindowState"] = value; }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double WindowTop {
            get { return ((double)(this["WindowTop"])); }
            set { this["WindowTop"] = value; }
        }

        /// <summary>
        /// WindowWidth and WindowHeight are separate entries. A saved width with an unsaved height
        /// reads, for example, 1200.0 by 0.0.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double WindowWidth {
            get { return ((double)(this["WindowWidth"])); }
            set { this["WindowWidth"] = value; }
        }
    }
}
