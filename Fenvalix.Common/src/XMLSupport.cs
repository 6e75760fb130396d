using System;
using System.Net;

namespace Fenvalix.Common
{
    //Escapes text so it can be safely placed in XML.

    public static class XMLSupport
    {


        public static String XMLTextCleaner(String inputStr)
        {

          // HtmlEncode escapes &, <, > and double quotes as entities.
          return  WebUtility.HtmlEncode(inputStr).Replace("'","&apos;");
        }
    }
}
