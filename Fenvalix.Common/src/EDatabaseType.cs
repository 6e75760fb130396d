namespace Fenvalix.Common
{
    /// <summary>
    /// SQLiteClz4 is 0 and the default value.
    /// </summary>
    public enum EDatabaseType : int
    {
        /// <summary>
        /// Two members share the "Fenvalix 5" label, so map from the member rather than from the label
        /// text.
        /// </summary>
        [EnumLabel("Fenvalix 5")] SQLiteClz4 = 0,
        [EnumLabel("Fenvalix v1")] AccessClz1,
        [EnumLabel("Fenvalix v2")] AccessClz2,
        [EnumLabel("Fenvalix v3")] AccessClz3,
        [EnumLabel("Fenvalix 5")] AccessClz4,
        [EnumLabel("Legacy")] Legacy,
        [EnumLabel("RootsMagic")] RMagic,
        [EnumLabel("The Master Genealogist")] TMG,
        [EnumLabel("Family Historian")] FHistorian,
        [EnumLabel("GEDCOM")] GEDCOM,
        [EnumLabel("GEDCOM (FTM)")] FTMGedcom,
        NotSpecified,
        NONE,
        v2db
    }
}
