/*
 * Names a grid by string and adds two int indexes, both of which default to 0.
 */
namespace Fenvalix.MainApp
{
    public class MoveGridSelectionMessage
    {
        public string GridName { get; set; }
        public int MoveIndex { get; set; }
        public int SelectIndex { get; set; }
    }
}
