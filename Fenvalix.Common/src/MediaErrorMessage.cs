namespace Fenvalix.Common
{
    /// <summary>
    /// Reports that a media file could not be shown or turned into a thumbnail.
    /// </summary>
    public class MediaErrorMessage
    {
        public string ErrorMessage { get; set; }
    }
}
