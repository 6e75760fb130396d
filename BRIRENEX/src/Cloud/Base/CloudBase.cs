using System;
using System.ComponentModel;
using System.Net;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Collections.Generic;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Reflection;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Common.AntiFreeze;

namespace BRIRENEX.Cloud.Base
{
    [DesignTimeVisible(false)]
    public abstract partial class CloudBase : ConnectableComponent, ISupportInitialize, IAuthorizable, ICloudBase
    {
        #region Variables

        private readonly CookieContainer _cookieContainer = new CookieContainer();
        protected bool _active;
        protected AuthenticationType _authenticationType;
        protected AuthenticationBase _authenticator;
        private String _displayText;
        protected bool _loading;
        protected bool _loadingActive;
        private int _lockCount = 0;
        private System.Threading.Thread _lockThread;
        protected object InternalCountLock = new object();
        protected AuthenticationRequired _authenticationRequired = AuthenticationRequired.OnDemand;
        private bool _preAuthenticate = true;
        private HttpRequestInfo _requestInfo = new HttpRequestInfo();
        private string _userAgent = "BRIRENEX Cloud SuperPack";
        private bool _isNewInstance = true;
        private bool _enableAntiFreeze = true;
        private string _password;
        private string _username;
        private bool _cantOpen;
        private string _url;
        private Dictionary<string, object> _stateParameters = new Dictionary<string, object>();

        #endregion

        #region Constructor

        protected CloudBase()
        {
            InitializeComponent();
        }

        protected CloudBase(IContainer container)
        {
            container.Add(this);
            _authenticationType = AuthenticationType.Basic;
            InitializeComponent();
        }

        #endregion


        /// <summary>
        /// Parameters to set on States of Vcl .net using Attach Cloud
        /// </summary>
        public Dictionary<string, object> StateParameters
        {
            get { return _stateParameters; }
            set { _stateParameters = value; }
        }

        /// <summary>
        /// This is used internaly to set the state of Active to true or false
        /// There are instances there where the Get XXX call will use open/close
        /// nested calls. This will prevent this type of nested open/close.
        /// </summary>
        protected virtual bool CantOpen
        {
            get { return _cantOpen; }
        }
        /// <summary>
        /// Performs the action to ensure the component cant open
        /// </summary>
        protected virtual void BeginOpen()
        {
            _cantOpen = true;
        }
        /// <summary>
        /// Performs the action to ensure the component can open
        /// </summary>
        protected virtual void EndOpen()
        {
            _cantOpen = false;
        }

        #region Properties

        protected bool LoggingOn { get; set; }

        /// <summary>
        /// Returns True if the HTTP component is loading from the DFM
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool Loading
        {
            get { return _loading; }
        }

        protected AuthenticationRequired AuthenticationRequired
        {
            get { return _authenticationRequired; }
            set { _authenticationRequired = value; }
        }

