/*
 * Progress for one data-cleanup checkbox step, identified by CheckboxSeq, with text, maximum,
 * value and an active flag.
 */
namespace Fenvalix.Common
{
    public class DataCleanupStatusMessage
    {
        public int CheckboxSeq { get; set; }
        public string Text { get; set; } = string.Empty;
        public double Maximum { get; set; }
        public double Value { get; set; }
        public bool Active { get; set; }        
    }
}
