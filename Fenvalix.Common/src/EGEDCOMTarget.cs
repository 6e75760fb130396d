using System.ComponentModel;
namespace Fenvalix.Common
{
    /// <summary>
    /// Generic is the zero default target for GEDCOM output.
    /// </summary>
    public enum EGEDCOMTarget
    {
        [EnumLabel("Generic")]
        Generic,
        [EnumLabel("FamilyTreeMaker")]
        FamilyTreeMaker,
        // Names other parts give the members above.
        [Browsable(false)] ExcelXML = FamilyTreeMaker
    }
}
