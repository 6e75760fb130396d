namespace Fenvalix.Common
{
    /// <summary>
    /// None is 0, so it stands for no interface chosen; labels are shown to the user.
    /// </summary>
    public enum EFileInterfaceType
    {
        None,
        [EnumLabel("Fenvalix")]
        Fenvalix,
        [EnumLabel("Legacy Family Tree")]
        Legacy,
        [EnumLabel("GEDCOM file")]
        GEDCOM,
        [EnumLabel("RootsMagic")]
        RootsMagic,
        [EnumLabel("The Master Genealogist")]
        TMG,
        [EnumLabel("Family Historian")]
        FHist,
        [EnumLabel("Ancestral Quest")]
        AncQuest,
        [EnumLabel("FamilyTreeMaker (GED)")]
        FTM
    }
}
