/*
 * Bundles one HTTP exchange: the method, URL, request and response streams, and the
 * HttpRequestInfo options. All are settable properties without defaults, so each starts null until
 * assigned.
 */
using System.IO;



namespace BRIRENEX.Cloud.Base

{
    public sealed class HttpRequestContext

    {



        public string Method

        {

            get;

            set;

        }



        public string Url

        {

            get;

            set;

        }



        public Stream RequestStream

        {

            get;

            set;

        }



        public Stream ResponseStream

        {

            get;

            set;

        }



        public HttpRequestInfo RequestInfo

        {

            get;

            set;

        }





    }

}
