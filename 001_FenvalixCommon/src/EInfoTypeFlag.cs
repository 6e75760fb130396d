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
        SourceDefiningOrPrimaryRole,
        m_bIsPlace
    }
}
