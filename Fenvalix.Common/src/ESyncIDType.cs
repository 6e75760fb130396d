/*
 * Sync ID kinds, each with a caption naming the identifier it stands for.
 */
namespace Fenvalix.Common
{
    public enum ESyncIDType
    {
        [EnumLabel("Record ID Number (RIN)")]
        RIN,
        [EnumLabel("User/Reference ID")]
        UserRef,
        [EnumLabel("Ancestral File Number (AFN)")]
        AFN,
        [EnumLabel("FamilySearch Family Tree ID")]
        FSID
    }
}
