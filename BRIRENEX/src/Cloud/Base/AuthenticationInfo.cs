/*
 * Holds one set of credentials with its authentication type, plus a dictionary of such sets keyed
 * by string.
 */
namespace BRIRENEX.Cloud.Base
{
    using System.Collections.Generic;

    public class AuthenticationInfo
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public string Domain { get; set; }
        public virtual AuthenticationType AuthenticationType { get; set; }
    }

    public class AuthenticationInfoCollection : Dictionary<string, AuthenticationInfo>
    { }

}
