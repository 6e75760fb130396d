namespace Fenvalix.Common
{
    /// <summary>
    /// DocumentSubject assumes the document is already open.
    /// </summary>
    public enum ELinkMode
    {
        DocumentSubject,  // Document to Subject (doc is already open)
        ObjectiveSubject,
        SubjectSubject,
        External,
        Multi,
        Single,
        ToRO,
        ToROStatus
    }
}
