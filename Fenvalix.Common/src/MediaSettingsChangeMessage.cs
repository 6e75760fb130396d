namespace Fenvalix.Common
{
    /// <summary>
    /// Sent by the image viewer when its view settings (brightness|contrast|orientation|angle|)
    /// for the file changed, so the owner can store them with the media record.
    /// </summary>
    public class MediaSettingsChangeMessage
    {
        public EMediaOwnerType OwnerType { get; set; }
        public string filename { get; set; }
        public string viewsettings { get; set; }
    }
}
