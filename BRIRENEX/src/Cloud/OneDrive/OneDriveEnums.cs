/*
 * Defines locale, image type and overwrite choices; Locale counts from Default at zero up to
 * Japanese at fifteen.
 */
namespace BRIRENEX.Cloud.OneDrive
{
    public enum Locale
    {
        Default,
        English,
        Dutch,
        German,
        French,
        Spanish,
        Italian,
        Portuguese,
        Greek,
        Danish,
        Russian,
        Romanian,
        Swedish,
        Finnish,
        Turkish,
        Japanese
    }

    /// <summary>
    /// Only Unknown and Full are set explicitly; the rest follow on, so Normal is 2, Album 3 and
    /// Small 4.
    /// </summary>
    public enum ImageType
    {
        Unknown = 0,
        Full = 1,
        Normal,
        Album,
        Small,
    }

    public enum OverwriteType
    {
        True,
        False,
        ChooseNewFilename
    }
}
