namespace Fenvalix.Common
{
    public enum EMediaType
    {
        /// <summary>
        /// Picture is the zero default.
        /// </summary>
        Picture,
        URL,
        PDF,
        Text,
        EXCEL,
        Audio,
        Video,
        Other
    }
}
