namespace Fenvalix.Common
{
    public enum EMediaOwnerType
    {
        /// <summary>
        /// NONE is the zero default.
        /// </summary>
        NONE,
        DOCUMENT,
        SOURCE,
        REPOSITORY,
        SUBJECT,
        SOURCEPANEL,
        MEDIAGALLERY
    }
}
