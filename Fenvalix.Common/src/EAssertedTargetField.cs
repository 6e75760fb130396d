/*
 * Field identifiers for an assertion's columns, numbered in declaration order from ItemID at 0
 * through IsExpanded at 33, followed by three further fields.
 */
namespace Fenvalix.Common
{
    public enum EAssertedTargetField : int
    {
        // Fields from Assertion
        ItemID = 0,
        ParentItemID,
        DocumentID,
        Caption,
        AssertType,
        TargetTypeCode,
        TargetTitle,
        TargetDATE,
        TargetSORTDATE,
        PLACESUMMARY,
        PLACEDETAIL,
        DESCRIPTION,
        REMARKS,
        CREATEDBYID,
        CREATEDDATE,
        UPDATEDBYID,
        UPDATEDDATE,
        SUBJECT1TYPE,
        SUBJECT1ID,
        SUBJECT2TYPE,
        SUBJECT2ID,
        ROLE1CODE,
        ROLE2CODE,
        RATIONALE,
        INFORMANT,
        INFORATING,
        EVIDENCEASSESSMENT,
        ISPRINCIPAL,
        CAUSE,
        PARENTCHILD,
        SOURCEDETAIL,
        SOURCEDETAILCOMMENTS,
        IsSelected,
        IsExpanded,
        // Other fields
        SubjectName,
        /// <summary>
        /// SubjectName is 34, so ActualName is 35 and Role 36; inserting a member above shifts
        /// every value after it.
        /// </summary>
        ActualName,
        Role
    }
}
