
/*
 * Groups a file interface type, an external file ID and the sending object into one value.
 */
namespace Fenvalix.Common
{
    public class AdvancedOptionsMessage
    {
        public EFileInterfaceType FileInterfaceType { get; set; }
        public long ExternalFileID { get; set; }   
        public object? Sender { get; set; }
    }
}
