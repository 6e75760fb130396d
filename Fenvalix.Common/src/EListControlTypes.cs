/*
 * Lists the layouts a list can use; the six members from Grid to PivotGrid carry display text, and
 * the unlabelled names follow.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Tree is shown as "Composite View".
    /// </summary>
    public enum EListControlTypes
    {
        [EnumLabel("Grid")]
        Grid,
        [EnumLabel("Composite View")]
        Tree,
        [EnumLabel("Document Page Grid")]
        PageGrid,
        [EnumLabel("Speciality View Type")]
        Other,  
        [EnumLabel("Report")]
        Report,
        [EnumLabel("Pivot Grid")]
        PivotGrid,
        /// <summary>
        /// Unlabelled members from here take implicit values 6 to 18, so inserting one earlier
        /// renumbers them all.
        /// </summary>
        B1List,
        DocIRListControl,
        DoubleClickOpensDocument,
        EResultList,
        Editor,
        FullList,
        InfoWebPageTab,
        Parent,
        PlanningList,
        SubjectPanel,
        Tabs,
        e_NoClip,
        status
    }
}
