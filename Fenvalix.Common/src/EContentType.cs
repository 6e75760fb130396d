/*
 * Kinds of content row, valued 0 to 3, each with a display label naming the record type.
 */
namespace Fenvalix.Common
{
    public enum EContentType : int
    {
        [EnumLabel("Normal Content")] Normal = 0,
        [EnumLabel("Document Record")] Document,
        [EnumLabel("SubjectDocumentLink Record")] SubjectDocument,
        [EnumLabel("Internal Control")] Internal
    }
}
