/*
 * String extension helpers: an explicit null-or-empty test and a JSON cleanup built on the
 * UtilityRegExp patterns.
 */
using System;




using System.Text.RegularExpressions;



namespace BRIRENEX.Cloud.Base

{
    public static class Extentions

    {

        public static bool IsEmptyOrNull(this string str)

        {

            if(str == null || str == string.Empty)



                return true;



            return false;

        }



        /// <summary>
        /// Returns null, not an empty string, for null or empty input. Otherwise it deletes
        /// JsonNullRegEx matches and turns JsonNullArrayRegEx matches into "[]". It then turns
        /// every ",}" into "}", so {"a":1,} becomes {"a":1}.
        /// </summary>
        public static string RemoveJsonNulls(this string str)

        {



            if (!str.IsEmptyOrNull())

            {

                Regex jsonNulls = new Regex(UtilityRegExp.JsonNullRegEx);

                string cleanString = jsonNulls.Replace(str, string.Empty);



                Regex jsonNullsArray = new Regex(UtilityRegExp.JsonNullArrayRegEx);

                cleanString = jsonNullsArray.Replace(cleanString, "[]");



                return cleanString.Replace(",}", "}");

            }



            return null;



        }



    }

}
