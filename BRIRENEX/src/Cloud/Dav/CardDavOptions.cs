namespace BRIRENEX.Cloud.Dav
{
    /// <summary>
    /// Configuration settings for the <see cref="CardDav"/> object.
    /// </summary>
    public class CardDavOptions : DavOptions
    {
        /// <summary>
        /// Constructs a new instance of the <see cref="CardDavOptions"/>.
        /// </summary>
        public CardDavOptions()
        {
        }
    }
}
