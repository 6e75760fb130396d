/*
 * Declares the enumerations, event delegates and interfaces that the cloud services, their
 * authenticators and their storage collections are typed against. HttpRequestMethods,
 * SupportedItemActions and ItemState are bit flags, so their values combine with | and are tested
 * with &. The delegates that pass a bool by ref or out let a handler report back to whoever raises
 * the event, either to cancel a step or to mark it as handled. The interfaces hold no code of
 * their own.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using BRIRENEX.Cloud.Authentication;

namespace BRIRENEX.Cloud.Base
{
    #region Enumerations

    /// <summary>
    /// The OAuth authenticator sets OAuth on itself in its constructor.
    /// </summary>
    public enum AuthenticationType
    {
        Basic,
        OAuth
    }

    /// <summary>
    /// When the service needs a signed-in user: on demand, or before every request.
    /// </summary>
    public enum AuthenticationRequired
    {
        OnDemand,
        Always
    }

    /// <summary>
    /// Each method is its own power of two, so a set of methods fits in one value, and None (0) is
    /// the empty set. For example, Get | Post is 1 + 2 = 3.
    /// </summary>
    [Flags]
    public enum HttpRequestMethods
    {
        None = 0,
        Get = 1,
        Post = 2,
        Put = 4,
        Delete = 8,
        Copy = 16,
        Update = 32,
        PropFind = 64,
        PropPatch = 128,
        MkCol = 256,
        Report = 512
    }

    public enum HttpWorkType
    {
        Sending,
        Receiving
    }

    public enum ObjectConnectionAcceptType
    {
        None,
        All
    }

    public enum ItemType
    {
        File,
        Folder
    }

    /// <summary>
    /// These are single bits, like the HTTP methods. For example, AddFile | RemoveFolder is 1 + 16
    /// = 17.
    /// </summary>
    [Flags]
    public enum SupportedItemActions
    {
        None = 0,
        AddFile = 1,
        RemoveFile = 2,
        UpdateFile = 4,
        AddFolder = 8,
        RemoveFolder = 16,
        UpdateFolder = 32
    }

    public enum ShareVisibility
    {
        Public,
        Private
    }

    public enum ComponentType
    {
        File,
        Folder
    }

    /// <summary>
    /// Synchronization state of an item: changed in the client (to be posted) or on the server.
    /// </summary>
    [Flags]
    public enum ItemState
    {
        /// <summary>
        /// None (0) means there is no pending change. An item updated in the client and deleted on
        /// the server holds 64 | 8 = 72, and both bits stay readable.
        /// </summary>
        None = 0,
        New = 1,
        Deleted = 2,
        DeletedInClient = 4,
        DeletedInServer = 8,
        InsertedInClient = 16,
        InsertedInServer = 32,
        UpdatedInClient = 64,
        UpdatedInServer = 128
    }

    /// <summary>
    /// How a paged list counts its pages: not known until the last page, or given by the service.
    /// </summary>
    public enum CursorPageCountType
    {
        Unknown,
        Known
    }

    /// <summary>
    /// Whether a page that is read replaces the loaded items or is added to them.
    /// </summary>
    public enum CursorLoadType
    {
        Replace,
        Append
    }

    /// <summary>
    /// UnableToValidate is kept apart from InvalidTokensOrExpired, so a check that reached no
    /// verdict is distinct from tokens known to be bad.
    /// </summary>
    public enum TokensValidation
    {
        TokensAreValid,
        InvalidTokensOrExpired,
        UnableToValidate
    }

    #endregion

    #region Delegates

    public delegate void SimpleEvent(object sender);

    /// <summary>
    /// cancel is passed by ref, so a handler that sets it changes the raiser's variable.
    /// </summary>
    public delegate void DefaultEvent(object sender, ref bool cancel);

    /// <summary>
    /// handled is passed by ref, so a handler can tell the raiser the error was dealt with.
    /// </summary>
    public delegate void OnError(object sender, CloudResponse response, Stream content, ref bool handled);

    /// <summary>
    /// The counts are long, so bodies beyond 2 GB can still be reported.
    /// </summary>
    public delegate void OnWork(object sender, HttpWorkType workType, HttpRequestContext requestContext, long workCount, long contentLength);

    public delegate void OnBeforeRequest(object sender, HttpRequestContext requestContext, ref bool cancel);

    public delegate void OnAfterRequest(object sender, HttpRequestContext requestContext);

    /// <summary>
    /// The response body is written into responseStream, while the CloudResponse describes the
    /// outcome.
    /// </summary>
    public delegate CloudResponse HttpDoRequest(string method, string url, Stream requestStream, Stream responseStream, HttpRequestInfo requestInfo);

    public delegate void AsyncRequest(CloudResponse response);

    public delegate void CloudAuthenticationEvent(object sender);

    /// <summary>
    /// Because handled is out, every handler must assign it before it returns.
    /// </summary>
    public delegate void CloudAuthenticationEventHandler(object sender, out bool handled);

    public delegate void CloudAuthenticationRequestEvent(object sender, out bool handled, string method, string url, Stream source, Stream responseContent, HttpRequestInfo requestInfo);

    #endregion

    #region Interfaces

    public interface IConnectableObjects : IDisposable
    {
        ObjectConnectionAcceptType ConnectionAcceptType { get; set; }
        void AddObject(object anObject);
        void RemoveObject(object anObject);
        List<object> GetConnectedObjects();
    }

    /// <summary>
    /// OAuth.CheckForAuthentication returns the result of DoLogin once an access token is present.
    /// </summary>
    public interface IAuthorizable
    {
        bool DoLogin();
        bool DoLogout();
    }

    public interface ICloudBase
    {
        AuthenticationBase Authenticator { get; set; }
        string Username { get; set; }
        string Password { get; set; }
        string Domain { get; set; }
        IContainer Container { get; }
    }

    /// <summary>
    /// RequestAuthentication gets url and requestStream by ref so it can replace them. The OAuth
    /// authenticator uses this to append query parameters to the url.
    /// </summary>
    public interface IAuthenticator
    {
        string Username { get; set; }
        string Password { get; set; }
        bool AsyncAuthentication { get; }
        bool CheckForAuthentication();
        bool Logon();
        bool Logout();
        void Cleanup();
        void RequestAuthentication(string method, ref string url, ref Stream requestStream, Stream responseContent, HttpRequestInfo requestInfo);
    }

    /// <summary>
    /// An object that knows the object holding it (collection, folder or service).
    /// </summary>
    public interface ICloudComponent
    {
        /// <summary>
        /// Parent links form a chain. BoxCollectionBase walks it by casting each parent to
        /// ICloudComponent until it meets a BoxDrive or null.
        /// </summary>
        object Parent { get; set; }
    }

    public interface ICloudInitSupport
    {
        void Init();
    }

    public interface ICloudLoadInfo
    {
        bool LoadedFromServer { get; set; }
    }

    /// <summary>
    /// A list read from the service page by page.
    /// </summary>
    public interface ICursorSupport
    {
        int PageSize { get; set; }
        CursorPageCountType CursorPageCountType { get; set; }
        CursorLoadType CursorLoadType { get; set; }
        Dictionary<string, object> CursorObjects { get; set; }
        int CurrentPage { get; set; }
        bool More();
        bool Next();
        bool Prior();
        bool HaveNext();
        bool HavePrior();
    }

    /// <summary>
    /// Has no members, so it only marks a type.
    /// </summary>
    public interface ISynchronizable
    {
    }

    public interface ISynchronizableItem
    {
        void Post();
    }

    #endregion
}
