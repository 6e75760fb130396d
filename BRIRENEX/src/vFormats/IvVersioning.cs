/*
 * Reports a component's version number, component kind and vCalendar or vCard format.
 */
namespace BRIRENEX.vFormats
{
    internal interface IvVersioning
    {
        int Version { get; }

        IvComponentType IvComponentType { get; }

        vFormatType Format { get; }
    }
}
