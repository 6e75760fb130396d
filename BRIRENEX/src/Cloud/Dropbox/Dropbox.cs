/*
 * Talks to the Dropbox API (version 1) over OAuth 2 and exposes files and folders as cloud storage
 * items. The model classes are filled from JSON responses and find the Dropbox component by
 * walking their parent chain. DropboxFolder stands for the top of the Dropbox, and DropboxItem for
 * a file or folder. Both read their listings lazily through Dropbox.GetList and keep them until
 * refreshed. The Dropbox class builds the OAuth parameters and turns storage calls into requests.
 * Metadata calls go to fileops/ or metadata/ under Url, and file contents travel through
 * ContentUrl. GetAccount must run first, because it supplies the folder list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Cloud.Dropbox
{
    #region Model

    /// <summary>
    /// Base of the Dropbox model objects: knows its parent, up to the Dropbox component.
    /// </summary>
    [Serializable, DataContract]
    public class DropboxItemBase : ICloudComponent, ICloudInitSupport
    {
        protected object Parent { get; set; }

        /// <summary>
        /// Setting the parent through the interface also runs Init, so subclasses get a hook each
        /// time they are attached.
        /// </summary>
        object ICloudComponent.Parent
        {
            get { return Parent; }
            set
            {
                Parent = value;
                Init();
            }
        }

        protected Dropbox Dropbox
        {
            get
            {
                // Every object on the chain must implement ICloudComponent, or the cast throws.
                // The result is null when no Dropbox is above this object.
                for (object p = Parent; p != null; p = ((ICloudComponent)p).Parent)
                    if (p is Dropbox)
                        return (Dropbox)p;
                return null;
            }
        }

        /// <summary>
        /// An empty hook by default, called on attach and through ICloudInitSupport.Init.
        /// </summary>
        protected virtual void Init()
        {
        }

        void ICloudInitSupport.Init()
        {
            Init();
        }
    }

    /// <summary>
    /// Space of the account in bytes.
    /// </summary>
    [Serializable, DataContract]
    public class QuoteInfo : DropboxItemBase
    {
        [DataMember(Name = "shared")]
        public long Shared { get; set; }
        [DataMember(Name = "quota")]
        public long Quota { get; set; }
        [DataMember(Name = "normal")]
        public long Normal { get; set; }
    }

    /// <summary>
    /// A file or folder; a folder listing also holds its contents.
    /// </summary>
    [Serializable, DataContract]
    public class MetaData : DropboxItemBase
    {
        /// <summary>
        /// LoadFromMetaData uses only the last segment of this path as the item's name.
        /// </summary>
        [DataMember(Name = "path")]
        public string Path { get; set; }
        [DataMember(Name = "is_dir")]
        public bool IsDir { get; set; }
        [DataMember(Name = "bytes")]
        public long Bytes { get; set; }
        [DataMember(Name = "rev")]
        public string Rev { get; set; }
        [DataMember(Name = "hash")]
        public string Hash { get; set; }
        [DataMember(Name = "icon")]
        public string Icon { get; set; }
        [DataMember(Name = "mime_type")]
        public string MimeType { get; set; }
        [DataMember(Name = "thumb_exists")]
        public bool ThumbExists { get; set; }
        [DataMember(Name = "root")]
        public string Root { get; set; }
        /// <summary>
        /// Kept as text. DropboxItem parses it with the invariant culture and ignores values it
        /// cannot parse.
        /// </summary>
        [DataMember(Name = "modified")]
        public string Modified { get; set; }
        /// <summary>
        /// GetList asks for a listing and treats a null value here as an empty folder.
        /// </summary>
        [DataMember(Name = "contents")]
        public List<MetaData> Contents { get; set; }
    }

    [Serializable, DataContract]
    public class ShareLink : DropboxItemBase
    {
        [DataMember(Name = "url")]
        public string Url { get; set; }
        [DataMember(Name = "expires")]
        public string Expires { get; set; }
    }

    #endregion

    #region Items

    /// <summary>
    /// A file or folder by its path; a folder's items are read the first time Items is used.
    /// </summary>
    public class DropboxItem : CloudOAuthStorageItemBase<DropboxItem>
    {
        public DropboxItem(object parent)
            : base(parent)
        {
        }

        protected override object ItemsObject
        {
            get { return Items; }
        }

        /// <summary>
        /// The path in the Dropbox, e.g. "/Photos/a.jpg".
        /// </summary>
        public string Path
        {
            // A FullPath of "Photos/a.jpg" gives "/Photos/a.jpg".
            get { return "/" + FullPath; }
        }

        public new DropboxItemCollection Items
        {
            get
            {
                // A file has no children, so asking for them throws rather than returning an empty
                // collection.
                if (ItemType != ItemType.Folder)
                    throw new NotSupportedException("Cannot browse items in a file, Item must be a folder");
                // The listing is read on first use and then cached on the item. Nothing here
                // reloads it.
                if (base.Items == null)
                {
                    // Needs the item to sit under a Dropbox, or the cast fails.
                    var items = ((Dropbox)CloudBase).GetList(Path);
                    base.Items = new DropboxItemCollection();
                    base.Items.AddRange(items);
                    base.Items.Parent = this;
                }
                return (DropboxItemCollection)base.Items;
            }
        }

        public void LoadFromMetaData(MetaData metaData)
        {
            // "/Photos/a.jpg" gives the name "a.jpg".
            Name = metaData.Path.Split('/').Last();
            ItemType = metaData.IsDir ? ItemType.Folder : ItemType.File;
            // Folders get a null size, and files get their byte count.
            Size = metaData.IsDir ? (long?)null : metaData.Bytes;
            Revision = metaData.Rev;
            Hash = metaData.Hash;
            Icon = metaData.Icon;
            MimeType = metaData.MimeType;
            ThumbExists = metaData.ThumbExists;
            Root = metaData.Root;
            DateTime modified;
            // The time is adjusted to UTC. An unparsable or missing value leaves
            // LastModifiedDateTime as it was.
            if (DateTime.TryParse(metaData.Modified, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out modified))
                LastModifiedDateTime = modified;
        }
    }

    public class DropboxItemCollection : CloudOAuthItemCollectionBase<DropboxItem>
    {
        public DropboxItemCollection()
        {
            // Allows adding, removing and updating both files and folders.
            SupportedItemActions = SupportedItemActions.AddFolder | SupportedItemActions.RemoveFolder | SupportedItemActions.UpdateFolder |
                                   SupportedItemActions.AddFile | SupportedItemActions.RemoveFile | SupportedItemActions.UpdateFile;
        }

        public override DropboxItem GetNew(string referer)
        {
            return new DropboxItem(this) { Referer = referer };
        }

        public void LoadFromMetaData(IEnumerable<MetaData> contents)
        {
            // Replaces any previous contents with one new item per metadata entry, then marks the
            // collection as loaded from the server.
            Clear();
            foreach (MetaData metaData in contents)
            {
                var item = new DropboxItem(this);
                item.LoadFromMetaData(metaData);
                Add(item);
            }
            LoadedFromServer = true;
        }
    }

    /// <summary>
    /// The top of the Dropbox; its items are read the first time Items is used.
    /// </summary>
    public class DropboxFolder : CloudStorageFolderBase
    {
        /// <summary>
        /// Stays null until Items is first read, and Refresh sets it back to null.
        /// </summary>
        private DropboxItemCollection _items;

        protected override ICloudStorageItemCollection InternalItems
        {
            get { return Items; }
        }

        public DropboxItemCollection Items
        {
            get
            {
                if (_items == null)
                {
                    // Always lists the top of the Dropbox.
                    var items = ((Dropbox)CloudBase).GetList("/");
                    _items = new DropboxItemCollection();
                    _items.AddRange(items);
                    _items.Parent = this;
                }
                return _items;
            }
        }

        public override void Refresh(bool synchronizing)
        {
            // Only drops the cache, so the next read of Items fetches the listing again.
            _items = null;
        }
    }

    public class DropboxFolderCollection : CloudStorageFolderCollection<DropboxFolder>
    {
        public DropboxFolderCollection(object parent)
            : base(parent)
        {
        }

        public override DropboxFolder Add(string referer)
        {
            var folder = new DropboxFolder { Referer = referer };
            Add(folder);
            return folder;
        }

        internal override void DispatchFolderList(string xmlData)
        {
            // Folders are not read from XML. They come from the account instead (see GetAccount).
            throw new NotSupportedException();
        }

        public override void Refresh(bool synchronizing)
        {
            // Each folder only clears its cached listing, so no request is sent here.
            foreach (DropboxFolder folder in this)
                folder.Refresh(synchronizing);
        }
    }

    #endregion

    /// <summary>
    /// Dropbox storage (API 1) signed in through OAuth 2. Files and folders are given by path,
    /// e.g. "/Photos/a.jpg".
    /// </summary>
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(Dropbox))]
    public class Dropbox : CloudAccountStorageBase<DropboxItem, DropboxFolder>
    {
        /// <summary>
        /// Where file contents are read and written; the other requests go to Url.
        /// </summary>
        protected string ContentUrl = "https://api-content.dropbox.com/1/";

        public Dropbox()
        {
            // Three parameters go in the query string of the authorization request, five are
            // posted with the token request, and one header carries the bearer token on later
            // calls.
            var inParams = new OAuthInitParamCollection
            {
                {"response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, OAuthRenderLocation.QueryString)},
                {"code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, OAuthRenderLocation.Content)},
                {"Authorization", new OAuthInitParam("", "Bearer {access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, OAuthRenderLocation.Header)}
            };
            _authenticator = new OAuth(this, OAuthVersion.V2, inParams, new ScopeCollection());
            Authenticator.CallBackUrl = "http://127.0.0.1/";
            Authenticator.AuthorizationUrl = "https://www.dropbox.com/1/oauth2/authorize";
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
            // Relative paths such as "account/info" and "fileops/copy" are sent under this
            // address.
            Url = "https://api.dropbox.com/1/";
        }

        [Browsable(false)]
        public Account Account { get; private set; }

        #region OAuth

        protected override void StoreTokens(OAuth oauth, string tokenRequest)
        {
            // The token request is sent without an Authorization header and posted as form data.
            // The access token, refresh token and lifetime are then kept in the authenticator's
            // values.
            OAuthToken token = JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://api.dropbox.com/1/oauth2/token", tokenRequest,
                new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" }));
            oauth.Values["access_token"] = token.AccessToken;
            oauth.Values["refresh_token"] = token.RefreshToken;
            oauth.Values["expires_in"] = token.ExpiresIn;
        }

        /// <summary>
        /// Only a token that came with a refresh token can be renewed.
        /// </summary>
        protected override RequestParameters RefreshTokenRequest()
        {
            // With no refresh token there is nothing to renew, so null is returned.
            if (string.IsNullOrEmpty(Authenticator.GetValues("refresh_token")))
                return null;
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
        /// Reads the account; its folder list (the top of the Dropbox) becomes Folders.
        /// </summary>
        public Account GetAccount()
        {
            // The account is loaded with this component as its parent. Its folder list then
            // replaces the current folders.
            Account = JsonComponentUtil.LoadFromJson<Account>(Get("account/info"), this);
            _folders = Account.Folders;
            return Account;
        }

        protected override void ReadAccount()
        {
            GetAccount();
        }

        public override void Close()
        {
            // The account is cleared before the base class closes.
            Account = null;
            base.Close();
        }

        #endregion

        #region Helpers

        /// <summary>
        /// "/a b/c" gives "/a%20b/c".
        /// </summary>
        private static string Escape(string path)
        {
            // Segments are escaped one by one and empty ones are dropped. So "a b//c/" gives
            // "/a%20b/c", and "" gives "/".
            return "/" + string.Join("/", path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).Select(Uri.EscapeDataString));
        }

        private MetaData FileOperation(string operation, RequestParameters args)
        {
            // This changes the caller's parameters, and every file operation sends root=auto.
            args["root"] = "auto";
            return JsonComponentUtil.LoadFromJson<MetaData>(Post("fileops/" + operation, args.Text,
                new HttpRequestInfo { ContentType = "application/x-www-form-urlencoded" }), this);
        }

        private MetaData PutFile(string path, Stream stream)
        {
            var response = new CloudStringStream();
            // With overwrite=true an existing file at the path is replaced. The response body is
            // collected as a string and parsed as the new file's metadata.
            Put(ContentUrl + "files_put/auto" + Escape(path) + "?overwrite=true", stream, response, new HttpRequestInfo { ContentType = "application/octet-stream" });
            return JsonComponentUtil.LoadFromJson<MetaData>(response.StringData, this);
        }

        private static DropboxItem Item(MetaData metaData)
        {
            // The item has no parent, so it belongs to no collection and cannot find its Dropbox.
            var item = new DropboxItem(null);
            item.LoadFromMetaData(metaData);
            return item;
        }

        #endregion

        #region Paths

        /// <summary>
        /// The files and folders in a folder ("/" is the top).
        /// </summary>
        public override CloudStorageItemCollectionBase<DropboxItem> GetList(string path)
        {
            // list=true asks for the folder's contents together with its metadata.
            MetaData folder = JsonComponentUtil.LoadFromJson<MetaData>(Get("metadata/auto" + Escape(path) + "?list=true"), this);
            var items = new DropboxItemCollection();
            items.LoadFromMetaData(folder.Contents ?? new List<MetaData>());
            return items;
        }

        public override bool CopyTo(string source, string target)
        {
            // The returned metadata is discarded. True is returned once the request completes.
            FileOperation("copy", new RequestParameters { ["from_path"] = source, ["to_path"] = target });
            return true;
        }

        public override bool MoveTo(string source, string target)
        {
            FileOperation("move", new RequestParameters { ["from_path"] = source, ["to_path"] = target });
            return true;
        }

        public override bool DownloadFrom(string path, Stream stream)
        {
            // The file contents are written into the caller's stream.
            Get(ContentUrl + "files/auto" + Escape(path), stream);
            return true;
        }

        public override bool UploadTo(string path, Stream stream)
        {
            PutFile(path, stream);
            return true;
        }

        public override bool Edit(string path, Stream stream)
        {
            // Editing a file is the same overwriting upload.
            return UploadTo(path, stream);
        }

        public override bool DeleteFile(string path)
        {
            FileOperation("delete", new RequestParameters { ["path"] = path });
            return true;
        }

        public override bool CreateDir(string path)
        {
            FileOperation("create_folder", new RequestParameters { ["path"] = path });
            return true;
        }

        public override bool RemoveDir(string path)
        {
            // Folders are removed by the same delete operation as files.
            return DeleteFile(path);
        }

        /// <summary>
        /// A link to the file or folder for anyone who has it; the service sets its expiry.
        /// </summary>
        public override ShareResult GetShare(string id, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            // short_url=false asks for the full link. The visibility passed in is echoed in the
            // result, and Expiry is null when the returned expiry cannot be parsed.
            ShareLink link = JsonComponentUtil.LoadFromJson<ShareLink>(Post("shares/auto" + Escape(id) + "?short_url=false", ""), this);
            DateTime expires;
            return new ShareResult
            {
                Link = link.Url,
                Visibility = visibility,
                Expiry = DateTime.TryParse(link.Expires, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out expires) ? expires : (DateTime?)null
            };
        }

        public override ShareResult GetShare(CloudStorageItemBase item, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            // The item must be a DropboxItem, or the cast throws.
            return GetShare(((DropboxItem)item).Path, visibility, shareValidityInMinutes);
        }

        #endregion

        #region Items

        public override DropboxItem Copy(DropboxItem itemSource, string target)
        {
            // The source item is left unchanged. The copy comes back as a new, unattached item
            // built from the result.
            return Item(FileOperation("copy", new RequestParameters { ["from_path"] = itemSource.Path, ["to_path"] = target }));
        }

        public override DropboxItem Move(DropboxItem itemSource, string target)
        {
            // Unlike Copy, the source item itself is updated from the result and returned.
            itemSource.LoadFromMetaData(FileOperation("move", new RequestParameters { ["from_path"] = itemSource.Path, ["to_path"] = target }));
            return itemSource;
        }

        public override DropboxItem Download(DropboxItem item)
        {
            // The item's LoadStream receives the contents.
            DownloadFrom(item.Path, item.LoadStream);
            return item;
        }

        /// <summary>
        /// A new folder item is created as a folder; a file is put at its path.
        /// </summary>
        public override DropboxItem Upload(DropboxItem item)
        {
            // A folder item is created on the server instead of uploaded. A file is put at its
            // path, and the item then takes the returned metadata.
            if (item.ItemType == ItemType.Folder)
                return CreateDir(item);
            item.LoadFromMetaData(PutFile(item.Path, item.LoadStream));
            return item;
        }

        public override DropboxItem Edit(DropboxItem item)
        {
            return Upload(item);
        }

        public override DropboxItem CreateDir(DropboxItem item)
        {
            // The item is refreshed from the metadata of the folder that was created.
            item.LoadFromMetaData(FileOperation("create_folder", new RequestParameters { ["path"] = item.Path }));
            return item;
        }

        public override DropboxItem CreateRootDir(string folderName)
        {
            // The name is placed directly under the top of the Dropbox, so "Docs" gives "/Docs".
            return Item(FileOperation("create_folder", new RequestParameters { ["path"] = "/" + folderName }));
        }

        public override DropboxItem RemoveDir(DropboxItem item)
        {
            // The item is returned as it was and is not changed to show the removal.
            DeleteFile(item.Path);
            return item;
        }

        public override DropboxItem DeleteFile(DropboxItem item)
        {
            // The item is returned as it was, in the same way as RemoveDir.
            DeleteFile(item.Path);
            return item;
        }

        #endregion
    }
}
