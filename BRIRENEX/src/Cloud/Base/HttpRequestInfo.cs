/*
 * Options for a single HTTP request, covering accept types, headers, authentication and its
 * parameters, content type, multipart and redirect settings, and an async callback. Most are plain
 * auto-properties. A few are backed by fields that give non-empty defaults. Every setter stores
 * its value, null included, without checks.
 */
using System;





using System.Collections.Specialized;

using BRIRENEX.Common;





namespace BRIRENEX.Cloud.Base

{
    public class HttpRequestInfo

    {



        /// <summary>
        /// Starts as an empty StringList rather than null.
        /// </summary>
        private StringList _activeScopes = new StringList();



        /// <summary>
        /// Accept defaults to "text/xml" until a caller sets another value.
        /// </summary>
        private string _accept = "text/xml";

        /// <summary>
        /// AcceptEncoding defaults to "text".
        /// </summary>
        private string _acceptEncoding = "text";

        /// <summary>
        /// Starts empty, so headers can be added without creating the collection first. Replacing
        /// it through the setter discards anything already added.
        /// </summary>
        private NameValueCollection _headers = new NameValueCollection();

        private AuthenticationRequired _authenticationRequired;

        /// <summary>
        /// Redirects stay allowed unless a caller turns this off.
        /// </summary>
        private bool _allowAutoRedirect = true;




        

        public StringList ActiveScopes

        {

            get

            {

                return _activeScopes;

            }

            set

            {

                _activeScopes = value;

            }

        }





        public RequestParameters ContentRequestParameters

        {

            get;

            set;

        }



        public bool ContainsMultipartRequest

        {

            get;

            set;

        }



        public string SignatureUrl

        {

            get;

            set;

        }



        public bool DontSendAuthorization

        {

            get;

            set;

        }



        public AuthenticationRequired AuthenticationRequired

        {

            get

            {

                return _authenticationRequired;

            }

            set

            {

                _authenticationRequired = value;

            }

        }



        public AsyncRequest AsyncCallback

        {

            get;

            set;

        }





        public string ContentType

        {

            get;

            set;

        }



        public string Accept

        {

            get

            {

                return _accept;

            }

            set

            {

                _accept = value;

            }

        }



        public string AcceptEncoding

        {

            get

            {

                return _acceptEncoding;

            }

            set

            {

                _acceptEncoding = value;

            }

        }





        public bool IgnoreErrors

        {

            get;

            set;

        }





        public NameValueCollection Headers

        {

            get

            {

                return _headers;

            }

            set

            {

                _headers = value;

            }

        }





        public RequestParameters AuthenticationRequestParameters

        {

            get;

            set;

        }



        public bool AllowAutoRedirect

        {

            get

            {

                return _allowAutoRedirect;

            }

            set

            {

                _allowAutoRedirect = value;

            }

        }



    }



}
