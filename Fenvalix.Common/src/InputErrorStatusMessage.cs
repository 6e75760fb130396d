
/*
 * Carries the Fenvalix and other file paths, the transfer type and a Setup flag for an input-error
 * status.
 */
namespace Fenvalix.Common
{
    public class InputErrorStatusMessage
    {
        public bool Setup { get; set; }
        public string? FenvalixFilePath { get; set; }
        public string? OtherFilePath { get; set; }
        public EDataTransferType DataTransferType { get; set; }
    }    
}
