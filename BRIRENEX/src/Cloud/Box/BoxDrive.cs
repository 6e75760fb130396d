/*
 * Connects the storage framework to the Box content API. The BoxDrive constructor wires an OAuth 2
 * authenticator whose token step is carried out by StoreTokens, and later calls send JSON requests
 * relative to Url, or multipart uploads to UploadUrl. Opening the drive reads users/me, and its
 * folder list becomes _folders. Each BoxFolder fetches its items through GetList on first access
 * and drops them on Refresh, so the next access reads them again. Item and path methods share
 * Send, which sends a JSON body and parses the metadata returned, and UploadContent, which handles
 * file contents.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.Box
{
    /// <summary>
    /// Sync state of a Box folder ("synced", "not_synced", "partially_synced").
    /// </summary>
    public enum SyncState
    {
        NotSynced,
        Synced,
        PartiallySynced
    }

    public enum UserStatus
    {
        None,
        Active,
        Inactive
    }

    public enum SharedLinkAccess
    {
        None,
        Open,
        Company,
        Collaborators
    }

    /// <summary>
    /// The item is not (yet) in a folder of the service.
    /// </summary>
    public class NotSavedException : ExceptionBase
    {
        public NotSavedException()
            : base("The item has not been saved to a folder")
        {
        }
    }

    /// <summary>
    /// An object of the Box model that knows its parent, up to the BoxDrive.
    /// </summary>
    public interface IBoxComponent : ICloudComponent, ICloudInitSupport
    {
        BoxDrive Box { get; }
    }

    /// <summary>
    /// List of Box model objects; parent links go up to the BoxDrive.
    /// </summary>
    public abstract class BoxCollectionBase<T> : CloudCollectionBase<T>, IBoxComponent where T : class
    {
        /// <summary>
        /// Exposed only through the explicit ICloudComponent implementation, so callers must cast
        /// to that interface to read or set it.
        /// </summary>
        private object _parent;

        object ICloudComponent.Parent
        {
            get { return _parent; }
            set { _parent = value; }
        }

        /// <summary>
        /// Starts at this collection's own parent and returns the first BoxDrive met. A parent that
        /// is neither a BoxDrive nor an ICloudComponent makes the cast throw InvalidCastException,
        /// and a chain ending in null gives null.
        /// </summary>
        BoxDrive IBoxComponent.Box
        {
            get
            {
                for (object p = _parent; p != null; p = ((ICloudComponent)p).Parent)
                    if (p is BoxDrive)
                        return (BoxDrive)p;
                return null;
            }
        }

        /// <summary>
        /// Does nothing, so collections need no setup step.
        /// </summary>
        void ICloudInitSupport.Init()
        {
        }
    }

    /// <summary>
    /// A Box folder given by its id (Referer; "0" is the root); its items are read on first use.
    /// </summary>
    public class BoxFolder : CloudStorageFolderBase
    {
        /// <summary>
        /// Null means not loaded yet, or dropped by Refresh.
        /// </summary>
        private BoxItemCollection _items;

        protected override ICloudStorageItemCollection InternalItems
        {
            // Routes the interface member to the typed Items, so a read through the interface also
            // triggers loading.
            get { return Items; }
        }

        public BoxItemCollection Items
        {
            get
            {
                // The first read calls GetList with this folder's id, so the service is asked once
                // per folder until Refresh clears the cache. CloudBase must be a BoxDrive or the
                // cast throws.
                if (_items == null)
                {
                    var items = ((BoxDrive)CloudBase).GetList(Referer);
                    _items = new BoxItemCollection();
                    _items.AddRange(items);
                    // Links the collection back to this folder.
                    _items.Parent = this;
                }
                return _items;
            }
        }

        public override void Refresh(bool synchronizing)
        {
            // Only drops the cache, and synchronizing is not used. The next Items read fetches the
            // list again.
            _items = null;
        }
    }

    public class BoxFolderCollection : CloudStorageFolderCollection<BoxFolder>
    {
        public BoxFolderCollection(object parent)
            : base(parent)
        {
        }

        /// <summary>
        /// Builds a folder object from the id alone and sends nothing to the service.
        /// </summary>
        public override BoxFolder Add(string referer)
        {
            var folder = new BoxFolder { Referer = referer };
            Add(folder);
            return folder;
        }

        /// <summary>
        /// Box folder lists are read from JSON by GetList, so this XML entry point always throws
        /// NotSupportedException.
        /// </summary>
        internal override void DispatchFolderList(string xmlData)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Each folder only clears its cached items, so nothing is fetched until the items are read
        /// again.
        /// </summary>
        public override void Refresh(bool synchronizing)
        {
            foreach (BoxFolder folder in this)
                folder.Refresh(synchronizing);
        }
    }

    /// <summary>
    /// Box storage (content API 2.0) signed in through OAuth 2. Paths of the string methods are
    /// ids: "/#{fileId}" or "/#{folderId}/{fileId}" (a plain id works too); for uploads and new
    /// folders "/#{parentFolderId}/{name}".
    /// </summary>
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(BoxDrive))]
    public class BoxDrive : CloudAccountStorageBase<BoxItem, BoxFolder>
    {
        /// <summary>
        /// Requested in every folder listing, so the metadata loaded into each item includes these
        /// fields.
        /// </summary>
        private const string Fields = "type,id,etag,name,sequence_id,description,size,created_at,modified_at,content_created_at,content_modified_at,sha1,version_number,parent,shared_link,item_status";

        /// <summary>
        /// Where file contents are uploaded; the other requests go to Url.
        /// </summary>
        protected string UploadUrl = "https://upload.box.com/api/2.0/";

        /// <summary>
        /// Parameters are grouped by step. Authentication builds the query of
        /// AuthorizationRequestUrl. GetAuthTokens builds the form text that reaches StoreTokens
        /// through InternalBeforeGetOAuth. AuthenticationHeaderRequest puts "Authorization: Bearer
        /// {token}" on every request. client_id and redirect_uri appear twice because OAuth keeps
        /// only the first parameter of a name within one step, and each step needs its own.
        /// </summary>
        public BoxDrive()
        {
            var inParams = new OAuthInitParamCollection
            {
                {"response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"Authorization", new OAuthInitParam("", "Bearer {access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, OAuthRenderLocation.Header)}
            };
            _authenticator = new OAuth(this, OAuthVersion.V2, inParams, new ScopeCollection());
            // redirect_uri in both the authorization query and the token request is rendered from
            // this value, so changing it keeps the two matching.
            Authenticator.CallBackUrl = "http://127.0.0.1/";
            Authenticator.AuthorizationUrl = "https://account.box.com/api/oauth2/authorize";
            // When CheckForAuthentication finds a code but no access token, it raises this event
            // with "?" plus the token query. InternalBeforeGetOAuth strips the "?", calls
            // StoreTokens and marks the event handled.
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
            Url = "https://api.box.com/2.0/";
        }

        [Browsable(false)]
        public User User { get; private set; }

        #region OAuth

        /// <summary>
        /// Posts the form to Box's token endpoint. DontSendAuthorization keeps the Bearer header
        /// off this request, since no usable token exists yet. The three stored values are
        /// overwritten each time, both at first sign-in and on refresh, and expires_in is kept as
        /// text.
        /// </summary>
        protected override void StoreTokens(OAuth oauth, string tokenRequest)
        {
            var token = JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://api.box.com/oauth2/token", tokenRequest,
                new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" }));
            oauth.Values["access_token"] = token.AccessToken;
            oauth.Values["refresh_token"] = token.RefreshToken;
            oauth.Values["expires_in"] = token.ExpiresIn.ToString();
        }

        /// <summary>
        /// Never returns null, so InternalRefreshAccess always attempts a refresh. If no refresh
        /// token is stored, GetValues supplies "". InternalRefreshAccess sends the Text of this
        /// request to StoreTokens.
        /// </summary>
        protected override RequestParameters RefreshTokenRequest()
        {
            return new RequestParameters
            {
                ["grant_type"] = "refresh_token",
                ["refresh_token"] = Authenticator.GetValues("refresh_token"),
                ["client_id"] = Authenticator.OAuthApplication.Key,
                ["client_secret"] = Authenticator.OAuthApplication.Secret
            };
        }

        #endregion

        #region Open / Close

        /// <summary>
        /// Reads the signed-in user; its folder list (the root folder "0") becomes Folders.
        /// </summary>
        public User GetUser()
        {
            // Replaces the folder collection with the one carried by the user, so the folders
            // follow the most recent read.
            User = JsonComponentUtil.LoadFromJson<User>(Get("users/me"), this);
            _folders = User.Folders;
            return User;
        }

        protected override void ReadAccount()
        {
            GetUser();
        }

        public override void Close()
        {
            // User is cleared before base.Close, which then clears _folders.
            User = null;
            base.Close();
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Underscores are removed and case is ignored, so "partially_synced" becomes
        /// "partiallysynced" and parses to PartiallySynced. Unknown or null text fails to parse and
        /// leaves the default, NotSynced.
        /// </summary>
        public static SyncState StringToSyncState(string value)
        {
            SyncState state;
            Enum.TryParse((value ?? "").Replace("_", ""), true, out state);
            return state;
        }

        public static string SyncStateToString(SyncState value)
        {
            // Any value other than NotSynced or PartiallySynced is written as "synced".
            return value == SyncState.NotSynced ? "not_synced" : value == SyncState.PartiallySynced ? "partially_synced" : "synced";
        }

        private string Id(string path)
        {
            // When ExtractFileId gives null, the path is used as the id as it stands.
            return ExtractFileId(path) ?? path;
        }

        private static string Kind(BoxItem item)
        {
            // Picks the API collection segment, so copy, move and share reach folders and files
            // alike.
            return item.ItemType == ItemType.Folder ? "folders/" : "files/";
        }

        private HttpRequestInfo Json()
        {
            return new HttpRequestInfo { ContentType = "application/json" };
        }

        private static string Body(string name, string parentId)
        {
            // Copy and move pass a null name and only set the parent. A null parentId gives no
            // parent object.
            return JsonComponentUtil.GetJsonFrom(new FileMetaData { Name = name, ParentFolder = parentId == null ? null : new FileMetaDataBase { Id = parentId } });
        }

        private FileMetaData Send(string method, string path, string body)
        {
            var response = new CloudStringStream();
            // The response is captured in a string stream and parsed as one FileMetaData. Create,
            // copy, move and share all read their result this way.
            DoRequest(method, path, new CloudStringStream { StringData = body }, response, Json());
            return JsonComponentUtil.LoadFromJson<FileMetaData>(response.StringData, this);
        }

        /// <summary>
        /// Uploads a new file (id null: into folder parentId) or a new version of file id, as
        /// multipart form data; gives the metadata of the stored file.
        /// </summary>
        private FileMetaData UploadContent(string id, string parentId, string name, Stream stream)
        {
            var args = new RequestParameters();
            // A new file needs the attributes JSON naming the file and its parent folder, while a
            // new version of an existing id sends only the file part.
            if (id == null)
                args["attributes"] = Body(name, parentId);
            args.AddStream("file", name, stream, "application/octet-stream");
            // Read before ContentType, because reading Stream is what sets the multipart boundary
            // in it.
            Stream body = args.Stream;
            var response = new CloudStringStream();
            Post(UploadUrl + (id == null ? "files/content" : "files/" + id + "/content"), body, response, new HttpRequestInfo { ContentType = args.ContentType });
            // The upload answer is an entries list, and its first entry is taken as the stored
            // file.
            return JsonComponentUtil.LoadFromJson<EntriesCollection<FileMetaDataCollection>>(response.StringData, this).Entries[0];
        }

        #endregion

        #region Paths

        /// <summary>
        /// The items of a folder, by folder id ("0" is the root).
        /// </summary>
        public override CloudStorageItemCollectionBase<BoxItem> GetList(string path)
        {
            // A single request of at most 1000 entries. Null Entries is treated as an empty
            // folder.
            var entries = JsonComponentUtil.LoadFromJson<EntriesCollection<FileMetaDataCollection>>(
                Get("folders/" + Id(path) + "/items?limit=1000&fields=" + Fields), this);
            var items = new BoxItemCollection();
            items.LoadFromMetaData(entries.Entries ?? new FileMetaDataCollection());
            return items;
        }

        public override bool CopyTo(string source, string target)
        {
            // The source always goes under files/, and the target is the id of the destination
            // folder.
            Send("POST", "files/" + Id(source) + "/copy", Body(null, Id(target)));
            return true;
        }

        public override bool MoveTo(string source, string target)
        {
            // Moving is a PUT that changes the file's parent. Like CopyTo, it returns true
            // whenever Send returns.
            Send("PUT", "files/" + Id(source), Body(null, Id(target)));
            return true;
        }

        public override bool DownloadFrom(string path, Stream stream)
        {
            Get("files/" + Id(path) + "/content", stream);
            return true;
        }

        public override bool UploadTo(string path, Stream stream)
        {
            // For "/#{parentFolderId}/{name}" the parent comes from ExtractFolderId, or the root
            // "0" when none is given.
            UploadContent(null, ExtractFolderId(path) ?? "0", ExtractFileName(path), stream);
            return true;
        }

        public override bool Edit(string path, Stream stream)
        {
            UploadContent(Id(path), null, ExtractFileName(path), stream);
            return true;
        }

        public override bool DeleteFile(string path)
        {
            // Sends an empty body with the JSON content type.
            Delete("files/" + Id(path), "", Json());
            return true;
        }

        public override bool CreateDir(string path)
        {
            Send("POST", "folders", Body(ExtractFileName(path), ExtractFolderId(path) ?? "0"));
            return true;
        }

        public override bool RemoveDir(string path)
        {
            // recursive=true makes Box delete a folder along with its contents.
            Delete("folders/" + Id(path) + "?recursive=true", "", Json());
            return true;
        }

        /// <summary>
        /// Sets a shared link on the file: open to anyone (Public) or to collaborators (Private),
        /// ending after the given minutes.
        /// </summary>
        public override ShareResult GetShare(string id, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            // The string form always addresses files/, so folders are shared through the item
            // overload.
            return Share("files/" + Id(id), visibility, shareValidityInMinutes);
        }

        public override ShareResult GetShare(CloudStorageItemBase item, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            return Share(Kind((BoxItem)item) + ((BoxItem)item).MetaData.Id, visibility, shareValidityInMinutes);
        }

        private ShareResult Share(string path, ShareVisibility visibility, int minutes)
        {
            var request = new ShareRequest();
            // Computed from UTC now. The default of 3600 minutes is 60 hours.
            DateTime expiry = DateTime.UtcNow.AddMinutes(minutes);
            // Public maps to "open" and Private to "collaborators".
            request.SharedLink.Access = visibility == ShareVisibility.Public ? "open" : "collaborators";
            request.SharedLink.UnsharedAt = Utility.DateTimeToIso(expiry, "-", ":");
            FileMetaData data = Send("PUT", path, JsonComponentUtil.GetJsonFrom(request));
            // Link is null when the response carries no shared link. Expiry is the locally
            // computed time, not a value read back from the service.
            return new ShareResult { Link = data.SharedLink == null ? null : data.SharedLink.Url, Expiry = expiry, Visibility = visibility };
        }

        #endregion

        #region Items

        public override BoxItem Copy(BoxItem itemSource, string target)
        {
            // The copy is a new item with a null parent, filled from the metadata of the created
            // copy, and the source item is left unchanged.
            var copy = new BoxItem(null);
            copy.LoadFromMetaData(Send("POST", Kind(itemSource) + itemSource.MetaData.Id + "/copy", Body(null, Id(target))));
            return copy;
        }

        public override BoxItem Move(BoxItem itemSource, string target)
        {
            // The source item is updated in place with its new metadata.
            itemSource.LoadFromMetaData(Send("PUT", Kind(itemSource) + itemSource.MetaData.Id, Body(null, Id(target))));
            return itemSource;
        }

        public override BoxItem Download(BoxItem item)
        {
            // The content is written into the item's LoadStream.
            DownloadFrom(item.MetaData.Id, item.LoadStream);
            return item;
        }

        /// <summary>
        /// A new folder item is created as a folder; a file is uploaded into its parent folder.
        /// </summary>
        public override BoxItem Upload(BoxItem item)
        {
            // Folder items go to CreateDir, so only files are uploaded.
            if (item.ItemType == ItemType.Folder)
                return CreateDir(item);
            item.LoadFromMetaData(UploadContent(null, item.ParentId, item.Name, item.LoadStream));
            return item;
        }

        public override BoxItem Edit(BoxItem item)
        {
            // Uploads a new version under the existing id, named by item.Name.
            item.LoadFromMetaData(UploadContent(item.MetaData.Id, null, item.Name, item.LoadStream));
            return item;
        }

        public override BoxItem CreateDir(BoxItem item)
        {
            item.LoadFromMetaData(Send("POST", "folders", Body(item.Name, item.ParentId)));
            return item;
        }

        public override BoxItem CreateRootDir(string folderName)
        {
            var item = new BoxItem(null);
            // "0" is the root folder id.
            item.LoadFromMetaData(Send("POST", "folders", Body(folderName, "0")));
            return item;
        }

        public override BoxItem RemoveDir(BoxItem item)
        {
            // Goes through the string form, so the folder is removed along with its contents.
            RemoveDir(item.MetaData.Id);
            return item;
        }

        public override BoxItem DeleteFile(BoxItem item)
        {
            DeleteFile(item.MetaData.Id);
            return item;
        }

        #endregion
    }
}
