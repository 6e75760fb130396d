using System;
using BRIRENEX.Common;

namespace BRIRENEX.Cloud.GoogleDrive {
	/// <summary>
	/// Defines file metadata.
	/// </summary>
	[System.Serializable]
	[System.Runtime.Serialization.DataContract]
	public class FileMetaData : FileMetaDataBase {
		/// <summary>
		/// ETag
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "etag")]
		public string ETag { get; set; }

		/// <summary>
		/// A link back to this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "selfLink")]
		public string SelfLink { get; set; }

		/// <summary>
		/// The MIME type of the file.
		/// </summary>	
		[System.Runtime.Serialization.DataMember(Name = "mimeType")]
		public string MimeType { get; set; }

		/// <summary>
		/// Create time for this file (formatted RFC 3339 timestamp).
		/// </summary>
		public DateTime CreatedDate { get => Utility.Iso8601ToDateTime(CreatedDateString); set {; } }
		/// <summary>
		/// The DateTime view is parsed from this string on every read. Its setter does nothing, so
		/// only the string is serialized and can be changed.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "createdDate")]
		public string CreatedDateString { get; set; }

		/// <summary>
		/// Last time this file was modified by the user (formatted RFC 3339 timestamp).
		/// </summary>
		public DateTime ModifiedByMeDate { get => Utility.Iso3339ToDateTime(ModifiedByMeDateString); set {; } }
		/// <summary>
		/// ModifiedByMeDate is parsed from this string with the RFC 3339 parser, while CreatedDate
		/// uses the ISO 8601 one. Assigning to the DateTime view has no effect.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "modifiedByMeDate")]
		public string ModifiedByMeDateString { get; set; }

		/// <summary>
		/// A link for downloading the content of the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "downloadUrl")]
		public string DownloadUrl { get; set; }

		/// <summary>
		/// The user's roles on the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "userPermission")]
		public UserPermission UserPermission { get; set; }

		/// <summary>
		/// The filename extension.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "fileExtension")]
		public string FileExtension { get; set; }

		/// <summary>
		/// The MD5 checksum for the content of the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "md5Checksum")]
		public string MD5Checksum { get; set; }

		/// <summary>
		/// The size of the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "fileSize")]
		public string FileSize { get; set; }

		/// <summary>
		/// A link to open the file in a relevant Google editor or viewer.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "alternateLink")]
		public string AlternateLink { get; set; }

		/// <summary>
		/// A link for embedding the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "embedLink")]
		public string EmbedLink { get; set; }

		/// <summary>
		/// Time at which this file was shared with the user (formatted RFC 3339 timestamp).
		/// </summary>
		public DateTime SharedWithMeDate { get => Utility.Iso3339ToDateTime(SharedWithMeDateString); set {; } }
		/// <summary>
		/// Same rule: the DateTime view SharedWithMeDate is read-only in effect and derived from
		/// this string.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "sharedWithMeDate")]
		public string SharedWithMeDateString { get; set; }

		/// <summary>
		/// Gets or sets returns the exportLinks
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "exportLinks")]
		public Object ExportLinks { get; set; }

		/// <summary>
		/// The original filename of the uploaded content if available, or else the original value of 
		/// the title field.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "originalFilename")]
		public string OriginalFileName { get; set; }

		/// <summary>
		/// The number of quota bytes used by this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "quotaBytesUsed")]
		public string QuotaBytesUsed { get; set; }

		/// <summary>
		/// Name(s) of the owner(s) of this file. For files with more than one owner, this is still the name 
		/// of the first owner.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "ownerNames")]
		public StringList OwnerNames { get; set; }

		/// <summary>
		/// The last user to modify this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "lastModifyingUser")]
		public Owner LastModifyingUser { get; set; }

		/// <summary>
		/// Name of the last user to modify this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "lastModifyingUserName")]
		public string LastModifyingUserName { get; set; }

		/// <summary>
		/// Whether the file can be edited by the current user.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "editable")]
		public bool? Editable { get; set; }

		/// <summary>
		/// Whether users with writer permission can share the file with other users.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "writersCanShare")]
		public bool? WritersCanShare { get; set; }

		/// <summary>
		/// A link to the file's thumbnail.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "thumbnailLink")]
		public string ThumbnailLink { get; set; }

		/// <summary>
		/// Last time this file was viewed by the user (formatted RFC 3339 timestamp).
		/// </summary>
		public DateTime LastViewedByMeDate { get => Utility.Iso3339ToDateTime(LastViewedByMeDateString); set {; } }
		/// <summary>
		/// LastViewedByMeDate is derived from this string, and its setter does nothing.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "lastViewedByMeDate")]
		public string LastViewedByMeDateString { get; set; }

		/// <summary>
		/// A link for downloading the content of the file in a browser using cookie based authentication. 
		/// In cases where the content is shared publicly, the content can be downloaded without any 
		/// credentials.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "webContentLink")]
		public string WebContentLink { get; set; }

		/// <summary>
		/// Whether the file has been explicitly trashed, as opposed to recursively trashed.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "explicitlyTrashed")]
		public bool? ExplicitlyTrashed { get; set; }

		/// <summary>
		/// Metadata about image media. This will only be present for image types, and its contents will 
		/// depend on what can be parsed from the image content.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "imageMediaMetadata")]
		public ImageMetaData ImageMediaMetadata { get; set; }

		/// <summary>
		/// A link for opening the file in a relevant Google editor or viewer in a browser.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "webViewLink")]
		public string WebViewLink { get; set; }

		/// <summary>
		/// A link to the file's icon.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "iconLink")]
		public string IconLink { get; set; }

		/// <summary>
		/// Whether the file has been shared.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "shared")]
		public bool? Shared { get; set; }

		/// <summary>
		///  	The list of owners for this file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "owners")]
		public OwnerCollection Owners { get; set; }

		/// <summary>
		/// Whether the file's app data contents are currently restricted.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "appDataContents")]
		public bool? AppDataContents { get; set; }

		/// <summary>
		/// A map of the id of each of the user's apps to a link to open this file with that app. Only populated when the drive.apps.readonly scope is used.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "openWithLinks")]
		public Object OpenWithLinks { get; set; }

		/// <summary>
		/// If the file is editable by the current user, the preferred action on the file.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "defaultOpenWithLink")]
		public string DefaultOpenWithLink { get; set; }

		/// <summary>
		/// The ID of the file's head revision, if available.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "headRevisionId")]
		public string HeadRevisionId { get; set; }

		/// <summary>
		/// Whether the file can be copied by the current user.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "copyable")]
		public bool? Copyable { get; set; }

		/// <summary>
		/// A collection of arbitrary key-value pairs that are visible to all apps.
		/// </summary>
		[System.Runtime.Serialization.DataMember(Name = "properties")]
		public ItemPropertyCollection Properties { get; set; }
	}
}
