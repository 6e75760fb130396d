/*
 * Holds one asserted target record for display and editing. Each instance nests child records of
 * the same type in SubGroups, so a whole tree hangs off one root. It also carries tree-grid rows
 * and media links, with both raw audit fields and ready-to-show text for them. The type only
 * stores values and has no logic of its own.
 */
namespace Fenvalix.Models
{
    using System;
    using System.Collections.Generic;
    using Fenvalix.Common;

    public class AssertedTargetModel 
    {
        /// <summary>
        /// The constructor creates all three lists, so a new instance can be iterated or added to
        /// at once without null checks. Code that sets one of them to null later takes that
        /// guarantee away.
        /// </summary>
        public AssertedTargetModel()
        {
            TreeRecord = new List<TreeGridRecord>();
            MediaLinks = new List<MediaLinkModel>();
            SubGroups = new List<AssertedTargetModel>();
            // This matches the default value of bool, so every new record starts out not obsolete.
            IsObsolete = false;
        }

        /// <summary>
        /// Using the same type for children lets the structure nest to any depth, with each level
        /// owning its own SubGroups list.
        /// </summary>
        public List<AssertedTargetModel> SubGroups { get; set; }

        public bool IsTargetItem { get; set; }

        public long ItemID { get; set; }

        /// <summary>
        /// This is nullable because a root item has no parent; only child entries are expected to
        /// carry a value here.
        /// </summary>
        public long? ParentItemID { get; set; }

        public long? DOCUMENTID { get; set; }

        public EAssertionSubjType AssertType { get; set; }

        public long? TargetTypeCode { get; set; }

        public string TargetTitle { get; set; }

        public string TargetSubjectTitle { get; set; }

        public bool TargetTitleLocked { get; set; }

        public string TargetDATE { get; set; }

        /// <summary>
        /// The sort key is an int, kept apart from the display text in TargetDATE, so ordering
        /// never depends on how the text is formatted.
        /// </summary>
        public int TargetSORTDATE { get; set; }

        public string PLACESUMMARY { get; set; }

        public string PLACEDETAIL { get; set; }

        public string DESCRIPTION { get; set; }

        public string REMARKS { get; set; }

        public bool IsMainEvent { get; set; }

        public string TIP { get; set; }

        public long? CREATEDBYID { get; set; }

        /// <summary>
        /// The nullable DateTime audit values sit beside the string forms CreatedDate and
        /// UpdatedDate below, which the type never derives from them; whoever fills the model must
        /// keep the two in step.
        /// </summary>
        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        public string CreatedDate { get; set; }

        public string UpdatedDate { get; set; }

        public long? SUBJECT1TYPE { get; set; }

        public long? SUBJECT1ID { get; set; }

        public long? SEQUENCENO { get; set; }

        public long? SUBJECT2TYPE { get; set; }

        public long? SUBJECT2ID { get; set; }

        public long? ROLE1CODE { get; set; }

        public long? ROLE2CODE { get; set; }

        public string RATIONALE { get; set; }

        public string INFORMANT { get; set; }

        public long? INFORATING { get; set; }

        public string EVIDENCEASSESSMENT { get; set; }

        public bool ISPRINCIPAL { get; set; }

        public string CAUSE { get; set; }

        public string AGE { get; set; }

        public EParentChild PARENTCHILD { get; set; }

        public string SOURCEDETAIL { get; set; }

        public string SOURCEDETAILCOMMENTS { get; set; }

        public string AKANOTE { get; set; }

        public string TITLE2 { get; set; }

        public string SubjectName { get; set; }

        public string ActualName { get; set; }

        public string Role1 { get; set; }

        public string Role2 { get; set; }

        public string Sex { get; set; }

        public string Surname { get; set; }

        public string GivenName { get; set; }

        public string Prefix { get; set; }

        public string Suffix { get; set; }

        public string ActualSurname { get; set; }

        public string ActualGiven { get; set; }

        public string ActualPrefix { get; set; }

        public string ActualSuffix { get; set; }

        public string TargetTypeName { get; set; }

        public bool IsUserdefineable { get; set; }

        /// <summary>
        /// This starts empty from the constructor and is never filled by this type.
        /// </summary>
        public List<TreeGridRecord> TreeRecord { get; set; }

        public List<MediaLinkModel> MediaLinks { get; set; }

        public string UpdatedBy { get; set; }

        public string CreatedBy { get; set; }

        public string DocumentDate { get; set; }

        public string DocumentType { get; set; }

        public bool IsExisting { get; set; }

        public bool IsObsolete { get; set; }
    }
}
