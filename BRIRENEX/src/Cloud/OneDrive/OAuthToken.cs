/*
 * Holds the fields of a Live token answer, which OneDrive.StoreTokens copies into the OAuth
 * values.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.OneDrive
{
    /// <summary>
    /// Microsoft account (Live) token response.
    /// </summary>
    [Serializable, DataContract]
    public sealed class OAuthToken
    {
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }
        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }
        /// <summary>
        /// A string here, so StoreTokens stores it unchanged.
        /// </summary>
        [DataMember(Name = "expires_in")]
        public string ExpiresIn { get; set; }
        /// <summary>
        /// Also stored by StoreTokens, under "authentication_token".
        /// </summary>
        [DataMember(Name = "authentication_token")]
        public string AuthenticationToken { get; set; }
    }
}
