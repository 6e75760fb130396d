/*
 * A single-flag carrier in which CopyFields is false unless the sender sets it.
 */
namespace Fenvalix.MainApp
{
    public class CopyModeChangeMessage
    {
        public bool CopyFields { get; set; }
    }
}
