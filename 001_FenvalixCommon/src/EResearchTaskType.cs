namespace Fenvalix.Common
{
    public enum EResearchTaskType
    {
        /// <summary>
        /// Search is the zero default.
        /// </summary>
        Search,
        Analysis,
        Other,
        Primary
    }
}