        protected HttpRequestInfo RequestInfo
        {
            get { return _requestInfo; }
            set { _requestInfo = value; }
        }
        protected bool Initialized { get; set; }
        protected bool Synchronizing { get; set; }
        protected bool ForceSynchronize { get; set; }
        protected bool SupportSynchronization { get; set; }
        protected HttpRequestMethods MethodsToCheckForActiveState { get; set; }
        /// <summary>
        /// Returns a list of HTTP methods supported by the REST provider
        /// </summary>
        [ Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        protected HttpRequestMethods SupportedHttpMethods { get; set; }
        /// <summary>
        /// Restricts execution of methods based on parameter
        /// </summary>
        protected virtual bool RestrictMethodExecution { get; set; }
        protected bool PreAuthenticate
        {
            get { return _preAuthenticate; }
            set { _preAuthenticate = value; }
        }

        public bool IsNewInstance
        {
            get { return _isNewInstance; }
            set { _isNewInstance = value; }
        }


        protected AuthenticationBase Authenticator
        {
            get { return _authenticator; }
            set { _authenticator = value; }
        }

        protected int LockCount
        {
            get
            {
                lock (InternalCountLock)
                {
                    return _lockCount;
                }
            }
            set
            {
                lock (InternalCountLock)
                {
                    _lockCount = value;
                }
            }
        }

        private static string AssemblyCopyright
        {
            get
            {
                object[] attributes = Assembly.GetExecutingAssembly().GetCustomAttributes(typeof(AssemblyCopyrightAttribute), true);


                if (attributes.Length == 0)
                    return "(c) BRIRENEX Software";

                return ((AssemblyCopyrightAttribute)attributes[0]).Copyright;
            }
        }

        #endregion Properties



        #region Static Properties

        public static string Author
        {
            get { return AssemblyCopyright + " Corporation, Cloudpack.net Extensions,Commercial Edition"; }
        }
        /// <summary>
        /// Version of the executing assembly
        /// </summary>
        public static string Version
        {
            get { return "Version " + Assembly.GetExecutingAssembly().GetName().Version; }
        }

        #endregion

        #region Services

        bool IAuthorizable.DoLogin()
        {
            try
            {
                LoggingOn = true;
                return DoLogin();
            }
            finally
            {
                LoggingOn = false;
            }
        }

        bool IAuthorizable.DoLogout()
        {
            return DoLogout();
        }

        AuthenticationBase ICloudBase.Authenticator
        {
            get { return Authenticator; }
            set { Authenticator = value; }
        }

        /// <summary>
        /// User Agent Values that will be sent to server
        /// </summary>
        public string UserAgent
        {
            get { return _userAgent; }
            set { _userAgent = value; }
        }

        public IAntiFreezeBase AntiFreeze { get; set; }

        /// <summary>
        /// CookieContainer is the store for all cookies
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public CookieContainer CookieContainer
        {
            get { return _cookieContainer; }
        }

        [Category("Information")]
        public virtual string DisplayText
        {
            get { return _displayText ?? GetType().Name; }
            set { _displayText = value; }
        }

        /// <summary>
        /// The component is active and connected if Active = true;
        /// </summary>
        public bool Active
        {
            get { return _active; }
            set
            {
                if (_loading)
                {
                    _loadingActive = value;
                }
                else if (value != _active)
                {
                    if (value)
                    {
                        Open();
                    }
                    else
                    {
                        Close();
                    }
                }
            }
        }

        [Category("General")]
        public bool IgnoreCertificateError
        {
            get { return _ignoreCertificateError; }
            set { _ignoreCertificateError = value; }
        }

        private bool _ignoreCertificateError = false;

        /// <summary>
        /// Authentication type to use for authentication process
        /// </summary>
        [Category("Authentication")]
        public virtual AuthenticationType AuthenticationType
        {
            get { return _authenticationType; }
        }


        string ICloudBase.Username
        {
            get { return Username; }
            set { Username = value; }
        }

        protected virtual string Username
        {
            get { return _username; }
            set
            {
                _username = value;
                SetUsernamePassword();
            }
        }

        string ICloudBase.Password
        {
            get { return Password; }
            set { Password = value; }
        }

        protected virtual string Password
        {
            get { return _password; }
            set
            {
                _password = value;
                SetUsernamePassword();
            }
        }

        protected virtual string Domain { get; set; }

        string ICloudBase.Domain
        {
            get { return Domain; }
            set { Domain = value; }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public AuthenticationInfo Accounts { get; set; }

        #endregion Services

        #region Implementation

        #region COPY/COPY/UPDATE

        /// <summary>
        /// Performs the REST COPY method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to COPY method</param>
        /// <param name="responseStream">Stream to recieve for response of COPY method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information</param>
        /// 
        public virtual CloudResponse Copy(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Copy, true);
            return DoRequest("COPY", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// Performs the REST COPY method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to COPY method</param>
        /// <param name="responseStream">Stream to recieve for response of COPY method</param>
        public virtual CloudResponse Copy(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Copy(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// Performs the REST COPY method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to COPY method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information</param>
        /// <returns>string</returns>
        public virtual String Copy(string serverPath, string request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Copy(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// Performs the REST COPY method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to COPY method</param>
        /// <returns>string</returns>
        public virtual String Copy(string serverPath, string request)
        {
            return Copy(serverPath, request, null);
        }

        /// <summary>
        /// Performs the REST PATCH method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to PATCH method</param>
        /// <param name="responseStream">Stream to recieve for response of PATCH method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information</param>
        public virtual CloudResponse Patch(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.PropPatch, true);
            return DoRequest("PATCH", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// Performs the REST PATCH method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to PATCH method</param>
        /// <param name="responseStream">Stream to recieve for response of PATCH method</param>
        public virtual CloudResponse Patch(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Patch(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// Performs the REST PATCH method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to PATCH method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information</param>
        /// <returns>string</returns>
        public virtual String Patch(string serverPath, string request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Patch(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// Performs the REST PATCH method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to PATCH method</param>
        /// <returns>string</returns>
        public virtual String Patch(string serverPath, string request)
        {
            return Patch(serverPath, request, null);
        }

        /// <summary>
        /// Performs the REST MOVE method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to MOVE method</param>
        /// <param name="responseStream">Stream to recieve for response of MOVE method</param>
        /// <param name=    "requestInfo">HttpRequestInfo which gives more information</param>
        public virtual CloudResponse Move(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Copy, true);
            return DoRequest("MOVE", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// Performs the REST MOVE method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to MOVE method</param>
        /// <param name="responseStream">Stream to recieve for response of MOVE method</param>
        public virtual CloudResponse Move(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Move(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// Performs the REST MOVE method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to MOVE method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information</param> 
        /// <returns>string</returns>
        public virtual String Move(string serverPath, string request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Move(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// Performs the REST MOVE method using streams
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">String to send to MOVE method</param>
        /// <returns>string</returns>
        public virtual String Move(string serverPath, string request)
        {
            return Move(serverPath, request, null);
        }

        #endregion

        #region Events

        public event SimpleEvent BeginWork;

        public void OnBeginWork()
        {
            SimpleEvent ev = BeginWork;
            if (ev != null)
                ev(this);

            if (AntiFreeze != null)
                AntiFreeze.BeginWork(this);
        }

        public event SimpleEvent EndWork;

        public void OnEndWork()
        {
            SimpleEvent ev = EndWork;

            if (ev != null)
                ev(this);

            if (AntiFreeze != null)
                AntiFreeze.EndWork(this);
        }

        public event OnError Error;
        public event OnWork WorkingProgress;

        public void OnWorkingProgress(HttpWorkType worktype, HttpRequestContext requestcontext, long workcount, long contentlength)
        {
            OnWork ev = WorkingProgress;
            if (ev != null) ev(this, worktype, requestcontext, workcount, contentlength);
            if (AntiFreeze != null)
                AntiFreeze.WorkingProgress(worktype, requestcontext, workcount, contentlength);
        }

        public event OnBeforeRequest BeforeHttpRequest;

        public bool OnBeforeHttpRequest(HttpRequestContext requestcontext)
        {

            bool Value = false;
            OnBeforeRequest ev = BeforeHttpRequest;

            if (ev != null)
                ev(this, requestcontext, ref Value);

            return Value;
        }

        public event OnAfterRequest AfterHttpRequest;

        public void OnAfterHttpRequest(HttpRequestContext requestcontext)
        {
            OnAfterRequest ev = AfterHttpRequest;
            if (ev != null)
                ev(this, requestcontext);
        }

        public bool OnError(CloudResponse response, Stream content)
        {
            OnError ev = Error;
            bool Value = false;
            if (ev != null)
                ev(this, response, content, ref Value);

            return Value;
        }

        /// <summary>
        /// BeforeOpen occurs just before the component is to open a connection to a server.
        /// </summary>
        public event DefaultEvent BeforeOpen;

        /// <summary>
        /// AfterOpen occurs immediately after the component has connected to a server.
        /// </summary>
        public event DefaultEvent AfterOpen;

        #endregion

        #region Methods

        #region States

        /// <summary>
        /// Checks if component is active
        /// </summary>
        public void RequiredActiveState()
        {
            if (!Active) throw new RequiredActiveStateException();
        }
        /// <summary>
        /// Checks if component is not active
        /// </summary>
        public void RequiredNonActiveState()
        {
            if (Active) throw new RequiredNonActiveStateException();
        }

        #endregion States

        #region Open/Close/Get

        /// <summary>
        /// Opens the connection unless it is open already or a BeforeOpen handler cancels; it is
        /// active when OpenInit (the login check) succeeds.
        /// </summary>
        public virtual void Open()
        {
            if (Active || OnBeforeOpen()) return;
            if (OpenInit())
            {
                _active = true;
                OnAfterOpen();
            }
        }

        /// <summary>
        /// Services that cache server data reload it here; the base holds none.
        /// </summary>
        public virtual void Refresh()
        {
        }

        public virtual void Sync()
        {
        }

        /// <summary>
        /// Performs all actions require to logoff and disconnect from a server
        /// </summary>
        public virtual void Close()
        {
            if (Authenticator != null)
                Authenticator.Logout();
            _active = false;
        }

        #endregion Open/Close

        #region GET

        /// <summary>
        /// Using GET method will retrieve a resource from the service at the specified serverPath
        /// </summary>
        /// <param name="serverPath">Specifies the actual server resource we are using. This can be a stream or string.
        /// To assist you there are many extension methods that handle both strings and streams.</param>
        /// <param name="responseStream">	Holds the response from the server in your format. 
        /// Extension method overload exists that returns a string, but will help to pass in the appropriate return format as a stream instead of a string.</param>
        /// <param name="requestInfo">Holds general information about your query</param>
        /// <returns>Object that derives from CloudResponse</returns>
        public virtual CloudResponse Get(String serverPath, Stream responseStream, HttpRequestInfo requestInfo)
        {
            return DoRequest("GET", serverPath, null, responseStream, requestInfo);
        }

        /// <summary>
        /// Using GET method will retrieve a resource from the service at the specified serverPath
        /// </summary>
        /// <param name="serverPath">Specifies the actual server resource we are using. This can be a stream or string.
        /// To assist you there are many extension methods that handle both strings and streams.</param>
        /// <param name="responseStream">	Holds the response from the server in your format. 
        /// Extension method overload exists that returns a string, but will help to pass in the appropriate return format as a stream instead of a string.</param>
        public virtual CloudResponse Get(String serverPath, Stream responseStream)
        {
            return Get(serverPath, responseStream, null);
        }

        /// <summary>
        /// Using GET method will retrieve a resource from the service at the specified serverPath
        /// </summary>
        /// <param name="serverPath">Specifies the actual server resource we are using. This can be a stream or string.
        /// To assist you there are many extension methods that handle both strings and streams.</param>
        /// <param name=	"requestInfo">Holds general information about your query</param>
        /// <returns>String representation of the GET method</returns>
        public virtual String Get(String serverPath, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Get, true);
            CloudStringStream ResponseStringStream = new CloudStringStream();
            Get(serverPath, ResponseStringStream, requestInfo);
            return ResponseStringStream.StringData;
        }

        /// <summary>
        /// Using GET method will retrieve a resource from the service at the specified serverPath
        /// </summary>
        /// <param name="serverPath">Specifies the actual server resource we are using. This can be a stream or string.
        /// To assist you there are many extension methods that handle both strings and streams.</param>
        /// <returns>String representation of the GET method</returns>
        public virtual String Get(String serverPath)
        {
            HttpRequestInfo requestInfo = null;
            return Get(serverPath, requestInfo);
        }

        /// <summary>
        /// POST method requests that the target resource process requestStream as the content body transfer.
        /// The response from the server is typically a new resource represented as an XML or JSON document, or a node representing the resource.
        /// </summary>
        /// <param name="serverPath">PPath is the location of resource on the server. To create a new resource, this will typically be the containing directory/collection.
        /// </param>
        /// <param name="requestStream">requestStream holds the data you want to send to the server. 
        /// There are extension methods that automatically convert strings and other types to streams.</param>
        /// <param name="responseStream">Server response is returned here. You will most commonly use a memory stream to bring this back into your application.
        /// There are extension methods that work on other stream types and strings.
        /// </param>
        /// <param name="requestInfo">requestInfo which gives more information for the request.</param>
        public virtual CloudResponse Post(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Post, true);
            return DoRequest("POST", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// POST method requests that the target resource process requestStream as the content body transfer.
        /// The response from the server is typically a new resource represented as an XML or JSON document, or a node representing the resource.
        /// </summary>
        /// <param name="serverPath">PPath is the location of resource on the server. To create a new resource, this will typically be the containing directory/collection.
        /// </param>
        /// <param name="requestStream">requestStream holds the data you want to send to the server. 
        /// There are extension methods that automatically convert strings and other types to streams.</param>
        /// <param name="responseStream">Server response is returned here. You will most commonly use a memory stream to bring this back into your application.
        /// There are extension methods that work on other stream types and strings.
        /// </param>
        public virtual CloudResponse Post(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Post(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// POST method requests that the target resource process requestStream as the content body transfer.
        /// The response from the server is typically a new resource represented as an XML or JSON document, or a node representing the resource.
        /// </summary>
        /// <param name="serverPath">PPath is the location of resource on the server. To create a new resource, this will typically be the containing directory/collection.
        /// </param>
        /// <param name="request">
        /// String to send to POST method
        /// </param>
        /// <returns>
        /// string
        /// </returns>
        public virtual String Post(String serverPath, String request)
        {
            return Post(serverPath, request, null);
        }

        /// <summary>
        /// POST method requests that the target resource process requestStream as the content body transfer.
        /// The response from the server is typically a new resource represented as an XML or JSON document, or a node representing the resource.
        /// </summary>
        /// <param name="serverPath">PPath is the location of resource on the server. To create a new resource, this will typically be the containing directory/collection.
        /// </param>
        /// <param name="request">
        /// String to send to POST method
        /// </param>
        /// <param name=	"requestInfo"> Holds general information about your query</param>
        /// <returns>String based response from POST method</returns>
        public virtual String Post(String serverPath, String request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Post(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// PUT method requests that the enclosed entity be stored under the supplied response Stream uri. If the response Stream uri refers to 
        /// an already existing resource, it is modified; if the response Stream uri does not point to an existing resource, 
        /// and that URL is capable of being defined as a new resource by the requesting user agent, the origin server can create the resource with that URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to PUT method</param>
        /// <param name="responseStream">Stream to recieve for response of PUT method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns></returns>
        public virtual CloudResponse Put(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Put, true);
            return DoRequest("PUT", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// PUT method requests that the enclosed entity be stored under the supplied response Stream uri. If the response Stream uri refers to 
        /// an already existing resource, it is modified; if the response Stream uri does not point to an existing resource, 
        /// and that URL is capable of being defined as a new resource by the requesting user agent, the origin server can create the resource with that URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to PUT method</param>
        /// <param name="responseStream">Stream to recieve for response of PUT method</param>
        /// <returns></returns>
        public virtual CloudResponse Put(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Put(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// PUT method requests that the enclosed entity be stored under the supplied response Stream uri. If the response Stream uri refers to 
        /// an already existing resource, it is modified; if the response Stream uri does not point to an existing resource, 
        /// and that URL is capable of being defined as a new resource by the requesting user agent, the origin server can create the resource with that URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to PUT method
        /// </param>
        /// <returns>
        /// string
        /// </returns>
        public virtual String Put(String serverPath, String request)
        {
            return Put(serverPath, request, null);
        }

        /// <summary>
        /// PUT method requests that the enclosed entity be stored under the supplied response Stream uri. If the response Stream uri refers to 
        /// an already existing resource, it is modified; if the response Stream uri does not point to an existing resource, 
        /// and that URL is capable of being defined as a new resource by the requesting user agent, the origin server can create the resource with that URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to PUT method
        /// </param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns>string</returns>
        public virtual String Put(String serverPath, String request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Put(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// 
        ///  Sends data over HTTP, but using different request headers
        ///  than a traditional HTTP POST. Note that not all HTTP servers support this
        ///  method so check with your host to make sure that UPDATE PROPERLY method is supported.
        ///  
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to UPDATE method</param>
        /// <param name="responseStream">Stream in which to recieve response from UPDATE method</param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns></returns>
        public virtual CloudResponse Update(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Update, true);
            return DoRequest("UPDATE", serverPath, requestStream, responseStream, requestInfo);
        }

        /// <summary>
        /// 
        ///  Sends data over HTTP, but using different request headers
        ///  than a traditional HTTP POST. Note that not all HTTP servers support this
        ///  method so check with your host to make sure that UPDATE PROPERLY method is supported.
        ///  
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to UPDATE method</param>
        /// <param name="responseStream">Stream in which to recieve response from UPDATE method</param>
        public virtual CloudResponse Update(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Update(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// 	
        ///  Sends data over HTTP, but using different request headers
        ///  than a traditional HTTP POST. Note that not all HTTP servers support this
        ///  method so check with your host to make sure that UPDATE PROPERLY method is supported.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to UPDATE method
        /// </param>
        /// <returns>string</returns>
        public virtual String Update(String serverPath, String request)
        {
            return Update(serverPath, request, null);
        }

        /// <summary>
        /// 	
        ///  Sends data over HTTP, but using different request headers
        ///  than a traditional HTTP POST. Note that not all HTTP servers support this
        ///  method so check with your host to make sure that UPDATE PROPERLY method is supported.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to UPDATE method
        /// </param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns>string</returns>
        public virtual String Update(String serverPath, String request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Update(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        /// <summary>
        /// 
        /// DELETE method requests that the origin server remove the association between 
        /// the target resource and its current functionality. 
        /// In effect, this method is similar to the rm command in UNIX: 
        /// it expresses a deletion operation on the URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to DELETE method</param>
        /// <param name="responseStream">Stream in which to recieve response from DELETE method</param>
        /// <returns></returns>
        public virtual CloudResponse Delete(String serverPath, Stream requestStream, Stream responseStream)
        {
            return Delete(serverPath, requestStream, responseStream, null);
        }

        /// <summary>
        /// 
        /// DELETE method requests that the origin server remove the association between 
        /// the target resource and its current functionality. 
        /// In effect, this method is similar to the rm command in UNIX: 
        /// it expresses a deletion operation on the URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="requestStream">Stream to send to DELETE method</param>
        /// <param name="responseStream">Stream in which to recieve response from DELETE </param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns></returns>
        public virtual CloudResponse Delete(String serverPath, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            CheckCanExecute(HttpRequestMethods.Delete, true);
            return DoRequest("DELETE", serverPath, requestStream, responseStream, requestInfo);
        }

        public virtual String Delete(String serverPath, HttpRequestInfo requestInfo)
        {
            return Delete(serverPath, (String)null, requestInfo);
        }

        /// <summary>
        /// 
        /// DELETE method requests that the origin server remove the association between 
        /// the target resource and its current functionality. 
        /// In effect, this method is similar to the rm command in UNIX: 
        /// it expresses a deletion operation on the URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to DELETE method
        /// </param>
        /// <returns>
        /// string
        /// </returns>
        public virtual String Delete(String serverPath, String request)
        {
            return Delete(serverPath, request, null);
        }

        /// <summary>
        /// 
        /// DELETE method requests that the origin server remove the association between 
        /// the target resource and its current functionality. 
        /// In effect, this method is similar to the rm command in UNIX: 
        /// it expresses a deletion operation on the URL.
        /// </summary>
        /// <param name="serverPath">Address to perform the method on</param>
        /// <param name="request">
        /// String to send to DELETE method
        /// </param>
        /// <param name="requestInfo">HttpRequestInfo which gives more information for the request</param>
        /// <returns>string</returns>
        public virtual String Delete(String serverPath, String request, HttpRequestInfo requestInfo)
        {
            CloudStringStream requestStream = new CloudStringStream();
            CloudStringStream responseStream = new CloudStringStream();
            requestStream.StringData = request;
            Delete(serverPath, requestStream, responseStream, requestInfo);
            return responseStream.StringData;
        }

        #endregion GET

        #endregion Methods

        #region Interfaces

        #region ISupportInitialize Members

        void ISupportInitialize.BeginInit()
        {
            _loading = true;
        }

        void ISupportInitialize.EndInit()
        {
            _loading = false;
            Authenticator.LoadSettings();
            if (_loadingActive) Active = true;
        }

        #endregion ISupportInitialize Members

        #endregion Interfaces


        public string GetRedirectUrl(string url)
        {
            CloudStringStream requestStream = new CloudStringStream();
            HttpRequestInfo requestInfo = new HttpRequestInfo();
            requestInfo.AllowAutoRedirect = false;
            CloudResponse resp = Get(url, requestStream, requestInfo);
            return resp.RedirectLocation;
        }

        /// <summary>
        /// Converts a PascalCase member name into a lower case name with underscores between the words
        /// </summary>
        internal static string FixDataMemberFieldName(string value)
        {
            StringBuilder builder = new StringBuilder();
            int position = 0;
            foreach (char character in value)
            {
                position++;
                if (character >= 'A' && character <= 'Z')
                {
                    if (position > 1)
                        builder.Append("_");
                    builder.Append((char)(character + 32));
                }
                else
                {
                    builder.Append(character);
                }
            }
            return builder.ToString();
        }

        #endregion

        #region Events


        #region Before/After Open

        protected bool OnBeforeOpen()
        {
            if (BeforeOpen != null)
            {
                Boolean cancel = false;
                BeforeOpen(this, ref cancel);
                return cancel;
            }
            return false;
        }

        protected bool OnAfterOpen()
        {
            LoggingOn = false;

            if (AfterOpen != null)
            {
                Boolean cancel = false;
                AfterOpen(this, ref cancel);
                return cancel;
            }
            return false;
        }


        #endregion Before/After Open

        #endregion

        #region Methods

        #region Helpers

        protected virtual void SetUsernamePassword()
        {
            if (Authenticator == null) return;
            ((IAuthenticator)Authenticator).Username = Username;
            ((IAuthenticator)Authenticator).Password = Password;
        }

        /// <summary>
        /// Reset the component back to default.
        /// </summary>
        protected virtual void Reset()
        {
        }

        /// <summary>
        /// Checks if the selected method is supported by the Cloud component
        /// </summary>
        /// <param name="method">Specifies the type of method that will be used</param>
        /// <param name="generateError">If true then an error will be generated if the method is not allowed</param>
        /// <returns></returns>
        protected virtual bool CheckCanExecute(HttpRequestMethods method, bool generateError)
        {
            return false;
        }

        protected virtual bool CheckForLogin()
        {
            return (LoggingOn || AuthenticationRequired != AuthenticationRequired.Always || ((IAuthenticator)Authenticator).CheckForAuthentication());
        }


        /// <summary>
        /// Checks whether a login is required before opening
        /// </summary>
        protected virtual bool OpenInit()
        {
            return CheckForLogin();
        }

        #endregion Helpers

        #endregion

        #region Static Methods

        /// <summary>
        /// Splits the HTTP status response
        /// Example 1.1 404 Not Found
        /// </summary>
        /// <returns></returns>
        public static CloudStatus SeparateStatus(string statusString)
        {
            if (String.IsNullOrEmpty(statusString))
                return null;

            CloudStatus value = new CloudStatus();

            String[] statusStrings = new String[2];
            statusStrings[0] = statusString.Substring(0, statusString.IndexOf(' '));
            statusStrings[1] = statusString.Substring(statusString.IndexOf(' ') + 1,
                statusString.Length - statusString.IndexOf(' ') - 1);

            String[] versionStrings = statusStrings[0].Split('/');
            value.Protocol = versionStrings[0];

            if (versionStrings.Length >= 1)
                value.Protocol = versionStrings[0];
            if (versionStrings.Length > 1)
                value.ProtocolVersion = versionStrings[1];

            if (statusStrings.Length > 1)
            {
                value.StatusCode =
                   (HttpStatusCode)Convert.ToInt16(statusStrings[1].Substring(0,
                   statusStrings[1].IndexOf(" ", StringComparison.Ordinal) == -1 ? statusStrings[1].Length : statusStrings[1].IndexOf(" ", StringComparison.Ordinal)));
                value.StatusString = statusStrings[1].IndexOf(" ", StringComparison.Ordinal) == -1 ? "" : statusStrings[1].Substring(statusStrings[1].IndexOf(" ", StringComparison.Ordinal) + 1);
            }
            return value;
        }

        public static String ExtractDomain(string url)
        {
            if (url.IndexOf("://") != -1)
                url = url.Substring(url.IndexOf("://") + 3, url.Length - (url.IndexOf("://") + 3));
            if (url.IndexOf('/') != -1)
                url = url.Substring(0, url.IndexOf('/')); return url;
        }

        public static String AbsoluteUrl(string url)
        {
            return RemoveLastSlash((!string.IsNullOrEmpty(url) && url.IndexOf('?') > -1)
                                      ? url.Substring(0, url.IndexOf('?'))
                                      : (!string.IsNullOrEmpty(url) && url.IndexOf('#') > -1)
                                            ? url.Substring(0, url.IndexOf('#'))
                                            : url);
        }

        public static string RemoveLastSlash(string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;

            int len = value.Length - 1;

            for (; len >= 0; len--)
            {
                if (value[len] != '/')
                    break;
            }
            return value.Substring(0, len + 1);
        }

        public static string ExpandUri(string url)
        {
            if (url.IndexOf("://") != -1)
                url = url.Substring(url.IndexOf("://") + 3, url.Length - (url.IndexOf("://") + 3));

            return url;
        }

        public static string ExtractProtocol(String url)
        {
            if (url.IndexOf("://") != -1)
                return url.Substring(0, url.IndexOf("://"));

            return "";
        }
        public static string ExpandServerPath(String url)
        {
            if (url.IndexOf("://") != -1)
                url = url.Substring(url.IndexOf("://") + 3, url.Length - (url.IndexOf("://") + 3));
            if (url.IndexOf('/') != -1)
                url = url.Substring(url.IndexOf('/') + 1, url.Length - (url.IndexOf('/') + 1));

            return url;
        }
        public static string ExpandProtcolAndDomain(String url)
        {
            int Index = 0;
            int LastInd = 0;
            for (int i = 0; i < url.Length; i++)
            {
                if (url[i] == '/')
                    Index = Index + 1;

                if (Index == 3)
                    break;

                LastInd = i;
            }
            return url.Substring(0, LastInd + 1);
        }

        public static string MergerPath(String url1, String url2)
        {
            if (String.IsNullOrEmpty(url2))
                return url1;

            if (String.IsNullOrEmpty(url1))
                return url2;

            if (url2.IndexOf("://") != -1)
            {
                return url2;
            }

            for (int i = url1.Length; i > 0; i--)
            {
                if (url1[i - 1] != '/')
                {
                    url1 = url1.Substring(0, i);
                    break;
                }
            }

            if (url2[0] == '/')
            {
                return ExpandProtcolAndDomain(url1) + url2;
            }

            return url1 + "/" + url2;

        }

        #endregion Static Methods

        #region Private Methods

        /// <summary>
        /// Properly dispose off the unmanaged resources
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            Close();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Initializes the cloud component
        /// </summary>
        protected void InitializeComponent()
        {
        }

        /// <summary>
        /// Proceses errors to convert a response into exceptions for the client.
        /// This is the main method for handling client-side error responses from
        /// the Web Server.
        /// </summary>
        protected virtual void ProcessErrors(CloudResponse response, Stream content, Exception originalException)
        {
            throw new CloudWebException(
                "Status Code :" + response.StatusCode + "\r\n" + ((CloudStringStream)content).StringData,
                ((CloudStringStream)content).StringData,
                response.StatusCode);
        }



        /// <summary>
        /// Retrieves a response stream from the response and reads the actual stream
        /// into the given output stream. Handles response content encodings.
        /// </summary>
        protected virtual void GetResponseStream(WebResponse response, Stream output, HttpRequestContext requestContext)
        {
            Stream streamResponse = output;
            if (response.Headers["Content-Encoding"] == "gzip" || response.Headers["Content-Encoding"] == "deflate")
                streamResponse = new MemoryStream();
            using (Stream stream = response.GetResponseStream())
            {
                byte[] buf = new byte[4096];
                int count;
                long total = 0;
                do
                {
                    count = stream.Read(buf, 0, 4096);
                    streamResponse.Write(buf, 0, count);
                    total = total + count;
                    OnWorkingProgress(HttpWorkType.Sending, requestContext, total, response.ContentLength);

                } while (count > 0);
            }

            if (response.Headers["Content-Encoding"] == "gzip" || response.Headers["Content-Encoding"] == "deflate")
            {
                Stream st2 = null;
                try
                {
                    //Decompress
                    streamResponse.Position = 0;
                    if (response.Headers["Content-Encoding"] == "deflate")
                        st2 = new DeflateStream(streamResponse, CompressionMode.Decompress, true);
                    else
                        st2 = new GZipStream(streamResponse, CompressionMode.Decompress, true);
                    st2.Flush();
                    st2.CopyTo(output);
                }
                finally
                {
                    if (st2 != null)
                        st2.Dispose();
                }
            }
        }

        public static String GetFileName(String path)
        {
            if (String.IsNullOrEmpty(path))
                return path;

            for (int i = path.Length - 1; i > -1; i--)
                if (path[i] == '/')
                    return path.Substring(i + 1, path.Length - i - 1);

            return path;
        }

        #endregion

        #region protected Methods
        protected internal void SendRequestStream(Stream requestStream, HttpWebRequest httpWebRequest, HttpRequestContext requestContext)
        {
            if (requestStream == null)
                return;
            requestStream.Position = 0;
            httpWebRequest.ContentLength = requestStream.Length;
            using (Stream stream = httpWebRequest.GetRequestStream())
            {
                byte[] buf = new byte[4096];
                int total = 0;
                int count = 0;
                do
                {
                    count = requestStream.Read(buf, 0, buf.Length);
                    total = total + count;
                    // The last, empty read is not written: Mono sends the buffered body again on a
                    // zero-length write.
                    if (count > 0) stream.Write(buf, 0, count);
                    OnWorkingProgress(HttpWorkType.Sending, requestContext, total, requestStream.Length);
                } while (count > 0);
            }
        }
        protected virtual CloudResponse DoRequest(String method, String url, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            try
            {
                OnBeginWork();

                if (AntiFreeze != null && _enableAntiFreeze)
                {
                    // A request sent from an event handled in DoEvents below runs on the thread
                    // that holds the lock, whose request cannot end until it returns: it does not wait.
                    while (LockCount > 0 && _lockThread != System.Threading.Thread.CurrentThread)
                    {
                        AntiFreeze.DoEvents();
                    }
                    try
                    {
                        LockCount++;
                        _lockThread = System.Threading.Thread.CurrentThread;
                        bool done = false;
                        HttpDoRequest hDoRequest = InternalDoRequest;
                        IAsyncResult rs = hDoRequest.BeginInvoke(method, url, requestStream, responseStream, requestInfo, x =>
                        {
                            done = true;
                        }, null);
                        while (!done)
                        {
                            AntiFreeze.DoEvents();
                        }
                        return hDoRequest.EndInvoke(rs);
                    }
                    finally
                    {
                        LockCount--;
                    }
                }

                return InternalDoRequest(method, url, requestStream, responseStream, requestInfo);
            }
            finally
            {
                OnEndWork();
            }
        }

        protected internal virtual string Url
        {
            get { return _url; }
            set { _url = MergerPath(_url, value); }
        }



        public bool IgnoreCertificates(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None || IgnoreCertificateError;
        }

        protected virtual CloudResponse InternalDoRequest(String method, String url, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo)
        {
            int count = 0;
            string oldUrl = url;

            while (true)
            {
                try
                {
                    url = MergerPath(Url, url);

                    requestInfo = requestInfo ?? new HttpRequestInfo();

                    if (!requestInfo.DontSendAuthorization && Authenticator != null)
                    {
                        if (Authenticator.UsingTokens || !string.IsNullOrEmpty(Username) || !string.IsNullOrEmpty(Password))
                        {
                            ((IAuthenticator)Authenticator).RequestAuthentication(method, ref url, ref requestStream, responseStream, requestInfo);
                        }
                    }

                    HttpWebRequest request = WebRequest.Create(url) as HttpWebRequest;

                    request.AllowAutoRedirect = requestInfo.AllowAutoRedirect;
                    request.ServerCertificateValidationCallback = IgnoreCertificates;
                    request.Credentials = CredentialCache.DefaultCredentials;
                    request.UserAgent = UserAgent;
                    request.CookieContainer = CookieContainer;
                    request.PreAuthenticate = PreAuthenticate;
                    request.Method = method;

                    request.ContentType = RequestInfo.ContentType;
                    request.Headers["Accept-Encoding"] = RequestInfo.AcceptEncoding;

                    if (requestInfo != null)
                    {
                        request.ContentType = !String.IsNullOrEmpty(requestInfo.ContentType)
                                                 ? requestInfo.ContentType
                                                 : (!string.IsNullOrEmpty(RequestInfo.ContentType))
                                                       ? RequestInfo.ContentType
                                                       : request.ContentType;
                        request.Headers["Accept-Encoding"] = (string.IsNullOrEmpty(requestInfo.AcceptEncoding))
                                                                 ? RequestInfo.AcceptEncoding
                                                                 : requestInfo.AcceptEncoding;
                        foreach (string key in requestInfo.Headers.Keys)
                            request.Headers.Set(key, requestInfo.Headers[key]);
                    }

                    SendRequestStream(requestStream, request,
                            new HttpRequestContext
                            {
                                Method = method,
                                RequestInfo = requestInfo,
                                RequestStream = requestStream,
                                Url = url
                            });


                    WebResponse response = request.GetResponse();

                    GetResponseStream(response, responseStream,
                           new HttpRequestContext
                           {
                               Method = method,
                               RequestInfo = requestInfo,
                               RequestStream = requestStream,
                               Url = url
                           });

                    return new CloudResponse((HttpWebResponse)response, responseStream);
                }
                catch (WebException ex)
                {
                    try
                    {
                        _enableAntiFreeze = false;
                        if (count == 0 && ex.Response != null &&
                            ((HttpWebResponse)ex.Response).StatusCode == HttpStatusCode.Unauthorized &&
                            InternalRefreshAccess())
                        {
                            count++;
                            url = oldUrl;
                            _enableAntiFreeze = true;
                            continue;
                        }

                        _enableAntiFreeze = true;
                        var errResponse = (HttpWebResponse)ex.Response;
                        if (errResponse == null)
                            throw;

                        GetResponseStream(errResponse, responseStream,
                            new HttpRequestContext
                            {
                                Method = method,
                                RequestInfo = requestInfo,
                                RequestStream = requestStream,
                                Url = url
                            });

                        CloudResponse response = new CloudResponse(errResponse, responseStream);


                        if (requestInfo == null || !requestInfo.IgnoreErrors)
                        {
                            if (!OnError(response, responseStream))
                                ProcessErrors(response, responseStream, ex);
                        }

                        return response;
                    }
                    catch (OAuthException)
                    {
                        throw;
                    }
                    catch (CloudWebException)
                    {
                        throw;
                    }
                    catch
                    {
                        throw ex;
                    }
                }
            }
        }

        /// <summary>
        /// Performs the request without additional request information.
        /// </summary>
        protected virtual CloudResponse DoRequest(String method, String url, Stream requestStream, Stream responseStream)
        {
            return DoRequest(method, url, requestStream, responseStream, null);
        }

        /// <summary>
        /// Performs automatic login and username-password check before allowing the user to login.
        /// </summary>
        /// <returns>True if login is successful</returns>
        protected virtual bool DoLogin()
        {
            _active = true;
            OpenInit();
            return true;
        }

        /// <summary>
        /// Logs out the user from all authenticating points
        /// </summary>
        /// <returns>True if logout is successful</returns>
        protected virtual bool DoLogout()
        {
            ((IAuthenticator)Authenticator).Cleanup();
            return true;
        }

        /// <summary>
        /// Refresh the current authentication
        /// </summary>
        /// <returns></returns>
        protected virtual bool InternalRefreshAccess()
        {
            return true;
        }

        #endregion Protected Methods

        #region public methods

        public void ResetEvents()
        {
            AfterOpen = null;
            BeforeOpen = null;
            AfterHttpRequest = null;
            BeforeHttpRequest = null;
            BeginWork = null;
            EndWork = null;
            Error = null;
            WorkingProgress = null;
        }

        public override void Dispose()
        {
            base.Dispose();
        }

        #endregion

        IContainer ICloudBase.Container
        {
            get { return Container; }
        }
    }
}
