/*
 * Works with OneDrive through the Live API 5.0: JSON answers are mapped onto DataContract model
 * classes, and the OneDrive class implements the storage operations of CloudAccountStorageBase on
 * top of them. The constructor sets up OAuth 2 sign-in. StoreTokens and RefreshTokenRequest supply
 * the token exchange and refresh, and ReadAccount loads the user and its folders. Path methods
 * turn a path into an id with Id, or into a parent folder and a name, then send requests relative
 * to Url. Item methods do the same with an item's MetaData and load each answer back into items.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.OneDrive
{
    #region Model

    /// <summary>
    /// List of Live model objects; parent links go up to the OneDrive.
    /// </summary>
    public abstract class LiveCollectionBase<T> : CloudCollectionBase<T>, ILiveComponent where T : class
    {
        /// <summary>
        /// The holder of this collection; it is private and exposed only through the interface.
        /// </summary>
        private object _parent;

        object ICloudComponent.Parent
        {
            get { return _parent; }
            set { _parent = value; }
        }

        /// <summary>
        /// Finds the owning OneDrive from the holder by calling LiveItemBase.FindOneDrive.
        /// </summary>
        OneDrive ILiveComponent.OneDrive
        {
            get { return LiveItemBase.FindOneDrive(_parent); }
        }
    }

    /// <summary>
    /// A file, folder or album as the Live API describes it.
    /// </summary>
    [Serializable]
    [DataContract]
    public class MetaData : UserBase
    {
        [DataMember(Name = "description")]
        public string Description { get; set; }
        [DataMember(Name = "parent_id")]
        public string ParentId { get; set; }
        /// <summary>
        /// Nullable, so a size missing from the answer stays null.
        /// </summary>
        [DataMember(Name = "size")]
        public long? Size { get; set; }
        [DataMember(Name = "type")]
        public string Type { get; set; }
        [DataMember(Name = "source")]
        public string Source { get; set; }
        /// <summary>
        /// Raw ISO 8601 text; CreatedTime and UpdatedTime parse these strings.
        /// </summary>
        [DataMember(Name = "created_time")]
        public string CreatedTimeString { get; set; }
        [DataMember(Name = "updated_time")]
        public string UpdatedTimeString { get; set; }

        /// <summary>
        /// Parsed again on every read; nothing is cached.
        /// </summary>
        public DateTime CreatedTime
        {
            get { return CreatedTimeString.Iso8601ToDateTime(); }
        }

        public DateTime UpdatedTime
        {
            get { return UpdatedTimeString.Iso8601ToDateTime(); }
        }
    }

    public class MetaDataCollection : LiveCollectionBase<MetaData> { }

    /// <summary>
    /// The "data" list of a Live answer.
    /// </summary>
    [Serializable]
    [DataContract]
    public class LiveList<T> : LiveItemBase
    {
        /// <summary>
        /// The answer's "data" member. GetList uses it as the list of entries and treats null as
        /// empty.
        /// </summary>
        [DataMember(Name = "data")]
        public T Data { get; set; }
    }

    [Serializable]
    [DataContract]
    public class FileProperty : LiveItemBase { }

    [Serializable]
    [DataContract]
    public class Image : LiveItemBase
    {
        [DataMember(Name = "height")]
        public int? Height { get; set; }
        [DataMember(Name = "width")]
        public int? Width { get; set; }
        [DataMember(Name = "source")]
        public string Source { get; set; }
        [DataMember(Name = "type")]
        public string Type { get; set; }
    }

    public class ImageCollection : LiveCollectionBase<Image> { }

    [Serializable]
    [DataContract]
    public class Location : LiveItemBase
    {
        [DataMember(Name = "latitude")]
        public double? Latitude { get; set; }
        [DataMember(Name = "longitude")]
        public double? Longitude { get; set; }
        [DataMember(Name = "altitude")]
        public double? Altitude { get; set; }
    }

    /// <summary>
    /// A plain data class with no parent link, unlike the LiveItemBase types.
    /// </summary>
    [Serializable]
    [DataContract]
    public sealed class AddressDetails
    {
        [DataMember(Name = "street")]
        public string Street { get; set; }
        [DataMember(Name = "street_2")]
        public string Street2 { get; set; }
        [DataMember(Name = "city")]
        public string City { get; set; }
        [DataMember(Name = "state")]
        public string State { get; set; }
        [DataMember(Name = "postal_code")]
        public string PostalCode { get; set; }
        [DataMember(Name = "region")]
        public string Region { get; set; }
    }

    #endregion

    /// <summary>
    /// OneDrive storage over the Live API 5.0, signed in through OAuth 2. Paths of the string
    /// methods are ids ("folder.xxx", "file.xxx", or "me/skydrive"), also as "/#{folderId}/{id}";
    /// for uploads and new folders "/#{parentFolderId}/{name}".
    /// </summary>
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(OneDrive))]
    public class OneDrive : CloudAccountStorageBase<OneDriveItem, OneDriveFolder>
    {
        public OneDrive()
        {
            var scopes = new ScopeCollection { "wl.basic", "wl.skydrive", "wl.skydrive_update", "wl.offline_access" };
            var location = OAuthRenderLocation.Content | OAuthRenderLocation.QueryString;
            // Each parameter belongs to one OAuth step, so client_id and redirect_uri repeat for
            // the authorization and token steps. The access token for API calls is sent as an
            // access_token parameter in the query string or body, not in a header.
            var initParams = new OAuthInitParamCollection
            {
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, location)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, location)},
                {"response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, location)},
                {"scope", new OAuthInitParam("", "{SCOPETEXT}", OAuthRequestSteps.Authentication, location)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, location)},
                {"client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, location)},
                {"code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, location)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, location)},
                {"grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, location)},
                {"access_token", new OAuthInitParam("", "{access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, location)}
            };
            _authenticator = new OAuth(this, OAuthVersion.V2, initParams, scopes);
            // Also sent as redirect_uri by RefreshTokenRequest.
            Authenticator.CallBackUrl = "https://login.live.com/oauth20_desktop.srf";
            Authenticator.AuthorizationUrl = "https://login.live.com/oauth20_authorize.srf";
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
            // Base for relative paths such as "me" and "{id}/files".
            Url = "https://apis.live.net/v5.0/";
        }

        /// <summary>
        /// Set by GetUser and cleared by Close; it is null until the account is read.
        /// </summary>
        [Browsable(false)]
        public User User { get; private set; }

        #region OAuth

        /// <summary>
        /// Posts tokenRequest, form-encoded and without an Authorization header, to the Live token
        /// endpoint and stores the four returned values. A value missing from the answer is stored
        /// as null, replacing what was stored before.
        /// </summary>
        protected override void StoreTokens(OAuth oauth, string tokenRequest)
        {
            OAuthToken token = JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://login.live.com/oauth20_token.srf", tokenRequest,
                new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" }));
            oauth.Values["refresh_token"] = token.RefreshToken;
            oauth.Values["access_token"] = token.AccessToken;
            oauth.Values["expires_in"] = token.ExpiresIn;
            oauth.Values["authentication_token"] = token.AuthenticationToken;
        }

        /// <summary>
        /// Form fields for a refresh grant; unlike the Google refresh, this one also sends
        /// redirect_uri taken from CallBackUrl.
        /// </summary>
        protected override RequestParameters RefreshTokenRequest()
        {
            return new RequestParameters
            {
                ["client_id"] = Authenticator.OAuthApplication.Key,
                ["client_secret"] = Authenticator.OAuthApplication.Secret,
                ["redirect_uri"] = Authenticator.CallBackUrl,
                ["refresh_token"] = Authenticator.GetValues("refresh_token"),
                ["grant_type"] = "refresh_token"
            };
        }

        #endregion

        #region Open / Close

        /// <summary>
        /// Reads the signed-in user; its folders (the drive and the items shared with the user)
        /// become Folders.
        /// </summary>
        public User GetUser()
        {
            // The user is loaded with the drive passed to the loader. Init runs before Folders is
            // taken as the drive's folder list.
            User = JsonComponentUtil.LoadFromJson<User>(Get("me"), this);
            User.Init();
            _folders = User.Folders;
            return User;
        }

        /// <summary>
        /// Storage quota of a user ("me" when empty).
        /// </summary>
        public DriveInfo GetQuota(string userId)
        {
            // GetQuota(null) and GetQuota("") both request "me/skydrive/quota".
            return JsonComponentUtil.LoadFromJson<DriveInfo>(Get((string.IsNullOrEmpty(userId) ? "me" : userId) + "/skydrive/quota"), this);
        }

        protected override void ReadAccount()
        {
            // The base class's account-reading hook; it just delegates to GetUser.
            GetUser();
        }

        public override void Close()
        {
            // Drops the loaded user, so a later open reads it again through ReadAccount.
            User = null;
            base.Close();
        }

        #endregion

        #region Helpers

        private string Id(string path)
        {
            // When ExtractFileId gives null, the path itself is sent, so a bare id also works.
            return ExtractFileId(path) ?? path;
        }

        private HttpRequestInfo Json()
        {
            return new HttpRequestInfo { ContentType = "application/json" };
        }

        private MetaData PutFile(string folderId, string name, Stream stream)
        {
            var response = new CloudStringStream();
            // The name is URL-encoded into the path, and overwrite=true replaces a file of the
            // same name, which is why both Edit overloads can reuse the upload. The answer is the
            // stored file's metadata.
            Put(folderId + "/files/" + Tools.UrlEncode(name) + "?overwrite=true", stream, response, new HttpRequestInfo { ContentType = "application/octet-stream" });
            return JsonComponentUtil.LoadFromJson<MetaData>(response.StringData, this);
        }

        private MetaData NewFolder(string parentId, string name)
        {
            // POSTs a JSON body holding only the name to the parent's path, which creates the
            // folder under it.
            return JsonComponentUtil.LoadFromJson<MetaData>(Post(parentId, JsonComponentUtil.GetJsonFrom(new ResourceProperty { Name = name }), Json()), this);
        }

        private static string Destination(string target)
        {
            // The JSON body of copy and move requests, naming the destination.
            return JsonComponentUtil.GetJsonFrom(new RequestMoveOrCopy { Destination = target });
        }

        private static OneDriveItem Item(MetaData metaData)
        {
            // A new item not attached to any collection; only its metadata is filled.
            var item = new OneDriveItem(null);
            item.LoadFromMetaData(metaData);
            return item;
        }

        /// <summary>
        /// The folder (path or id) that holds an item.
        /// </summary>
        private static string FolderOf(OneDriveItem item)
        {
            // The item must sit in a OneDriveItemCollection whose holder is either a
            // OneDriveFolder, giving its Referer, or a OneDriveItem, giving its id. Any other
            // holder makes a cast throw.
            object holder = ((OneDriveItemCollection)item.Parent).Parent;
            return holder is OneDriveFolder ? ((OneDriveFolder)holder).Referer : ((OneDriveItem)holder).MetaData.Id;
        }

        #endregion

        #region Paths

        /// <summary>
        /// The files and folders of a folder ("me/skydrive" or a folder id).
        /// </summary>
        public override CloudStorageItemCollectionBase<OneDriveItem> GetList(string path)
        {
            // Reads the "{id}/files" listing of the folder.
            var list = JsonComponentUtil.LoadFromJson<LiveList<MetaDataCollection>>(Get(Id(path) + "/files"), this);
            var items = new OneDriveItemCollection();
            // A missing "data" member gives an empty collection rather than null.
            items.LoadFromMetaData(list.Data ?? new MetaDataCollection());
            return items;
        }

        public override bool CopyTo(string source, string target)
        {
            // Returns true once the request call returns; this method never returns false.
            Copy(Id(source), Destination(Id(target)), Json());
            return true;
        }

        public override bool MoveTo(string source, string target)
        {
            Move(Id(source), Destination(Id(target)), Json());
            return true;
        }

        public override bool DownloadFrom(string path, Stream stream)
        {
            // The "{id}/content" answer is written into stream.
            Get(Id(path) + "/content", stream);
            return true;
        }

        public override bool UploadTo(string path, Stream stream)
        {
            // Without a folder part, the file goes to the drive root "me/skydrive"; the name comes
            // from ExtractFileName.
            PutFile(ExtractFolderId(path) ?? "me/skydrive", ExtractFileName(path), stream);
            return true;
        }

        public override bool Edit(string path, Stream stream)
        {
            // Same as an upload, since PutFile overwrites a file of that name.
            return UploadTo(path, stream);
        }

        public override bool DeleteFile(string path)
        {
            // Sent with an empty body; RemoveDir uses the same request for folders.
            Delete(Id(path), "", Json());
            return true;
        }

        public override bool CreateDir(string path)
        {
            // Falls back to the drive root in the same way as UploadTo.
            NewFolder(ExtractFolderId(path) ?? "me/skydrive", ExtractFileName(path));
            return true;
        }

        public override bool RemoveDir(string path)
        {
            return DeleteFile(path);
        }

        /// <summary>
        /// A read-only link to the file or folder; the service sets no expiry.
        /// </summary>
        public override ShareResult GetShare(string id, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            // The link comes from "{id}/shared_read_link". visibility is only echoed into the
            // result, and shareValidityInMinutes is not sent.
            var info = JsonComponentUtil.LoadFromJson<ShareInfo>(Get(Id(id) + "/shared_read_link"), this);
            return new ShareResult { Link = info.Link, Visibility = visibility };
        }

        public override ShareResult GetShare(CloudStorageItemBase item, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            // item must be a OneDriveItem; its MetaData.Id is used as the id.
            return GetShare(((OneDriveItem)item).MetaData.Id, visibility, shareValidityInMinutes);
        }

        #endregion

        #region Items

        public override OneDriveItem Copy(OneDriveItem itemSource, string target)
        {
            // The copy becomes a new detached item built from the answer; itemSource keeps its own
            // metadata.
            return Item(JsonComponentUtil.LoadFromJson<MetaData>(Copy(itemSource.MetaData.Id, Destination(Id(target)), Json()), this));
        }

        public override OneDriveItem Move(OneDriveItem itemSource, string target)
        {
            // Unlike Copy, the moved item is updated in place from the answer and then returned.
            itemSource.LoadFromMetaData(JsonComponentUtil.LoadFromJson<MetaData>(Move(itemSource.MetaData.Id, Destination(Id(target)), Json()), this));
            return itemSource;
        }

        public override OneDriveItem Download(OneDriveItem item)
        {
            // The content is written into the item's LoadStream.
            DownloadFrom(item.MetaData.Id, item.LoadStream);
            return item;
        }

        /// <summary>
        /// A new folder item is created as a folder; a file is put into its parent folder.
        /// </summary>
        public override OneDriveItem Upload(OneDriveItem item)
        {
            // An item of ItemType.Folder goes through CreateDir instead of being uploaded.
            if (item.ItemType == ItemType.Folder)
                return CreateDir(item);
            // The parent folder comes from FolderOf, so the item must already be in a collection.
            // The answer's metadata replaces the item's metadata.
            item.LoadFromMetaData(PutFile(FolderOf(item), item.Name, item.LoadStream));
            return item;
        }

        public override OneDriveItem Edit(OneDriveItem item)
        {
            // Same as Upload, since PutFile overwrites.
            return Upload(item);
        }

        public override OneDriveItem CreateDir(OneDriveItem item)
        {
            // Creates the folder under the item's holder and loads the new folder's metadata into
            // item.
            item.LoadFromMetaData(NewFolder(FolderOf(item), item.Name));
            return item;
        }

        public override OneDriveItem CreateRootDir(string folderName)
        {
            // Created directly under "me/skydrive" and returned as a detached item.
            return Item(NewFolder("me/skydrive", folderName));
        }

        public override OneDriveItem RemoveDir(OneDriveItem item)
        {
            // Removes by id; the returned item still carries its old metadata.
            DeleteFile(item.MetaData.Id);
            return item;
        }

        public override OneDriveItem DeleteFile(OneDriveItem item)
        {
            // Same request as RemoveDir; nothing on the item is changed.
            DeleteFile(item.MetaData.Id);
            return item;
        }

        #endregion
    }
}
