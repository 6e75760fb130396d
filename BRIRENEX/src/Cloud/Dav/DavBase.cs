/*
 * Provides the generic WebDAV layer the CardDAV client builds on. DavBase sends PROPFIND and
 * REPORT queries with a Depth header and returns each response body as a string. It also maps the
 * storage base's file operations onto PUT, DELETE, MKCOL, COPY and MOVE. DavItem keeps each
 * resource's document in a vFormat object and writes it into a fresh string stream whenever its
 * text is read or it is uploaded. DavFolder links a collection to the folder collection that owns
 * it, and CardDav calls LoadPricipalAddress while Url is still the configured address.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using BRIRENEX.Cloud.Authentication;
using BRIRENEX.Cloud.Base;
using BRIRENEX.vFormats;

namespace BRIRENEX.Cloud.Dav
{
    public class DavOptions : CloudOptions
    {
    }

    /// <summary>
    /// Value of the Depth header: the resource only, its members too, or the whole tree.
    /// </summary>
    public enum HttpDepth
    {
        Zero = 0,
        One = 1,
        /// <summary>
        /// This is sent as the text "infinity" rather than its number, while Zero and One go out as
        /// "0" and "1".
        /// </summary>
        Infinity = 2
    }

    /// <summary>
    /// Where the server is: the UrlAddress given, or a known provider's address.
    /// </summary>
    public enum DavServiceProvider
    {
        Url,
        Yahoo,
        Apple
    }

    /// <summary>
    /// Calendar component kinds a calendar collection accepts.
    /// </summary>
    [Flags]
    public enum vComponents
    {
        /// <summary>
        /// The values combine as flags; for example, VEvent | VTodo = 3 marks a collection that
        /// takes both events and tasks.
        /// </summary>
        None = 0,
        VEvent = 1,
        VTodo = 2,
        VJournal = 4,
        VFreeBusy = 8
    }

    /// <summary>
    /// A resource of a DAV collection holding one vCard or vCalendar document; StringData is the
    /// document text.
    /// </summary>
    public abstract class DavItem<TvFormat, TItemType> : CloudOAuthStorageItemBase<TItemType>
        where TvFormat : vFormat
        where TItemType : DavItem<TvFormat, TItemType>
    {
        /// <summary>
        /// This is the parsed document, and StringData and the stream methods read and write
        /// through it.
        /// </summary>
        protected TvFormat _vFormat;

        protected DavItem(object parent)
            : base(parent)
        {
        }

        public TvFormat vFormat
        {
            get { return _vFormat; }
            set { _vFormat = value; }
        }

        public override string StringData
        {
            get
            {
                // The current document is written out on every read, so edits made through vFormat
                // show up in the returned text.
                SaveToStream();
                return ((CloudStringStream)_contentStream).StringData;
            }
            set
            {
                // Setting text replaces the content stream and parses it into the existing vFormat
                // object.
                _contentStream = new CloudStringStream { StringData = value };
                LoadFromStream();
            }
        }

        /// <summary>
        /// Writes the document into a new content stream (an upload disposes the one it sends).
        /// </summary>
        protected override void SaveToStream()
        {
            // A new stream is made on each call, so a stream already handed to an upload is never
            // written to again.
            _contentStream = new CloudStringStream();
            _vFormat.SaveToStream(_contentStream);
            // The stream is rewound so the next reader starts at the beginning.
            _contentStream.Position = 0;
        }

        protected override void LoadFromStream()
        {
            _vFormat.LoadFromStream(_contentStream);
        }

        public override Stream Upload()
        {
            // This brings the content stream up to date with the document before the base upload
            // sends it.
            SaveToStream();
            return base.Upload();
        }

        public override Stream Edit()
        {
            SaveToStream();
            return base.Edit();
        }
    }

    public abstract class DavItemCollection<TItemType, TvFormat> : CloudStorageItemCollectionBase<TItemType>
        where TItemType : DavItem<TvFormat, TItemType>
        where TvFormat : vFormat
    {
        protected DavItemCollection(object parent)
            : base(parent)
        {
        }

        protected DavItemCollection()
        {
        }
    }

    /// <summary>
    /// A calendar or address book collection on the server.
    /// </summary>
    public abstract class DavFolder<TItemType, TFolderType, TvFormat> : CloudStorageFolderBase
        where TItemType : DavItem<TvFormat, TItemType>
        where TFolderType : DavFolder<TItemType, TFolderType, TvFormat>
        where TvFormat : vFormat
    {
        protected DavFolder(CloudStorageFolderCollection<TFolderType> collection)
        {
            // Both point at the owning collection, and CardDavCard casts Collection back to reach
            // the CardDav client through that collection's Parent.
            Collection = collection;
            Parent = collection;
        }

        public DavItemCollection<TItemType, TvFormat> Items { get; set; }
    }

    /// <summary>
    /// WebDAV client (basic authentication): PROPFIND/REPORT queries with a Depth header, and
    /// GET, PUT, DELETE, MKCOL, COPY and MOVE on resources.
    /// </summary>
    public abstract class DavBase<TItemType> : CloudStorageBase<TItemType, CloudStorageFolderBase>
        where TItemType : CloudStorageItemBase
    {
        /// <summary>
        /// Flat list of the items from the selected folders, rebuilt by FillItems.
        /// </summary>
        protected List<TItemType> _items = new List<TItemType>();

        protected DavBase()
        {
            ((ICloudBase)this).Authenticator = new BasicAuthentication(this);
            // Credentials are sent on demand, using basic authentication.
            _authenticationType = AuthenticationType.Basic;
            _authenticationRequired = AuthenticationRequired.OnDemand;
            // Default body type for requests; DavRequest builds its own request info with the same
            // type.
            RequestInfo.ContentType = "text/xml; charset=utf-8";
        }

        /// <summary>
        /// All items of the selected folders.
        /// </summary>
        public List<TItemType> Items
        {
            get { return _items; }
        }

        public string DavContentType { get; set; }

        public DavServiceProvider DavServiceProvider { get; set; }

        public string UrlAddress { get; set; }

        /// <summary>
        /// The current user's principal URL, found by LoadPricipalAddress.
        /// </summary>
        public string PrincipalAddress { get; protected set; }

        /// <summary>
        /// Rebuilds Items from the folders; CardDav clears the list and adds the items of each
        /// selected address book.
        /// </summary>
        protected internal abstract void FillItems();

        /// <summary>
        /// Drops the items the server deleted.
        /// </summary>
        public abstract void CleanUp();

        protected virtual void DispatchDefaults(string xmlData)
        {
        }

        /// <summary>
        /// Asks the server for current-user-principal; without one the current Url is the
        /// principal.
        /// </summary>
        protected void LoadPricipalAddress()
        {
            // Depth zero asks only about Url itself.
            string response = PropFind(Url, "<?xml version=\"1.0\" encoding=\"utf-8\"?><D:propfind xmlns:D=\"DAV:\"><D:prop><D:current-user-principal /></D:prop></D:propfind>", HttpDepth.Zero);
            // This is set before parsing, so an empty reply, or one without
            // current-user-principal, leaves the current Url as the principal.
            PrincipalAddress = Url;
            if (string.IsNullOrEmpty(response)) return;
            var doc = new XmlDocument();
            // A non-empty reply that is not well-formed XML throws here and leaves
            // PrincipalAddress at Url.
            doc.LoadXml(response);
            // If several non-empty hrefs appear, the last one read wins.
            foreach (XmlNode node in doc.GetElementsByTagName("current-user-principal", "DAV:"))
                foreach (XmlNode href in node.ChildNodes)
                    if (href.LocalName == "href" && !string.IsNullOrEmpty(href.InnerText))
                        PrincipalAddress = href.InnerText;
        }

        public string PropFind(string url, string request, HttpDepth depth)
        {
            return DavRequest("PROPFIND", url, request, depth);
        }

        public string PropFind(string url, string request, int depth)
        {
            // The int is cast straight to the enum, so 0, 1 and 2 map to Zero, One and Infinity.
            return PropFind(url, request, (HttpDepth)depth);
        }

        public string Report(string url, string request, HttpDepth depth)
        {
            return DavRequest("REPORT", url, request, depth);
        }

        public string Report(string url, string request, int depth)
        {
            return Report(url, request, (HttpDepth)depth);
        }

        private string DavRequest(string method, string url, string request, HttpDepth depth)
        {
            // A new request info for each call keeps the Depth header off the shared RequestInfo
            // and out of other requests.
            var requestInfo = new HttpRequestInfo { ContentType = "text/xml; charset=utf-8" };
            requestInfo.Headers["Depth"] = depth == HttpDepth.Infinity ? "infinity" : ((int)depth).ToString();
            var requestStream = new CloudStringStream { StringData = request };
            var responseStream = new CloudStringStream();
            DoRequest(method, url, requestStream, responseStream, requestInfo);
            // The whole response body comes back as one string for the XML dispatch methods to
            // parse.
            return responseStream.StringData;
        }

        private void Send(string method, string path, Stream content, HttpRequestInfo requestInfo = null)
        {
            // The response body is read into a throwaway stream and discarded.
            DoRequest(method, path, content, new CloudStringStream(), requestInfo);
        }

        private HttpRequestInfo Destination(string target)
        {
            var requestInfo = new HttpRequestInfo();
            // The target is merged with the current Url to form the Destination header.
            requestInfo.Headers["Destination"] = MergerPath(Url, target);
            // "T" lets COPY and MOVE replace a resource that already exists at the target.
            requestInfo.Headers["Overwrite"] = "T";
            return requestInfo;
        }

        public override bool CopyTo(string source, string target)
        {
            Send("COPY", source, null, Destination(target));
            // Returns true without looking at the response.
            return true;
        }

        public override bool MoveTo(string source, string target)
        {
            Send("MOVE", source, null, Destination(target));
            return true;
        }

        public override bool DownloadFrom(string path, Stream stream)
        {
            Get(path, stream, null);
            return true;
        }

        public override bool UploadTo(string path, Stream stream)
        {
            // PUT carries DavContentType, which is the vCard type for CardDav.
            Send("PUT", path, stream, new HttpRequestInfo { ContentType = DavContentType });
            return true;
        }

        public override bool Edit(string path, Stream stream)
        {
            return UploadTo(path, stream);
        }

        public override bool DeleteFile(string path)
        {
            Send("DELETE", path, null);
            return true;
        }

        public override bool CreateDir(string path)
        {
            Send("MKCOL", path, null);
            return true;
        }

        public override bool RemoveDir(string path)
        {
            // A collection is removed with the same DELETE request as a file.
            return DeleteFile(path);
        }

        public override ShareResult GetShare(string id, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            throw new NotSupportedException("WebDAV has no shared links");
        }

        public override ShareResult GetShare(CloudStorageItemBase item, ShareVisibility visibility = ShareVisibility.Public, int shareValidityInMinutes = 3600)
        {
            throw new NotSupportedException("WebDAV has no shared links");
        }

        /// <summary>
        /// Items are listed per folder (the folders' Items), not by path.
        /// </summary>
        public override CloudStorageItemCollectionBase<TItemType> GetList(string path)
        {
            throw new NotSupportedException("List the items of a folder instead");
        }

        public override TItemType Copy(TItemType itemSource, string target)
        {
            CopyTo(itemSource.Referer, target);
            // The source item is returned unchanged, and its Referer still names the source, not
            // the copy.
            return itemSource;
        }

        public override TItemType Move(TItemType itemSource, string target)
        {
            MoveTo(itemSource.Referer, target);
            // The item's Referer becomes the target string as passed, not merged with Url as it is
            // in the Destination header.
            itemSource.Referer = target;
            return itemSource;
        }

        public override TItemType Download(TItemType item)
        {
            // The response body is written into the item's LoadStream.
            DownloadFrom(item.Referer, item.LoadStream);
            return item;
        }

        /// <summary>
        /// A new item's Referer is its bare file name ("42.vcf"): the resource goes into the
        /// item's folder, and the item keeps that path.
        /// </summary>
        private static string InFolder(TItemType item)
        {
            // For example, Referer "42.vcf" in a folder with Referer R becomes MergerPath(R,
            // "42.vcf"). A Referer that already contains '/', or an item with no folder, is left
            // as it is.
            if (item.Referer.IndexOf('/') < 0 && item.ParentFolder != null)
                item.Referer = MergerPath(item.ParentFolder.Referer, item.Referer);
            // Since Referer is rewritten, later uploads or deletes of the same item skip the
            // merge.
            return item.Referer;
        }

        public override TItemType Upload(TItemType item)
        {
            // The item's LoadStream is sent as the PUT body.
            UploadTo(InFolder(item), item.LoadStream);
            return item;
        }

        public override TItemType Edit(TItemType item)
        {
            // Editing a DAV resource means a whole-resource PUT, the same as an upload.
            return Upload(item);
        }

        public override TItemType CreateDir(TItemType item)
        {
            // MKCOL uses the Referer as given, without InFolder.
            CreateDir(item.Referer);
            return item;
        }

        public override TItemType CreateRootDir(string folderName)
        {
            throw new NotSupportedException("Collections are created with CreateDir(path)");
        }

        public override TItemType RemoveDir(TItemType item)
        {
            RemoveDir(item.Referer);
            return item;
        }

        public override TItemType DeleteFile(TItemType item)
        {
            // This deletes at the same folder-relative path that an upload of a bare-named item
            // would use.
            DeleteFile(InFolder(item));
            return item;
        }
    }
}
