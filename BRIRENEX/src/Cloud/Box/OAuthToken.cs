/*
 * Deserializes a Box OAuth token response: access and refresh tokens, token type, the
 * restricted_to list and expires_in. ExpiresIn is nullable, so a response without it leaves it
 * null.
 */
using System;
using System.Runtime.Serialization;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    [Serializable, DataContract]
    public class OAuthToken
    {
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }

        [DataMember(Name = "expires_in")]
        public int? ExpiresIn { get; set; }

        [DataMember(Name = "restricted_to")]
        public StringList RestrictedTo { get; set; }

        [DataMember(Name = "token_type")]
        public string TokenType { get; set; }

        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }
    }
}
