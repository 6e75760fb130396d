/*
 * Exposes a settable vSerializer under the property name vProperties.
 */
namespace BRIRENEX.vFormats
{
    internal interface IvProeprtyHolder
    {
        vSerializer vProperties { get; set; }
    }
}
