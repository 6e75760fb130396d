/*
 * Pairs a location string with an arbitrary value, both exposed as public fields.
 */
namespace Fenvalix.Common
{
    public class RawMetadataItem
    {
        public string location;
        public object value;
    }
}
