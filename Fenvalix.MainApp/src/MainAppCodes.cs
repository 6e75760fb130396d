namespace Fenvalix.MainApp
{
    /// <summary>
    /// Export line types of the event list; EventsPanel and ExtTransferView test these three types.
    /// </summary>
    public enum EWhere : long
    {
        eIndividualEvent = 220,
        eAssignmentEvent = 221,
        eFamilyEvent = 222
    }

    /// <summary>
    /// Planning modes of the project editor, read from the message's RecordType.
    /// </summary>
    public enum EEditorPlanningModes
    {
    }

    // The database codes of the groups below are not known to this program, except the subjects
    // navigation groups (Constants.SUBJECTS_SCREEN, PEOPLE_GROUP .. ARTIFACTS_GROUP):
    // the other values are ones no record carries, so the tests against them never match and the
    // plain path is taken.

    /// <summary>
    /// Special (navigation class) template groups of reports.
    /// </summary>
    public enum ESpecialTemplateGroup : long
    {
        AllSubjects = -1,
        CustomSubject = -2,
        CustomSubjectCriteria = -3,
        CustomSubjectDateRange = -4,
        CustomSubjectSummary = -5
    }

    /// <summary>
    /// Item IDs of the first navigation tree level.
    /// </summary>
    public enum ENavCategory : long
    {
        Subjects = 50919782746522858L
    }

    /// <summary>
    /// Item IDs of the second navigation tree level (subject groups).
    /// </summary>
    public enum ENavGroup : long
    {
        Individual = 50919782746606561L,
        Organization = 50919782746344993L,
        Location = 50919782746533625L,
        Group = 200522600511637897L,
        Incident = 200522633360880048L
    }

    /// <summary>
    /// Info type codes the template editor tells apart: every real code is above ManagedRecordTypes.
    /// </summary>
    public enum EInfoTypeCode : long
    {
        SampleTitle = -1,
        ManagedRecordTypes = 0
    }
}
