/*
 * Appends output to a StringBuilder for a given format and version number.
 */
using System.Text;

namespace BRIRENEX.vFormats
{
    public interface IvStreamWriter
    {
        void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion);

        bool IsComponent();
    }
}
