/*
 * A single flag in which CancelEdit stays false unless the sender sets it true.
 */
namespace Fenvalix.MainApp
{
    public class ListEditorActionMessage
    {
        public bool CancelEdit { get; set; }
    }
}
