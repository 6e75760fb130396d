/*
 * Parameter categories valued 0 to 3, with Other as the zero default.
 */
namespace Fenvalix.Common
{
    public enum ClzParamType : int
    {
        Other = 0,
        ChildListParam,
        FilterParam,
        OptionParam
    }
}
