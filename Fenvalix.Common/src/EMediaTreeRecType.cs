/*
 * Media tree record kinds; numbering starts at 1, so Network is 4.
 */
namespace Fenvalix.Common
{
    public enum EMediaTreeRecType
    {
        Folder = 1,
        File = 2,
        Server = 3,
        Network
    }
}
