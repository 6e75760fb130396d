namespace Fenvalix.DataService
{
    /// <summary>
    /// The content library behind the data service (DataContentLib). Its members are reached
    /// through the data service, so the interface names none of them.
    /// </summary>
    public interface IDataContentLib
    {
    }
}
