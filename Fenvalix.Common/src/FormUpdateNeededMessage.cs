
namespace Fenvalix.Common
{
    /// <summary>
    /// Signals that a form must refresh after a property change on a subject, event or source.
    /// </summary>
    public class FormUpdateNeededMessage
    {
        public long InfoTypeCode { get; set; }

        /// <summary>
        /// The New value from the last property changed on a subject, event or source.
        /// </summary>
        public object? NewValue { get; set; }        
        /// <summary>
        /// The editing context for the notification
        /// </summary>
        public EEditorContext EditContext { get; set; }
        /// <summary>
        /// The message format to use for the approval indicator. Is empty if the ApprovalIndicator section is not used.
        /// </summary>
        public string? ApprovalMessageFormat { get; set; }        
    }
}
