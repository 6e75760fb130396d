namespace Fenvalix.Common
{
    /// <summary>
    /// Order of the parts of a date packed as a number; Hungarian is year, month, day (yyyymmdd).
    /// </summary>
    public enum EDateOrder
    {
        Hungarian
    }
}
