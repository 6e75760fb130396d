/*
 * Names eight date name formats, numbered 0 to 7 in declared order.
 */
namespace Fenvalix.Common
{
    public enum EDateNameFormat
    {
        Full,
        Abbreviated,
        DateFormat,
        Default,
        FullName,
        NoHyphen,
        SHORT,
        Spelled
    }
}
