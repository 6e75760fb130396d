/*
 * Kinds of focus data; only InfoRecord carries a caption, Information Record.
 */
namespace Fenvalix.Common
{
    public enum EFocusDataType
    {
        Subject,
        [EnumLabel("Information Record")]
        InfoRecord,
        Source,
        Repository,
        Project
    }
}
