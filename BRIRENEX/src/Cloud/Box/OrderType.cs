/*
 * One sort key of a listing, naming the field sorted by and its direction, as held in
 * EntriesCollection.Order.
 */
namespace BRIRENEX.Cloud.Box
{
    public sealed class OrderType
    {
        [System.Runtime.Serialization.DataMember(Name = "by")]
        public string By { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "direction")]
        public string Direction { get; set; }
    }
}
