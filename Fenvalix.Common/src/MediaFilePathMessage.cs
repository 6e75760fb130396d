/*
 * Pairs a media view-model object with whether its file path is valid.
 */
namespace Fenvalix.Common
{
    public class MediaFilePathMessage
    {
        public object? MediaVM { get; set; }
        public bool IsValid { get; set; }
    }
}
