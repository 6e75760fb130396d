/*
 * Wraps the errors array of a JSON response as a list of InternalOAuthException entries.
 */
using System;
using System.Collections.Generic;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, System.Runtime.Serialization.DataContract]
    public sealed class OAuthContextInfo
    {
        [System.Runtime.Serialization.DataMember(Name = "errors")]
        public List<InternalOAuthException> Errors { get; set; }
    }

}
