/*
 * Declares a delegate that maps a vTypeBase and a property name to an object, and the order, text
 * and requirement settings each v-type exposes.
 */
namespace BRIRENEX.vFormats
{
    public delegate object PropertyValueProvider(vTypeBase value, string propertyName);

    public interface IvType
    {
        bool Required { get; set; }

        bool FillIfEmpty { get; set; }

        int Order { get; set; }

        bool IsIterative { get; }

        string Text { get; set; }

        bool IsMultiLine { get; set; }

        string PropertyName { get; set; }
    }
}
