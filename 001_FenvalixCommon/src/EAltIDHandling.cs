using System.ComponentModel;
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
        [Browsable(false)] AltIDToAFN,
        [Browsable(false)] AltIDToFSID,
        [Browsable(false)] AltIDToRefNo,
        [Browsable(false)] FSID,
        [Browsable(false)] FamilySearchID,
        [Browsable(false)] FullID,
        [Browsable(false)] Sibling,
        [Browsable(false)] UNASSIGNED,
        [Browsable(false)] UseCAFormat,
        [Browsable(false)] UseIDOnly,
        [Browsable(false)] export_primary_fstreeid,
        [Browsable(false)] export_primary_person_afn,
        [Browsable(false)] export_primary_person_id
    }
}
