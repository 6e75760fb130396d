namespace Fenvalix.Common
{
    public enum EResearchTargetType
    {
        /// <summary>
        /// Unspecified is the zero default.
        /// </summary>
        Unspecified,
        Person,
        Business,
        Building,
        Event,
        Family,
        Group,
        Ship,
        Artifact
    }
}
