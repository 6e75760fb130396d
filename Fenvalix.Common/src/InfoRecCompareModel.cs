/*
 * Holds one info record for comparison, with its linked subjects and its parent and child subject
 * grids of role strings. Equality and hashing use only ID, so two instances with the same ID but
 * different titles or lists count as duplicates in sets, dictionaries and Distinct.
 */
using System.Collections.Generic;

namespace Fenvalix.Common;

public class InfoRecCompareModel
{
    public override bool Equals(object obj)
    {
        InfoRecCompareModel other = obj as InfoRecCompareModel;
        // Returns false for null or for any object that is not an InfoRecCompareModel.
        return (other != null) && (ID == other.ID);
    }
    /// <summary>
    /// This agrees with Equals, because both read ID alone.
    /// </summary>
    public override int GetHashCode() { return ID.GetHashCode(); }

    public long ID { get; set; }

    public string InfoRecTitle { get; set; }  = string.Empty;
    public string SortDate { get; set; }  = string.Empty;
    public string Year { get; set; }
    public List<LinkedSubjectModel> SubjList { get; set; } = new List<LinkedSubjectModel>();
    public int ColumnNum { get; set; }
    /// <summary>
    /// Each inner list is one group of role strings; both outer lists start empty.
    /// </summary>
    public List<List<SubjStringModel>> PSubjList { get; set; } = new List<List<SubjStringModel>>();
    public List<List<SubjStringModel>> CSubjList { get; set; } = new List<List<SubjStringModel>>();
    //  Parent & Child column tracking
    public int PColumnNum { get; set; }
    public int CColumnNum { get; set; }
}

public class LinkedSubjectModel
{
    public long SubjID { get; set; }
    public bool IsPrincipal { get; set; }
}
public class SubjStringModel
{
    public long SubjID { get; set; }
    public long SelectedSubjectID { get; set; }
    public long FamilyGroupID { get; set; }
    public string RoleStr { get; set; } = string.Empty;
}
