/*
 * Abstract root of this library's own exceptions, so callers can catch CloudWebException and
 * ItemNotFoundException together.
 */
using System;






namespace BRIRENEX.Cloud.Base

{
    public abstract class ExceptionBase : Exception

    {



        protected ExceptionBase(string message)

            : base(message)

        {



        }





        protected ExceptionBase()

        {

        }

    }

}
