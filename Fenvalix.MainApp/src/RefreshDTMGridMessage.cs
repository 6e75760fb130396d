namespace Fenvalix.MainApp
{
    /// <summary>
    /// IsFenvalixSide chooses which side's grid is refreshed.
    /// </summary>
    public class RefreshDTMGridMessage
    {
        public bool IsFenvalixSide { get; set; }
    }
}
