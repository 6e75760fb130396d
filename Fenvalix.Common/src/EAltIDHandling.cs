/*
 * Ways an alternate ID can be handled, valued 0 to 5. Only None and the three labelled members
 * show in property browsers; Sibling, UseCAFormat and every alias are hidden with
 * Browsable(false).
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum EAltIDHandling : int
    {
        None = 0,
        [EnumLabel("User/Reference ID")]            UserID,
        [EnumLabel("Ancestral File Number (AFN)")]  AFN,
        [EnumLabel("FamilySearch Family Tree ID")]  FSFTID,
        [Browsable(false)] Sibling,
        [Browsable(false)] UseCAFormat,
        // Names other parts give the members above.
        [Browsable(false)] FullID = UserID,
        [Browsable(false)] AltIDToRefNo = UserID,
        [Browsable(false)] export_primary_person_id = UserID,
        [Browsable(false)] AltIDToAFN = AFN,
        [Browsable(false)] export_primary_person_afn = AFN,
        [Browsable(false)] FamilySearchID = FSFTID,
        [Browsable(false)] FSID = FSFTID,
        [Browsable(false)] AltIDToFSID = FSFTID,
        [Browsable(false)] export_primary_fstreeid = FSFTID,
        /// <summary>
        /// UseIDOnly and UNASSIGNED equal None, so they read as zero and as the default value.
        /// </summary>
        [Browsable(false)] UseIDOnly = None,
        [Browsable(false)] UNASSIGNED = None
    }
}
