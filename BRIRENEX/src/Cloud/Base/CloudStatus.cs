namespace BRIRENEX.Cloud.Base
{
    using System.Net;

    /// <summary>
    /// One HTTP status line split into its parts.
    /// </summary>
    public class CloudStatus
    {
        /// <summary>
        /// Gets or sets the protocol.
        /// </summary>
        /// <value>The protocol.</value>
        public string Protocol { get; set; }
        /// <summary>
        /// Gets or sets the protocol version.
        /// </summary>
        /// <value>The protocol version.</value>
        public string ProtocolVersion { get; set; }
        /// <summary>
        /// Gets or sets the status code.
        /// </summary>
        /// <value>The status code.</value>
        public HttpStatusCode StatusCode { get; set; }
        /// <summary>
        /// Gets or sets the status string.
        /// </summary>
        /// <value>The status string.</value>
        public string StatusString { get; set; }
    }
}
