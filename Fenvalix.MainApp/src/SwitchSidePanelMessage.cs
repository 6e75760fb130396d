/*
 * Carries one int TabIndex, which is 0 when the sender leaves it unset.
 */
namespace Fenvalix.MainApp
{
    public class SwitchSidePanelMessage
    {
        public int TabIndex { get; set; }
    }
}
