namespace Fenvalix.Common
{
    /// <summary>
    /// None has no label, so label lookups must handle a member without one.
    /// </summary>
    public enum EAltIDHandling : int
    {
        None = 0,
        [EnumLabel("User/Reference ID")]            UserID,
        [EnumLabel("Ancestral File Number (AFN)")]  AFN,
        [EnumLabel("FamilySearch Family Tree ID")]  FSFTID,
        AltIDToAFN,
        AltIDToFSID,
        AltIDToRefNo,
        FSID,
        FamilySearchID,
        FullID,
        Sibling,
        UNASSIGNED,
        UseCAFormat,
        UseIDOnly,
        export_primary_fstreeid,
        export_primary_person_afn,
        export_primary_person_id
    }
}
