/*
 * Dropbox token response with access token, refresh token and expires_in. Unlike the Box
 * OAuthToken's int?, expires_in is kept here as a string.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.Dropbox
{
    [Serializable, DataContract]
    public sealed class OAuthToken
    {
        [DataMember(Name = "expires_in")]
        public string ExpiresIn { get; set; }
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }
        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }
    }
}
