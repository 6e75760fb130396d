namespace Fenvalix.Common
{
    public enum ETreeRecordType
    {
        /// <summary>
        /// Names the node kinds in a document tree. Each kind of parent comes before its Info and
        /// Media children.
        /// </summary>
        Document,
        Events,
        EventInfo,
        EventCause,
        EventPersons,
        EventPersonInfo,
        EventMedia,
        People,
        PersonInfo,
        PersonMedia,
        MediaInfo,
        LocationParts,
        SourceDetail,
        SourceMedia,
        SourceComment,
        SourceFilingRef,
        Source,
        Repository,
        ReposMedia,
        PhotoImage,
        Family,
        FamilyInfo,
        FamilyMember,
        FamilyMemberInfo
    }
}
