/*
 * Declares the contract for media files: classing a path by type, handling WPF drag-and-drop,
 * building thumbnails and scaled image bytes or frames, reading metadata, and opening or exporting
 * files. Two of its methods take configuration as a per-call argument.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Media.Imaging;

namespace Fenvalix.Common
{
    public interface IMediaService
    {
        /// <summary>
        /// Nullable, so it can hold no export option at all; any reader must handle null.
        /// </summary>
        EMediaExportOption? MediaCopyAction { get; set; }
        EMediaType DetermineMediaType(string path); //determines whether it's a PDF, Image or other file type, based on file extension 
        EMediaViewTypes DetermineType(string path);
        void ProcessDragEnter(DragEventArgs e);
        void ProcessDragOver(DragEventArgs e);
        void ProcessDragDrop(DragEventArgs e, EMediaOwnerType ownerType);
        bool FileExists(string path);
        /// <summary>
        /// An implementation must assign all three out parameters whenever it returns normally, so
        /// callers always get a size and an error flag.
        /// </summary>
        byte[] CreateThumbnailBytes(string BitmapPath, EMediaType mediaType, out double Height, out double Width, out bool HadError);
        byte[] GetImageBytes(string BitmapPath, EMediaType mediaType, int largestEdge, out double Height, out double Width, out bool HadErrors);
        /// <summary>
        /// Unlike the byte methods, HadErrors is passed by ref. The caller must set it first, and
        /// it keeps that value unless the implementation writes to it.
        /// </summary>
        BitmapFrame GetBitmapFrame(String BitmapPath, EMediaType mediaType, int largestEdgeLength, ref bool HadErrors);
        /// <summary>
        /// Fully qualified because System.Windows, also imported here, has its own Size type.
        /// </summary>
        System.Drawing.Size GetThumbnailSize(byte[] thumbnail);
        FileMetaData ReadMetaData(string filePath);
        void DisplayFile(string filePath, EMediaType mediaType);
        string GetDefBrowserName();
        string GetDefaultBrowser();
        bool UseSystemViewerDefault(string path, IConfigService configSvc);
        bool SetMediaActions(IConfigService configSvc, EFileInterfaceType ExportFileType, string currentDbPath);
        string ProcessMediaExport(string mediaFilePath);
        string ProcessMediaExport(string mediaFileName, string mediaFolderPath);

    }
}
