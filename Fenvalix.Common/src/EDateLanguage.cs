namespace Fenvalix.Common
{
    /// <summary>
    /// dlEnglish is 0 and the default value; dlSwedish is 8.
    /// </summary>
    public enum EDateLanguage : int
    {
        dlEnglish = 0,
        dlNorwegian,
        dlFrench,
        dlDutch,
        dlSpanish,
        dlGerman,
        dlDanish,
        dlFinnish,
        dlSwedish,
        // Names other parts give the members above.
        English_US = dlEnglish
    }
}
