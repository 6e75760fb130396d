namespace Fenvalix.Common
{
    /// <summary>
    /// itNone is the zero default.
    /// </summary>
    public enum EInfoTypeFlag
    {
        itNone,
        itPlacePart,
        itSourceDetail,
        itSourceField,
        Places,
        // Names other parts give the members above.
        m_bIsPlace = itPlacePart,
        SourceDefiningOrPrimaryRole = itSourceField
    }
}
