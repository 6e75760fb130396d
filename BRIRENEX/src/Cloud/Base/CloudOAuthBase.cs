/*
 * Base for OAuth-authenticated cloud components. It sets the authentication mode to OAuth, always
 * required, sends form-encoded request bodies and exposes the authenticator typed as OAuth.
 * TestTokens checks the stored tokens by opening a fresh instance of the same concrete type that
 * carries copies of the encryption key and tokens, so this instance's own connection state is not
 * touched.
 */
namespace BRIRENEX.Cloud.Base
{
    using System;
    using System.ComponentModel;
    using System.Drawing.Design;
    using System.Net;
    using BRIRENEX.Cloud.Authentication;


    [DesignTimeVisible(false)]
    public abstract class CloudOAuthBase : CloudBase
    {
        public virtual TokensValidation TestTokens()
        {
            try
            {
                // The concrete type needs a public parameterless constructor; if it has none, the
                // exception lands in the catch and the result is UnableToValidate.
                CloudOAuthBase newCloud = (CloudOAuthBase)Activator.CreateInstance(GetType());
                newCloud.Authenticator.EncryptionKey = Authenticator.EncryptionKey;
                newCloud.Authenticator.SetTokens(Authenticator.GetTokens());
                newCloud.Open();
                return TokensValidation.TokensAreValid;
            }
            catch (Exception ex)
            {
                // Only an HTTP 401 response counts as invalid or expired tokens; any other
                // failure, including network errors and other status codes, means validity could
                // not be decided.
                if (ex is WebException)
                {
                    var response = ((WebException)ex).Response as HttpWebResponse;
                    if (response != null && response.StatusCode == HttpStatusCode.Unauthorized)
                        return TokensValidation.InvalidTokensOrExpired;
                }
                return TokensValidation.UnableToValidate;
            }
        }

        protected CloudOAuthBase()
        {
            base.Authenticator = null;
            _authenticationType = AuthenticationType.OAuth;
            _authenticationRequired = AuthenticationRequired.Always;
            RequestInfo.ContentType = @"application/x-www-form-urlencoded";
        }

        /// <summary>
        /// These credential properties are hidden from the property grid and from designer
        /// serialization.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden),Browsable(false)]
        string Username { get; set; }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        string Domain { get; set; }
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        string Password { get; set; }

        protected override bool CantOpen
        {
            get { return base.CantOpen && Authenticator.Opening; }
        }

        protected override bool InternalRefreshAccess()
        {
            try
            {
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public bool RefreshAccess()
        {
            return InternalRefreshAccess();
        }

        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public new OAuth Authenticator
        {
            get { return (OAuth)base.Authenticator; }
        }
    }


}
