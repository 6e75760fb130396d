/*
 * Count categories valued 0 to 5, with None as zero.
 */
namespace Fenvalix.Common
{
    public enum EConvCountType : int
    {
        None = 0,
        Subjects,
        Media,
        Repositories,
        Sources,
        Documents
    }
}
