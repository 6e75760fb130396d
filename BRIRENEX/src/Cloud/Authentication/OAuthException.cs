using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Authentication
{
    /// <summary>
    /// An OAuth sign-in or token request that failed.
    /// </summary>
    public class OAuthException : ExceptionBase
    {
        public OAuthException(string message) : base(message)
        {
        }
    }
}
