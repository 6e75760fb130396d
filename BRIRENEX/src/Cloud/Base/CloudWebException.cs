/*
 * Exception for a failed web request that carries the HTTP status code and, when given, the
 * response body. Its constructors are internal, so only this assembly can create it. With the
 * message-only constructor StatusCode stays 0 and Response stays null.
 */
using System.Net;



namespace BRIRENEX.Cloud.Base

{
    public class CloudWebException : ExceptionBase

    {



        public HttpStatusCode StatusCode

        {

            get;

            set;

        }





        public string Response

        {

            get;

            set;

        }





        internal CloudWebException(string message) :

            base(message)

        {

        }



        internal CloudWebException(string message, HttpStatusCode status) :

            base(message)

        {

            StatusCode = status;

        }



        internal CloudWebException(string message, string response, HttpStatusCode status) :

            base(message)

        {

            Response = response;

            StatusCode = status;

        }

    }

}
