/*
 * Backup choices when a database closes, valued 0 to 2, each labelled.
 */
namespace Fenvalix.Common
{
    public enum EBackupOnDBClose : int
    {
        [EnumLabel("No backup")] None = 0,
        [EnumLabel("Ask each time")] Ask,
        [EnumLabel("Always backup changes")] Always,
    }
}
