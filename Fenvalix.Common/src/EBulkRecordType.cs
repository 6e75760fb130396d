using System.ComponentModel;
namespace Fenvalix.Common
{
    /// <summary>
    /// Enum representing the different types of record fields found in a fenvalix database
    /// </summary>
    public enum EBulkRecordType
    {
        [EnumLabel("Alternate ID")]                     AlternateID = 0,
        [EnumLabel("User Field 1")]                     UserField1,
        [EnumLabel("User Field 2")]                     UserField2,
        [EnumLabel("External RIN/Record ID")]           ExtRIN,
        [EnumLabel("External User ID")]                 ExtUserID,
        [EnumLabel("External Ancestral File number")]   ExtAncsFileNo,
        [EnumLabel("External FamilySearch FamilyTree ID")] ExtFSFTID,
        /// <summary>
        /// Takes its value from the text box instead of a record field.
        /// </summary>
        [EnumLabel("Fixed value (entered in the text box)")] Fixed,
        [Browsable(false)] Default
    }
}
