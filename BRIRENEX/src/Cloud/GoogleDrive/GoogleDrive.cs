/*
 * Talks to Google Drive's v2 REST API over OAuth 2 and maps its JSON answers onto DataContract
 * model classes, each of which keeps a link to whatever holds it. The GoogleDrive constructor sets
 * up the sign-in parameters. Token exchange and refresh both go through GetToken. The file methods
 * then send relative paths under Url, or raw file contents to UploadUrl. Loaded items are chained
 * by Parent from file to collection to drive, and GoogleItemBase walks that chain to find its
 * GoogleDrive. Open runs the authentication through OpenInit between BeginOpen and EndOpen.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleDrive
{
    #region Model

    /// <summary>
    /// An object of the Google Drive model that knows its parent, up to the GoogleDrive.
    /// </summary>
    public interface IGoogleComponent : ICloudComponent
    {
        /// <summary>
        /// The drive that owns this object, found through its chain of parents.
        /// </summary>
        GoogleDrive GoogleDrive { get; }
    }

    [Serializable]
    [DataContract]
    public abstract class GoogleItemBase : IGoogleComponent
    {
        /// <summary>
        /// Set by the JSON loader or by GetFiles; the explicit interface property below only
        /// forwards to it.
        /// </summary>
        protected object Parent { get; set; }

        object ICloudComponent.Parent
        {
            get { return Parent; }
            set { Parent = value; }
        }

        /// <summary>
        /// Walks up the Parent links until a GoogleDrive is met, for example file, then
        /// FilesMetaDataCollection, then GoogleDrive, as GetFiles links them. It returns null when
        /// the chain ends first. Every object on the chain must implement ICloudComponent, or the
        /// cast throws.
        /// </summary>
        GoogleDrive IGoogleComponent.GoogleDrive
        {
            get
            {
                for (object p = Parent; p != null; p = ((ICloudComponent)p).Parent)
                    if (p is GoogleDrive)
                        return (GoogleDrive)p;
                return null;
            }
        }
    }

    /// <summary>
    /// The "items" page of a files list.
    /// </summary>
    [Serializable]
    [DataContract]
    public sealed class FileList : GoogleItemBase
    {
        /// <summary>
        /// Empty or absent on the last page, which ends the paging loop in GetFiles.
        /// </summary>
        [DataMember(Name = "nextPageToken")]
        public string NextPageToken { get; set; }

        /// <summary>
        /// May be null for an empty page; GetFiles checks for that before iterating.
        /// </summary>
        [DataMember(Name = "items")]
        public FilesMetaDataCollection Items { get; set; }
    }

    [Serializable]
    [DataContract]
    public sealed class UserPermission : GoogleItemBase
    {
        [DataMember(Name = "id")]
        public string Id { get; set; }
        [DataMember(Name = "role")]
        public string Role { get; set; }
        [DataMember(Name = "type")]
        public string Type { get; set; }
    }

    [Serializable]
    [DataContract]
    public sealed class Owner : GoogleItemBase
    {
        [DataMember(Name = "displayName")]
        public string DisplayName { get; set; }
        [DataMember(Name = "emailAddress")]
        public string EmailAddress { get; set; }
        [DataMember(Name = "permissionId")]
        public string PermissionId { get; set; }
        /// <summary>
        /// Nullable, so a field missing from the JSON stays null instead of reading as false.
        /// </summary>
        [DataMember(Name = "isAuthenticatedUser")]
        public bool? IsAuthenticatedUser { get; set; }
    }

    public sealed class OwnerCollection : GoogleCollectionBase<Owner> { }

    [Serializable]
    [DataContract]
    public sealed class ImageMetaData : GoogleItemBase
    {
        [DataMember(Name = "width")]
        public int? Width { get; set; }
        [DataMember(Name = "height")]
        public int? Height { get; set; }
        [DataMember(Name = "rotation")]
        public int? Rotation { get; set; }
        /// <summary>
        /// Kept as the raw string the service sends, not parsed.
        /// </summary>
        [DataMember(Name = "date")]
        public string Date { get; set; }
    }

    [Serializable]
    [DataContract]
    public sealed class ItemProperty : GoogleItemBase
    {
        [DataMember(Name = "key")]
        public string Key { get; set; }
        [DataMember(Name = "value")]
        public string Value { get; set; }
        [DataMember(Name = "visibility")]
        public string Visibility { get; set; }
    }

    public sealed class ItemPropertyCollection : GoogleCollectionBase<ItemProperty> { }

    /// <summary>
    /// The "labels" of a file.
    /// </summary>
    [Serializable]
    [DataContract]
    public sealed class LabelCollection : GoogleItemBase
    {
        /// <summary>
        /// Despite the class name, this is a set of flag fields, not a list; each flag is null when
        /// the answer omits it.
        /// </summary>
        [DataMember(Name = "starred")]
        public bool? Starred { get; set; }
        [DataMember(Name = "hidden")]
        public bool? Hidden { get; set; }
        /// <summary>
        /// GetFiles filters on the same flag in its query (trashed=false).
        /// </summary>
        [DataMember(Name = "trashed")]
        public bool? Trashed { get; set; }
        [DataMember(Name = "restricted")]
        public bool? Restricted { get; set; }
        [DataMember(Name = "viewed")]
        public bool? Viewed { get; set; }
    }

    [Serializable]
    [DataContract]
    public sealed class IndexableText : GoogleItemBase
    {
        [DataMember(Name = "text")]
        public string Text { get; set; }
    }

    #endregion

    /// <summary>
    /// Google Drive (API v2) signed in through OAuth 2: lists a folder, reads, uploads and deletes
    /// files and makes folders. Files and folders are given by id ("root" is the top folder).
    /// </summary>
    [DesignTimeVisible(true)]
    [ToolboxBitmap(typeof(GoogleDrive))]
    public class GoogleDrive : CloudOAuthBase
    {
        /// <summary>
        /// Marks a folder: CreateFolder sends it, and IsFolder compares against it.
        /// </summary>
        private const string FolderMimeType = "application/vnd.google-apps.folder";

        /// <summary>
        /// Where file contents are uploaded; the other requests go to Url.
        /// </summary>
        protected string UploadUrl = "https://www.googleapis.com/upload/drive/v2/files";

        public GoogleDrive()
        {
            var scopes = new ScopeCollection { "https://www.googleapis.com/auth/drive" };
            // Scopes are joined with "+" when the scope text is rendered.
            scopes.ScopeSeparator = "+";
            // Sign-in parameters go both into the query string and into the request body.
            var location = OAuthRenderLocation.QueryString | OAuthRenderLocation.Content;
            // Each parameter is tagged with the OAuth step it belongs to, so client_id and
            // redirect_uri appear twice: once for the authorization request and once for the
            // code-for-token exchange. Only the Authorization entry goes into a header, carrying
            // the bearer token on API calls.
            var inParams = new OAuthInitParamCollection
            {
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.Authentication, location)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.Authentication, location)},
                {"response_type", new OAuthInitParam("", "code", OAuthRequestSteps.Authentication, location)},
                {"access_type", new OAuthInitParam("", "offline", OAuthRequestSteps.Authentication, location)},
                {"scope", new OAuthInitParam("", "{SCOPETEXT}", OAuthRequestSteps.Authentication, location)},
                {"code", new OAuthInitParam("", "{VALUE:code}", OAuthRequestSteps.GetAuthTokens, location)},
                {"client_id", new OAuthInitParam("", "{APPLICATION_KEY}", OAuthRequestSteps.GetAuthTokens, location)},
                {"client_secret", new OAuthInitParam("", "{APPLICATION_SECRET}", OAuthRequestSteps.GetAuthTokens, location)},
                {"redirect_uri", new OAuthInitParam("", "{CALLBACKURL}", OAuthRequestSteps.GetAuthTokens, location)},
                {"grant_type", new OAuthInitParam("", "authorization_code", OAuthRequestSteps.GetAuthTokens, location)},
                {"Authorization", new OAuthInitParam("", "Bearer {access_token}", OAuthRequestSteps.AuthenticationHeaderRequest, OAuthRenderLocation.Header)}
            };
            _authenticator = new OAuth(this, OAuthVersion.V2, inParams, scopes);
            Authenticator.CallBackUrl = "http://127.0.0.1/";
            Authenticator.AuthorizationUrl = "https://accounts.google.com/o/oauth2/auth";
            // The token exchange is done by InternalBeforeGetOAuth rather than by the
            // authenticator itself.
            Authenticator.BeforeGetAuthTokens += InternalBeforeGetOAuth;
            // Base for relative paths such as "files/" + id used by the file methods.
            Url = "https://www.googleapis.com/drive/v2/";
        }

        #region OAuth

        /// <summary>
        /// Posts the form-encoded request to the token endpoint and parses the JSON answer. No
        /// Authorization header is sent, because this call is what obtains the token.
        /// </summary>
        private OAuthToken GetToken(string tokenRequest)
        {
            return JsonComponentUtil.LoadFromJson<OAuthToken>(Post("https://accounts.google.com/o/oauth2/token", tokenRequest,
                new HttpRequestInfo { DontSendAuthorization = true, ContentType = "application/x-www-form-urlencoded" }));
        }

        /// <summary>
        /// Receives the token request as url. Its first character is dropped and the rest is sent
        /// as the form body. Setting handled tells the authenticator that the tokens are already
        /// stored.
        /// </summary>
        protected void InternalBeforeGetOAuth(object sender, string url, ref bool handled)
        {
            OAuthToken token = GetToken(url.Substring(1));
            ((OAuth)sender).Values["access_token"] = token.AccessToken;
            ((OAuth)sender).Values["refresh_token"] = token.RefreshToken;
            ((OAuth)sender).Values["expires_in"] = token.ExpiresIn.ToString();
            handled = true;
        }

        /// <summary>
        /// The refresh answer has no refresh token, so the stored one stays.
        /// </summary>
        protected override bool InternalRefreshAccess()
        {
            try
            {
                // Form fields of a refresh-token grant, built from the application's key and
                // secret and the stored refresh token.
                var args = new RequestParameters
                {
                    ["client_id"] = Authenticator.OAuthApplication.Key,
                    ["client_secret"] = Authenticator.OAuthApplication.Secret,
                    ["refresh_token"] = Authenticator.GetValues("refresh_token"),
                    ["grant_type"] = "refresh_token"
                };
                OAuthToken token = GetToken(args.Text);
                Authenticator.Values["access_token"] = token.AccessToken;
                // Stored as text; an ExpiresIn of 3600 becomes "3600".
                Authenticator.Values["expires_in"] = token.ExpiresIn.ToString();
                return true;
            }
            catch
            {
                // Any failure, whether network or parsing, reports false instead of throwing.
                return false;
            }
        }

        #endregion

        #region Files

        /// <summary>
        /// A new request info for JSON bodies, created on every call.
        /// </summary>
        private HttpRequestInfo Json()
        {
            return new HttpRequestInfo { ContentType = "application/json" };
        }

        /// <summary>
        /// Parses a file resource, passing this drive along to the loader.
        /// </summary>
        private FileMetaData Load(string json)
        {
            return JsonComponentUtil.LoadFromJson<FileMetaData>(json, this);
        }

        /// <summary>
        /// Builds the metadata JSON for create and rename calls. For example, Body("a.txt", null,
        /// "root") gives a title and one parent with id "root"; a null parentId leaves the parents
        /// unset.
        /// </summary>
        private static string Body(string title, string mimeType, string parentId)
        {
            var data = new FileMetaData { Title = title, MimeType = mimeType };
            if (parentId != null)
                data.FileParents = new FileParentCollection { new FileParent { Id = parentId } };
            return JsonComponentUtil.GetJsonFrom(data);
        }

        /// <summary>
        /// The files and folders in a folder (not those in the trash), all pages.
        /// </summary>
        public FilesMetaDataCollection GetFiles(string folderId = "root")
        {
            var files = new FilesMetaDataCollection();
            // The q filter is URL-encoded; folder "root" gives 'root' in parents and
            // trashed=false. Only direct children of the folder match.
            string query = "files?maxResults=1000&q=" + Tools.UrlEncode("'" + folderId + "' in parents and trashed=false");
            string pageToken = null;
            // Follows nextPageToken until none comes back. At up to 1000 items a page, 2500 items
            // would take three requests.
            do
            {
                FileList page = JsonComponentUtil.LoadFromJson<FileList>(Get(query + (pageToken == null ? "" : "&pageToken=" + Tools.UrlEncode(pageToken))), this);
                if (page.Items != null)
                    foreach (FileMetaData file in page.Items)
                    {
                        // Each file is linked to the collection, so its GoogleDrive lookup walks
                        // from file to collection to drive.
                        files.Add(file);
                        ((ICloudComponent)file).Parent = files;
                    }
                pageToken = page.NextPageToken;
            } while (!string.IsNullOrEmpty(pageToken));
            ((ICloudComponent)files).Parent = this;
            return files;
        }

        public FileMetaData GetFile(string fileId)
        {
            // fileId is put into the path as given, without URL encoding.
            return Load(Get("files/" + fileId));
        }

        public bool IsFolder(FileMetaData file)
        {
            // Only the folder MIME type counts here; any other type is treated as not a folder.
            return file.MimeType == FolderMimeType;
        }

        /// <summary>
        /// Writes the file's content into stream (files with a download link only; Google
        /// documents have export links instead).
        /// </summary>
        public void Download(FileMetaData file, Stream stream)
        {
            // Checked first, so a file without content raises NotSupportedException before any
            // request is made.
            if (string.IsNullOrEmpty(file.DownloadUrl))
                throw new NotSupportedException("The file has no content to download: " + file.Title);
            Get(file.DownloadUrl, stream);
        }

        /// <summary>
        /// Stores the content as a new file, then names it and puts it into the folder.
        /// </summary>
        public FileMetaData Upload(string folderId, string title, Stream stream, string mimeType = "application/octet-stream")
        {
            // Collects the upload answer as text for parsing.
            var response = new CloudStringStream();
            // The first request sends only the bytes, with mimeType as the Content-Type; the
            // metadata follows in a second request.
            Post(UploadUrl + "?uploadType=media", stream, response, new HttpRequestInfo { ContentType = mimeType });
            FileMetaData file = Load(response.StringData);
            // The second request, a PUT on the new file's id, sets the title and the parent
            // folder, and its answer is the one returned. If it throws, the content sent by the
            // first request is not cleaned up here.
            return Load(Put("files/" + file.Id, Body(title, null, folderId), Json()));
        }

        /// <summary>
        /// Replaces the content of an existing file.
        /// </summary>
        public FileMetaData Update(string fileId, Stream stream, string mimeType = "application/octet-stream")
        {
            var response = new CloudStringStream();
            // Same media upload as in Upload, but a PUT on the existing id; only content is sent,
            // no metadata.
            Put(UploadUrl + "/" + fileId + "?uploadType=media", stream, response, new HttpRequestInfo { ContentType = mimeType });
            return Load(response.StringData);
        }

        public FileMetaData CreateFolder(string parentId, string title)
        {
            // A POST to files with the folder MIME type creates the folder; a null parentId sends
            // no parent.
            return Load(Post("files", Body(title, FolderMimeType, parentId), Json()));
        }

        /// <summary>
        /// Deletes the file or folder for good (it does not go to the trash).
        /// </summary>
        public void DeleteFile(string fileId)
        {
            // Sent with an empty body; the JSON content type is just the shared request setting.
            Delete("files/" + fileId, "", Json());
        }

        #endregion

        #region Open / Close

        /// <summary>
        /// A true result from OnBeforeOpen counts as opened and skips the OAuth step, without
        /// setting _active. Otherwise, a successful base.OpenInit marks the drive active and raises
        /// OnAfterOpen.
        /// </summary>
        protected override bool OpenInit()
        {
            if (OnBeforeOpen()) return true;
            if (base.OpenInit())
            {
                _active = true;
                OnAfterOpen();
                return true;
            }
            return false;
        }

        public override void Open()
        {
            try
            {
                // A drive that cannot open, or one already active, returns early.
                if (CantOpen) return;
                BeginOpen();
                if (Active) return;
                // Also covers the case where OnBeforeOpen handled the open and OpenInit left
                // _active unset.
                if (OpenInit())
                    _active = true;
            }
            finally
            {
                // Runs on every exit, including the early returns and exceptions.
                EndOpen();
            }
        }

        #endregion
    }
}
