/*
 * Provides an abstract authenticator component that the cloud layer drives through IAuthenticator,
 * plus a subclass for the Basic scheme. The explicit interface members forward to protected
 * virtual Do* methods. RequestAuthentication first raises the AuthenticationRequest event and runs
 * DoRequestAuthentication only when the handlers do not report true through their out value. Login
 * and logout toggle the shared _signedIn flag that SignedIn exposes. BasicAuthentication adds an
 * Authorization header built from Username and Password to each request, after the base step has
 * made sure HttpRequestInfo is not null.
 */
using System.ComponentModel;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml.Serialization;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Authentication
{
    /// <summary>
    /// Hidden from designer toolboxes; subclasses must supply AuthorizationText and
    /// CheckForAuthentication.
    /// </summary>
    [DesignTimeVisible(false)]
    public abstract class AuthenticationBase : Component, IAuthenticator
    {
        #region Members

        protected bool _loaded;
        /// <summary>
        /// Backs AsyncAuthentication; nothing in this file assigns it, so it stays false unless a
        /// subclass sets it.
        /// </summary>
        protected bool _asyncAuthentication;
        /// <summary>
        /// Set by DoLogin, cleared by DoLogout, and read through SignedIn.
        /// </summary>
        protected bool _signedIn;
        protected AuthenticationType _authenticationType;
        protected bool _usingTokens;

        #endregion

        /// <summary>
        /// BasicAuthentication writes this value into the Authorization header of each request.
        /// </summary>
        public abstract string AuthorizationText { get; }

        #region Implementation

        protected abstract bool CheckForAuthentication();
        public virtual bool Opening => false;

        /// <summary>
        /// Defaults to three; the setter accepts any value without a range check.
        /// </summary>
        private int _maxRetries = 3;
        #endregion

        /// <summary>
        /// Stores the parent as given, with no null check.
        /// </summary>
        protected AuthenticationBase(CloudBase parent)
        {
            this.Parent = parent;
        }

        #region Properties

        public CloudBase Parent { get; set; }

        public virtual bool Loaded
        {
            get => _loaded;
            set
            {
                _loaded = value;
            }
        }

        protected bool RequiredAuthentication { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public virtual bool SignedIn => _signedIn;

        protected string Username { get; set; }
        protected string Password { get; set; }
        public AuthenticationType AuthenticationType => _authenticationType;

        public int MaxRetries
        {
            get => _maxRetries;
            set => _maxRetries = value;
        }

        #endregion

        #region IAuthenticator Members

        /// <summary>
        /// Explicit implementation that lets code holding only an IAuthenticator read and write the
        /// protected credentials.
        /// </summary>
        string IAuthenticator.Username
        {
            get => this.Username;
            set => this.Username = value;
        }

        string IAuthenticator.Password
        {
            get => this.Password;
            set => this.Password = value;
        }

        /// <summary>
        /// A handler can take over by setting its out value to true, which skips
        /// DoRequestAuthentication. With no handler attached, the value stays false and the default
        /// path runs.
        /// </summary>
        void IAuthenticator.RequestAuthentication(string method, 
                                                  ref string url, 
                                                  ref Stream requestStream, 
                                                  Stream responseContent, 
                                                  HttpRequestInfo requestInfo)
        {
            if (!this.ExecuteAuthenticationRequestAuthenticationHandlerEvent(this.AuthenticationRequest,
                                                                             method,
                                                                             url,
                                                                             requestStream,
                                                                             responseContent,
                                                                             requestInfo))
                this.DoRequestAuthentication(method, 
                                             ref url,
                                             ref requestStream, 
                                             responseContent, 
                                             ref requestInfo);
        }

        /// <summary>
        /// Does nothing; the protected Cleanup below runs only from the base DoLogout.
        /// </summary>
        void IAuthenticator.Cleanup()
        {
        }

        protected virtual void Cleanup()
        {
            return;
        }

        protected virtual bool AsyncAuthentication => _asyncAuthentication;

        bool IAuthenticator.AsyncAuthentication => this.AsyncAuthentication;

        bool IAuthenticator.Logon()
        {
            return this.DoLogin();
        }

        bool IAuthenticator.Logout()
        {
            return this.DoLogout();
        }

        // Events

        public event CloudAuthenticationEventHandler BeforeLogin;

        /// <summary>
        /// Returns false when nothing is subscribed. With several handlers, each writes the same
        /// out variable, so the last handler invoked decides the result.
        /// </summary>
        public bool OnBeforeLogin()
        {
            return ExecuteAuthenticationEventHandler(this.BeforeLogin);
        }

        public bool OnBeforeLogout()
        {
            return ExecuteAuthenticationEventHandler(this.BeforeLogout);
        }

        public event CloudAuthenticationEvent AfterLogin;

        public void OnAfterLogin()
        {
            this.AfterLogin?.Invoke(this);
        }

        public event CloudAuthenticationRequestEvent AuthenticationRequest;
        public event CloudAuthenticationEventHandler BeforeLogout;
        public event CloudAuthenticationEvent AfterLogout;

        public void OnAfterLogout()
        {
            this.AfterLogout?.Invoke(this);
        }

        bool IAuthenticator.CheckForAuthentication()
        {
            return this.CheckForAuthentication();
        }

        /// <summary>
        /// The out value starts false, so a missing delegate means "not handled" or "not
        /// cancelled".
        /// </summary>
        protected bool ExecuteAuthenticationEventHandler(CloudAuthenticationEventHandler anEvent)
        {
            bool aValue = false;

            anEvent?.Invoke(this, out aValue);

            return aValue;
        }

         /// <summary>
         /// Shares the out-value rule of ExecuteAuthenticationEventHandler, and passes the request
         /// details through to the handlers unchanged.
         /// </summary>
         protected bool ExecuteAuthenticationRequestAuthenticationHandlerEvent(CloudAuthenticationRequestEvent anAuthenticationRequestEvent, 
                                                                               string                           method, 
                                                                               string                           url, 
                                                                               Stream                           source, 
                                                                               Stream                           responseContent, 
                                                                               HttpRequestInfo                  requestInfo)
        {
            bool aValue = false;

            anAuthenticationRequestEvent?.Invoke(this, 
                                                 out aValue, 
                                                 method, 
                                                 url, 
                                                 source, 
                                                 responseContent, 
                                                 requestInfo);

            return aValue;
        }

        protected void ExecuteAuthenticationEvent(CloudAuthenticationEvent anEvent)
        {
            anEvent?.Invoke(this);
        }

        /// <summary>
        /// The base implementation does no network work and always reports success.
        /// </summary>
        protected virtual bool DoLogin()
        {
            _signedIn = true;
            return true;
        }

        /// <summary>
        /// Clears the flag before Cleanup runs, so SignedIn is already false during cleanup.
        /// </summary>
        protected virtual bool DoLogout()
        {
            _signedIn = false;

            this.Cleanup();

            return true;
        }

        public virtual void Logout()
        {
            this.DoLogout();
        }

        /// <summary>
        /// Because the parameter is by ref, overrides that call this first can rely on a non-null
        /// HttpRequestInfo afterwards.
        /// </summary>
        protected virtual void DoRequestAuthentication(string          method, 
                                                       ref string      url, 
                                                       ref Stream      source, 
                                                       Stream          responseContent, 
                                                       ref HttpRequestInfo httpRequestInfo)
        {
            if (httpRequestInfo == null)
                httpRequestInfo = new HttpRequestInfo();
        }

        #endregion

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public bool UsingTokens => _usingTokens;

        #region Persistence

        public virtual void LoadSettings()
        {
        }

        #endregion
    }

    public class BasicAuthentication : AuthenticationBase
    {
        #region Constructors

        public BasicAuthentication(CloudBase parent) : base(parent)
        {
        }

        #endregion

        #region Methods

        /// <summary>
        /// Basic credentials need no prior exchange, so authentication is always reported as
        /// available.
        /// </summary>
        protected override bool CheckForAuthentication()
        {
            return true;
        }

        /// <summary>
        /// Rebuilt on every read. For example, Username "u" and Password "p" give the UTF-8 bytes
        /// of "u:p", which are then encoded after "Basic ". A null Username or Password
        /// concatenates as empty, so both null gives ":".
        /// </summary>
        public override string AuthorizationText
        {
            get
            {
                UTF8Encoding             enc = new UTF8Encoding();
                byte[]                   eight;

                // Create a string that denotes the authorization type and username/password.
                eight = enc.GetBytes(this.Username + ":" + this.Password + "");

                return "Basic " + Utility.EncodeBase64(eight);
            }
        }

        protected override bool DoLogin()
        {
            _signedIn = true;

            return _signedIn;
        }

        /// <summary>
        /// Unlike the base version, this override does not call Cleanup.
        /// </summary>
        protected override bool DoLogout()
        {
            _signedIn = false;

            return true;
        }

        protected override void DoRequestAuthentication(string method, ref string uri, ref Stream requestStream,
                                                        Stream responseContent, ref HttpRequestInfo httpRequestInfo)
        {
            // Must run first: it creates httpRequestInfo when it is null, so the Headers access
            // below has an object to work on.
            base.DoRequestAuthentication(method, ref uri, ref requestStream, responseContent, ref httpRequestInfo);

            httpRequestInfo.Headers["Authorization"] = this.AuthorizationText;
        }

        #endregion
    }
}
