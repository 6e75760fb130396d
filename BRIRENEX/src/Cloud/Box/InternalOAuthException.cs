/*
 * Data contract for one error entry, holding its message, name and reason; OAuthContextInfo
 * gathers these into a list. It does not derive from Exception, so it cannot be thrown.
 */
using System;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public sealed class InternalOAuthException
    {
        [System.Runtime.Serialization.DataMember(Name = "message")]
        public string Message { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "name")]
        public string Name { get; set; }

        [System.Runtime.Serialization.DataMember(Name = "reason")]
        public string Reason { get; set; }
    }
}
