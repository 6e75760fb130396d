/*
 * Holds the set of HTTP request methods recorded as supported.
 */
namespace BRIRENEX.Cloud.Base
{
    public class CloudOptions
    {
        public HttpRequestMethods SupportedMethods { get; set; }
    }
}
