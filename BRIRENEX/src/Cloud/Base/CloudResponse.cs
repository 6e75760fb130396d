/*
 * A snapshot of an HTTP response's metadata, built from an HttpWebResponse: headers, content
 * encoding and type, status code and description, and the redirect target for a 302.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.Collections.Specialized;
    using System.IO;
    using System.Net;

    public class CloudResponse
    {
        NameValueCollection _headers = new NameValueCollection();


        public string ContentEncoding { get; set; }

        public string ContentType { get; set; }

        public Int32 Expires { get; set; }

        public DateTime ExpiresAbsolute { get; set; }

        public NameValueCollection Headers
        {
            get { return _headers; }
            set { _headers = value; }
        }

        public bool IsRequestBeingRedirected { get; set; }

        public string RedirectLocation { get; set; }

        public string Status { get; set; }

        public HttpStatusCode StatusCode { get; set; }

        public string StatusDescription { get; set; }

        public Int32 SubStatusCode { get; set; }

        public CloudResponse(HttpWebResponse webResponse, Stream response)
        {
            this.Headers = webResponse.Headers;
            this.ContentEncoding = webResponse.Headers["Content-Encoding"];
            this.ContentType = webResponse.ContentType;
            this.StatusDescription = webResponse.StatusDescription;
            // Only rewinds the body stream to its start; the body itself is not stored in this
            // object.
            response.Position = 0;
            this.StatusCode = webResponse.StatusCode;
            // Only 302 Found fills RedirectLocation; other redirect codes such as 301 or 307 leave
            // it null.
            if (StatusCode == HttpStatusCode.Found)
                this.RedirectLocation=webResponse.Headers["Location"];
        }
    }
}
