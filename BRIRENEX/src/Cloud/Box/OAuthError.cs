/*
 * Holds the error body the Box service returns: DataMember names bind each property to its JSON
 * field, and ErrorInfo flattens the per-field errors in ContextInfo into one string.
 */
using System;
using System.Linq;
using System.Text;

namespace BRIRENEX.Cloud.Box
{
    /// <summary>
    /// Error body returned by Box; ErrorType maps the JSON "type" field.
    /// </summary>
    [Serializable, System.Runtime.Serialization.DataContract]
    public sealed class OAuthError
    {
        /// <summary>
        /// Built anew on every read and carries no DataMember attribute, so it is left out of the
        /// serialized contract.
        /// </summary>
        public string ErrorInfo
        {
            get
            {
                StringBuilder sb = new StringBuilder();

                // Each error becomes "name,reason,message" with no separator between errors; this
                // is empty without context info or an Errors list.
                if (ContextInfo != null && ContextInfo.Errors != null)
                {
                    foreach (var context in ContextInfo.Errors)
                    {
                        // String concatenation turns a null part into an empty one; two errors
                        // ("a","b","c") and ("d","e","f") give "a,b,cd,e,f".
                        sb.Append(context.Name + "," + context.Reason + "," + context.Message);
                    }
                }

                return sb.ToString();
            }
        }

        /// <summary>
        /// Like the other members, this stays null when the JSON body lacks the field.
        /// </summary>
        [System.Runtime.Serialization.DataMember(Name = "code")]
        public string Code { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "context_info")]
        public OAuthContextInfo ContextInfo { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "help_url")]
        public string HelpUrl { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "message")]
        public string Message { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "request_id")]
        public string RequestId { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "status")]
        public string Status { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "type")]
        public string ErrorType { get; set; }
    }
}
