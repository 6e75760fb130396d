/*
 * A single flag, WasSaved, which stays false unless the sender sets it.
 */
namespace Fenvalix.MainApp
{
    public class RemoveTopOverlayMessage
    {
        public bool WasSaved { get; set; }
    }
}
