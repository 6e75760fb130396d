/*
 * Holds the fields of a Google OAuth 2 token answer. GoogleDrive reads it both when a code is
 * exchanged and when access is refreshed.
 */
using System;
using System.Runtime.Serialization;

namespace BRIRENEX.Cloud.GoogleDrive
{
    /// <summary>
    /// Google token response.
    /// </summary>
    [Serializable, DataContract]
    public sealed class OAuthToken
    {
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }
        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }
        [DataMember(Name = "token_type")]
        public string TokenType { get; set; }
        [DataMember(Name = "id_token")]
        public string IdToken { get; set; }
        /// <summary>
        /// Kept as an int here; GoogleDrive stores it as text using ToString.
        /// </summary>
        [DataMember(Name = "expires_in")]
        public int ExpiresIn { get; set; }
    }
}
