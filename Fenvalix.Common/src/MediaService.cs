/*
 * Handles media attached to records. During an export it either keeps each media path as it is or
 * copies the file into a chosen folder and rewrites the path. Elsewhere it classifies files by
 * extension, picks WPF drag-and-drop effects, posts dropped files or URLs as messages, and opens
 * files or URLs in outside programs. SetMediaActions must run before either ProcessMediaExport
 * overload, because it fills the copy mode and the two folder fields those overloads read.
 * Thumbnails are built by GetBitmapFrame, whose result CreateThumbnailBytes and GetImageBytes
 * encode to BMP bytes; for pictures it first calls GetImageDimensions for size and EXIF
 * orientation, and for PDFs, word-processing files and spreadsheets it renders the first page
 * through DevExpress. The dialog service sits in a static field set by the constructor, and two
 * instance fields carry error state between GetBitmapFrame and the rich-text event handlers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media.Imaging;
using System.IO;
using System.Drawing.Imaging;
using System.Drawing;
using System.Runtime.InteropServices;
using DevExpress.XtraRichEdit;
using DevExpress.XtraPrinting;
using DevExpress.Pdf;
using DevExpress.Spreadsheet;
using System.Diagnostics;
using System.Windows.Media;
using DevExpress.XtraPrintingLinks;
using DevExpress.Mvvm;
using System.Windows.Threading;
using Microsoft.Win32;

namespace Fenvalix.Common
{
    /// <summary>
    /// Implements IMediaService with mutable per-export state, so one instance serves one export
    /// setup at a time. Every constructor call overwrites the static _DialogService, so all
    /// instances and the static helpers report through whichever service was passed most recently.
    /// </summary>
    public class MediaService : IMediaService
    {
        /// <summary>
        /// Copy mode for the current export. It stays null until SetMediaActions runs. While it is
        /// null, or holds any value other than ByReference or CopyFile, both ProcessMediaExport
        /// overloads return an empty string.
        /// </summary>
        public EMediaExportOption? MediaCopyAction { get; set; }
        /// <summary>
        /// Destination folder for copied media. It may arrive from the options as a relative path;
        /// SetMediaActions resolves it against the database folder, and CopyMediaFile copies into
        /// whatever value it holds at export time.
        /// </summary>
        private string MediaCopyLocation;
        /// <summary>
        /// Path prefix that ProcessMediaExport writes into exported records, as opposed to
        /// MediaCopyLocation, which is where files physically go. It holds either the absolute copy
        /// folder or, for FHist exports, the tail beginning at "Media\". SetMediaActions clears it
        /// to "" at the start of each run.
        /// </summary>
        private string ExportMediaLocation = "";
        /// <summary>
        /// Takes the part of MediaCopyLocation from the first "Media\" onward, so
        /// "C:\Trees\Media\Photos\" yields "Media\Photos\". The match is case-sensitive and must
        /// lie past position 0. With no match, ExportMediaLocation keeps what it held: "" on the
        /// FHist absolute path, or the absolute folder after SetupAbsoluteMediaFolder. The folder
        /// is neither checked nor created here.
        /// </summary>
        private void SetupRelativeLocation(string absPath, EFileInterfaceType ExportFileType)
        {
            int i = MediaCopyLocation.IndexOf("Media\\");
            if (i > 0)
            {
                ExportMediaLocation = MediaCopyLocation.Substring(i);
            }
        }
        /// <summary>
        /// Validates MediaCopyLocation and, on success, also makes it the export prefix. There are
        /// three outcomes. A valid folder returns true. A failure with error text shows that text
        /// and returns false. A failure with no error text is treated as a folder that does not
        /// exist yet: the user is asked whether to create it, and "No" returns false.
        /// </summary>
        private bool SetupAbsoluteMediaFolder()
        {
            if (TextUtils.IsValidFolder(MediaCopyLocation, out string error))
            {
                TextUtils.FixDirectorySeparator(ref MediaCopyLocation);
                ExportMediaLocation = MediaCopyLocation;
                return true;
            }
            else
            {
                if (!string.IsNullOrEmpty(error))
                {
                    _DialogService.ShowErrorMessage("The folder path for copying media files is invalid. " + Environment.NewLine + error, "Folder Validation Error");
                    return false;
                }
                else
                {
                    if (
                            _DialogService.ShowYesNoMessage(
                                 "The folder to receive exported media does not exist." + Environment.NewLine +
                                 "(" + MediaCopyLocation + ")" + Environment.NewLine + "Create this folder?", "Media Export Issue")
                                )
                    {
                        // CreateDirectory also creates any missing parent folders. An exception
                        // from it is not caught here and propagates out of SetMediaActions.
                        Directory.CreateDirectory(MediaCopyLocation);
                        TextUtils.FixDirectorySeparator(ref MediaCopyLocation);
                        ExportMediaLocation = MediaCopyLocation;
                        return true;
                    }
                    return false;
                }
                
            }
        }
        /// <summary>
        /// Prepares the copy mode and folders from the configured options before an export, showing
        /// the options dialog when needed. Returns false when the user cancels the dialog or the
        /// copy folder cannot be validated or created. ByReference needs no folder work and returns
        /// true. currentDbPath must contain a directory part, because relative copy folders are
        /// resolved against it.
        /// </summary>
        public bool SetMediaActions(IConfigService configSvc, EFileInterfaceType ExportFileType, string currentDbPath)
        {
            MediaCopyAction = configSvc.GetOptions().MediaExportHandling;
            MediaCopyLocation = configSvc.GetOptions().DefaultExportMediaFolder;
            ExportMediaLocation = "";      
            // Base for the default media folder and for any relative copy folder. For a database
            // at C:\Trees\family.db this is C:\Trees.
            string rootDbFolder = Path.GetDirectoryName(currentDbPath);
            // The dialog opens when the option says to ask every time, or when copying is chosen
            // but no folder is configured. A stored ByReference choice, or CopyFile with a folder
            // set, skips the dialog.
            if (MediaCopyAction == EMediaExportOption.AskEachExport || (MediaCopyAction == EMediaExportOption.CopyFile && string.IsNullOrEmpty(MediaCopyLocation)))
            {
                if (string.IsNullOrEmpty(MediaCopyLocation))
                {
                    // Default suggestion passed to the dialog, for example C:\Trees\Media\ for the
                    // database above.
                    MediaCopyLocation = Path.Combine(rootDbFolder, "Media\\");
                }
                // This branch runs only for AskEachExport or CopyFile, so the second argument is
                // false here. On OK the dialog overwrites both MediaCopyAction and
                // MediaCopyLocation, which is why the CopyFile test below reads the field again
                // rather than the option.
                if (!EditMediaExportOptions(MediaCopyLocation, MediaCopyAction == EMediaExportOption.ByReference))
                {
                    return false;
                }
            }
            // Only copying needs a destination; ByReference skips straight to the final return
            // true.
            if (MediaCopyAction == EMediaExportOption.CopyFile)
            {
                    Directory.GetDirectoryRoot(MediaCopyLocation);
                    TextUtils.FixDirectorySeparator(ref MediaCopyLocation);
                    // For an absolute folder, FHist exports record only the "Media\" tail and
                    // leave the folder unchecked, while other export types get the validated
                    // absolute folder as the prefix. For FHist with a folder containing no
                    // "Media\", the prefix stays "" and exported records hold bare file names.
                    if (PathEx.IsPathFullyQualified(MediaCopyLocation))
                    {
                        if (ExportFileType == EFileInterfaceType.FHist)
                        {
                            SetupRelativeLocation(MediaCopyLocation, ExportFileType);
                        }
                        else
                        {
                            if (!SetupAbsoluteMediaFolder())
                            {
                                return false;
                            }
                        }
                        return true;
                    }
                    else
                    {
                        // Leading separators are removed so that Path.Combine treats the folder as
                        // relative; a rooted second argument would make Combine discard
                        // rootDbFolder. For example "\Media\Pics" becomes "Media\Pics" and then
                        // C:\Trees\Media\Pics.
                        while (MediaCopyLocation.StartsWith(Path.DirectorySeparatorChar.ToString()))
                        {
                            MediaCopyLocation = MediaCopyLocation.Substring(1, MediaCopyLocation.Length - 1);
                        }
                        MediaCopyLocation = Path.Combine(rootDbFolder, MediaCopyLocation);
                        // The resolved folder is validated, and possibly created, for every export
                        // type here. FHist then replaces the absolute prefix with its "Media\"
                        // tail when one is found.
                        if (SetupAbsoluteMediaFolder())
                        {
                            if (ExportFileType == EFileInterfaceType.FHist)
                            {
                                SetupRelativeLocation(MediaCopyLocation, ExportFileType);
                            }
                            return true;
                        }
                        return false;
                    }
            }
            return true;
        }
        /// <summary>
        /// Maps one media path to what the export should record. ByReference returns the path
        /// unchanged. CopyFile copies the file into MediaCopyLocation and returns the prefix joined
        /// with the file name, so C:\Pics\a.jpg with prefix "Media\" becomes "Media\a.jpg". A copy
        /// failure is reported by CopyMediaFile, but the rewritten path is still returned.
        /// </summary>
        public string ProcessMediaExport(string mediaFilePath)
        {
            if (MediaCopyAction != null)
            {
                string fileName, folderPath;
                switch (MediaCopyAction.Value)
                {
                    case EMediaExportOption.ByReference:
                        return mediaFilePath;
                    case EMediaExportOption.CopyFile:
                        {
                            fileName = Path.GetFileName(mediaFilePath);
                            folderPath = Path.GetDirectoryName(mediaFilePath);
                            CopyMediaFile(fileName, folderPath, MediaCopyLocation);
                            return Path.Combine(ExportMediaLocation, fileName);
                        }
                }
            }
            return "";
        }
        /// <summary>
        /// Variant for callers that hold the name and folder separately; it returns a folder rather
        /// than a full path. ByReference gives back the source folder. CopyFile copies the file and
        /// returns ExportMediaLocation, which the caller joins with the name itself.
        /// </summary>
        public string ProcessMediaExport(string mediaFileName, string mediaFolderPath)
        {
            if (MediaCopyAction != null)
            {
                string fileName, folderPath;
                switch (MediaCopyAction.Value)
                {
                    case EMediaExportOption.ByReference:
                        return mediaFolderPath;
                    case EMediaExportOption.CopyFile:
                        {
                            fileName = mediaFileName;
                            folderPath = mediaFolderPath;
                            CopyMediaFile(fileName, folderPath, MediaCopyLocation);
                            return ExportMediaLocation;
                        }
                }
            }
            return "";
        }
        /// <summary>
        /// Shows the modal export options dialog over the main window, seeded with copyLoc and
        /// isByRef. On OK, the reference option counts as chosen whenever its IsChecked is not
        /// false, so a null (indeterminate) state also selects ByReference. The location is taken
        /// from the text box as typed. Cancel returns false and leaves both fields untouched. Owner
        /// is cleared before Close in both branches.
        /// </summary>
        private bool EditMediaExportOptions(string copyLoc, bool isByRef)
        {
            MediaExportOptionsView d = new MediaExportOptionsView(copyLoc, isByRef);
            d.Owner = Application.Current.MainWindow;
            if (d.ShowDialog() == true)
            {
                MediaCopyAction = d.refBtn.IsChecked != false ? EMediaExportOption.ByReference : EMediaExportOption.CopyFile;
                MediaCopyLocation = d.MediaLoc.Text;
                d.Owner = null;
                d.Close();
                return true;
            }
            d.Owner = null;
            d.Close();
            return false;
        }
        /// <summary>
        /// Copies mediaFolderPath\mediaFilename to destFolderPath\mediaFilename, creating the
        /// destination folder first. An existing file of the same name is kept rather than
        /// overwritten, so two sources named a.jpg end up sharing the first copy. Any failure,
        /// including access or folder-creation errors, shows the same "not found" message, and the
        /// export carries on.
        /// </summary>
        private void CopyMediaFile(string mediaFilename, string mediaFolderPath, string destFolderPath)
        {
            string path1 = Path.Combine(mediaFolderPath, mediaFilename);
            string path2 = Path.Combine(destFolderPath, mediaFilename);
            try
            {
                Directory.CreateDirectory(destFolderPath);
                if (!File.Exists(path2)) File.Copy(path1, path2);
            }
            catch (Exception)
            {
                _DialogService.ShowErrorMessage($"File {mediaFilename} was not found in {mediaFolderPath}.  Copy skipped.",
                    "Media File Copy Failed");
            }
        }
        /// <summary>
        /// Chooses the built-in viewer for a path. Empty paths, missing non-URL files, URLs, audio,
        /// video and unrecognised types map to None. For example, an existing report.pdf gives
        /// PdfViewer and a missing one gives None.
        /// </summary>
        public EMediaViewTypes DetermineType(string path)
        {
            if (string.IsNullOrEmpty(path)) return EMediaViewTypes.None;
            EMediaType ft = DetermineMediaType(path);
            if (ft != EMediaType.URL && !FileExists(path)) return EMediaViewTypes.None;            
            switch (ft)
            {
                case EMediaType.Picture:
                    return EMediaViewTypes.ImageViewer;
                case EMediaType.URL:
                    return EMediaViewTypes.None;
                case EMediaType.PDF:
                    return EMediaViewTypes.PdfViewer;
                case EMediaType.Text:
                    return EMediaViewTypes.TextViewer;
                case EMediaType.EXCEL:
                    return EMediaViewTypes.SpreadsheetViewer;
                case EMediaType.Audio:
                case EMediaType.Video:
                case EMediaType.Other:
                default:
                    return EMediaViewTypes.None;
            }
        }
        /// <summary>
        /// Case-insensitive membership test, so "UniformResourceLocator" matches a format listed as
        /// "uniformresourcelocator". Returns false for an empty formats array.
        /// </summary>
        private bool SupportsDataType(string ftype, string [] formats)
        {
            ftype = ftype.ToLower();
            foreach(string fmt in formats)
            {
                if (ftype == fmt.ToLower())
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Sets e.Effects from the first matching payload kind, tested in order: file list, URL,
        /// text, then plain string. Files prefer Copy, then Link only when Link is the sole allowed
        /// effect, then Move. URLs prefer Link, then Copy, and refuse with None when only Move is
        /// left. Text uses Copy whenever Ctrl is held, even if the source did not offer Copy. When
        /// no branch applies, e.Effects keeps the value WPF gave it.
        /// </summary>
        public void ProcessDragEnter(DragEventArgs e)
        {
            DragDropEffects effects = e.AllowedEffects;
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects == DragDropEffects.Link) { e.Effects = DragDropEffects.Link; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.Move; }
            }
            else if (SupportsDataType("UniformResourceLocator", e.Data.GetFormats()) || SupportsDataType("UniformResourceLocatorW", e.Data.GetFormats()))
            {
                if (effects.HasFlag(DragDropEffects.Link)) { e.Effects = DragDropEffects.Link; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.None; }
            }
            else if (SupportsDataType(DataFormats.Text, e.Data.GetFormats()) || SupportsDataType(DataFormats.UnicodeText, e.Data.GetFormats()))
            {
                if (e.KeyStates.HasFlag(DragDropKeyStates.ControlKey)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects == DragDropEffects.Link) { e.Effects = DragDropEffects.Link; }
                else if (effects == DragDropEffects.Move) { e.Effects = DragDropEffects.Move; }
            }
            else if (e.Data.GetDataPresent(DataFormats.StringFormat))
            {
                // Any other string payload accepts every effect.
                e.Effects = DragDropEffects.All;
            }
        }
        /// <summary>
        /// Makes the same choice as ProcessDragEnter except in two branches: a file list never gets
        /// Link here, and a plain string gets Copy or Move rather than All. The drop handler
        /// repeats the DragEnter rules, not these, so the effect shown while hovering can differ
        /// from the one set on drop.
        /// </summary>
        public void ProcessDragOver(DragEventArgs e)
        {
            DragDropEffects effects = e.AllowedEffects;
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.Move; }
            }
            else if (SupportsDataType("UniformResourceLocator", e.Data.GetFormats()) || SupportsDataType("UniformResourceLocatorW", e.Data.GetFormats()))
            {
                if (effects.HasFlag(DragDropEffects.Link)) { e.Effects = DragDropEffects.Link; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.None; }
            }
            else if (SupportsDataType(DataFormats.Text, e.Data.GetFormats()) || SupportsDataType(DataFormats.UnicodeText, e.Data.GetFormats()))
            {
                if (e.KeyStates.HasFlag(DragDropKeyStates.ControlKey)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects == DragDropEffects.Link) { e.Effects = DragDropEffects.Link; }
                else if (effects == DragDropEffects.Move) { e.Effects = DragDropEffects.Move; }

            }
            else if (e.Data.GetDataPresent(DataFormats.StringFormat))
            {
                // Unlike enter and drop, a plain string payload during hover is limited to Copy or
                // Move.
                if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.Move; }
            }
        }
        /// <summary>
        /// Settles the drop effect with the same rules as ProcessDragEnter, then acts on the
        /// payload. A file list produces one AddNewMediaFileMessage per path; otherwise a text
        /// string starting with "http" produces one message. Messages go to Messenger.Default, so
        /// whichever view model has registered for them receives the new media. ownerType is passed
        /// through untouched.
        /// </summary>
        public void ProcessDragDrop(DragEventArgs e, EMediaOwnerType ownerType)
        {
            _ = e.Data.GetFormats();
            // Determine if this drop should be handled
            DragDropEffects effects = e.AllowedEffects;
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects == DragDropEffects.Link) { e.Effects = DragDropEffects.Link; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.Move; }
            }
            else if (SupportsDataType("UniformResourceLocator", e.Data.GetFormats()) || SupportsDataType("UniformResourceLocatorW", e.Data.GetFormats()))
            {
                if (effects.HasFlag(DragDropEffects.Link)) { e.Effects = DragDropEffects.Link; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Move)) { e.Effects = DragDropEffects.None; }
            }
            else if (SupportsDataType(DataFormats.Text, e.Data.GetFormats()) || SupportsDataType(DataFormats.UnicodeText, e.Data.GetFormats()))
            {
                if (e.KeyStates.HasFlag(DragDropKeyStates.ControlKey)) { e.Effects = DragDropEffects.Copy; }
                else if (effects.HasFlag(DragDropEffects.Copy)) { e.Effects = DragDropEffects.Copy; }
                else if (effects == DragDropEffects.Link) { e.Effects = DragDropEffects.Link; }
                else if (effects == DragDropEffects.Move) { e.Effects = DragDropEffects.Move; }
            }
            else if (e.Data.GetDataPresent(DataFormats.StringFormat))
            {
                e.Effects = DragDropEffects.All;
            }

            //Handle the files that were dragged
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] files;
                try
                {
                    // Reading the file list can raise COMException, which the message below links
                    // to paths over 260 characters. A payload that is not a string array fails the
                    // cast and lands in the general handler.
                    files = (string[])e.Data.GetData(DataFormats.FileDrop);
                }
                catch (COMException ex)
                {
                    LogUtil.LogException(ex);
                    string m1 = "Fenvalix could not accept the dropped item because it contained no data.";
                    string m2 = "This may be due to Windows not being able to drag/drop a file with a path length over 260 characters." +
                        Environment.NewLine + "Try using the 'Select File' button to locate the file and link to it.";
                    _DialogService.ShowNonCriticalExceptionMessage(m1, m2, ex.Message, false);
                    return;
                }
                catch (Exception ex)
                {
                    LogUtil.LogException(ex);
                    _DialogService.ShowNonCriticalExceptionMessage("An error occured during the drop operation.", "Contact Fenvalix Support", ex.Message, true);
                    return;
                }
                // An empty or null list only shows a warning; no message is sent.
                if (files == null || files.Length < 1)
                {
                    MessageBox.Show("No file path was being dragged.", "Media File Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }
                // Each path is sent even when DetermineType returns None, for example for a
                // missing file or an audio clip, so receivers must handle that view type.
                foreach (string f in files)
                {
                    AddNewMediaFileMessage msg = new AddNewMediaFileMessage()
                    {
                        FilePath = f, 
                        MediaType = DetermineType(f),
                        MediaOwnerType = ownerType
                    };
                    Messenger.Default.Send(msg); //Note that this needs to be routed back to the currently active ViewModel
                }
                return;
            }
            // The string is always read from the Text format, even when only the URL format
            // triggered this branch. A null or empty result leads to the warning below.
            if (e.Data.GetDataPresent(DataFormats.Text) || e.Data.GetDataPresent("uniformresourcelocatorw"))
            {
                string url = (string)e.Data.GetData(DataFormats.Text);
                if (string.IsNullOrEmpty(url) || !url.ToLower().StartsWith("http"))
                {
                    MessageBox.Show("Invalid item or invalid URL format.", "Media File Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                else
                {
                    AddNewMediaFileMessage msg = new AddNewMediaFileMessage()
                    {
                        FilePath = url,
                        MediaType = DetermineType(url),
                        MediaOwnerType = ownerType
                    };
                    Messenger.Default.Send(msg); //Note that this needs to be routed back to the currently active ViewModel
                    // Handled is set only for a successful URL drop; the file-list path returns
                    // without setting it.
                    e.Handled = true;
                    return;
                }
            }
        }
        /// <summary>
        /// Stores the dialog service in the static field, replacing any service stored by an
        /// earlier instance.
        /// </summary>
        public MediaService(IFenvalixDialogService dialogService)
        {
            _DialogService = dialogService;
        }
        public EMediaType DetermineMediaType(string path)
        {
            if (string.IsNullOrEmpty(path)) return EMediaType.Other;
            if (path.ToUpper().StartsWith("HTTP") || path.ToUpper().StartsWith("WWW.")) return EMediaType.URL;
            // Path.GetExtension keeps the dot and takes only the last one, so "x.JPG" gives ".JPG"
            // and "a.b.c" gives ".C".
            path = Path.GetExtension(path).ToUpper();
            switch (path)
            {
                case ".BMP":
                case ".JPG":
                case ".JPEG":
                case ".GIF":
                case ".PNG":
                case ".TIF":
                case ".TIFF":
                case ".WMF":
                case ".AVIF":
                case ".HEIC":
                    return EMediaType.Picture;

                case ".PDF":
                    return EMediaType.PDF;

                case ".DOC":
                case ".DOCX":
                case ".TXT":
                case ".RTF":
                    return EMediaType.Text;

                case ".AU":
                case ".M4A":
                case ".MP3":
                case ".MPC":
                case ".TTA":
                case ".VOX":
                case ".WAV":
                case ".WMA":
                    return EMediaType.Audio;

                case ".AVI":
                case ".WMV":
                case ".MOV":
                case ".MP4":
                case ".M4P":
                case ".MPG":
                case ".MP2":
                case ".MPEG":
                case ".MPV":
                case ".M2V":
                case ".M4V":
                case ".MPE":
                case ".FLV":
                case ".F4V":
                case ".F4P":
                case ".F4A":
                case ".F4B":
                case ".MTS":
                case ".M2TS":
                case ".TS":
                case ".OGG":
                case ".3G2":
                case ".3GP":
                case ".RM":
                case ".RMVB":
                    return EMediaType.Video;

                case ".XLS":
                case ".XLSX":
                    return EMediaType.EXCEL;

                default:
                    return EMediaType.Other;
            }
        }
        /// <summary>
        /// Returns true when a path should be opened with the system's default program rather than
        /// a built-in viewer. URLs return true. The listed picture, PDF, word-processing and
        /// spreadsheet extensions return false. Everything else returns true, including AVIF and
        /// HEIC pictures and paths with no extension. Matching is case-insensitive through ToUpper.
        /// </summary>
        public bool UseSystemViewerDefault(string path, IConfigService configSvc)
        {
            if (string.IsNullOrEmpty(path)) return false;
            if (path.ToUpper().StartsWith("HTTP") || path.ToUpper().StartsWith("WWW.")
            ) return true;
            path = Path.GetExtension(path).ToUpper();
            if (string.IsNullOrEmpty(path))
            {
                if (string.Compare(path, ".AVIF", true) == 0 || string.Compare(path, ".HEIC", true) == 0)
                {
                    return true;
                }
            }
            switch (path)
            {
                case ".BMP":
                case ".JPG":
                case ".GIF":
                case ".PNG":
                case ".TIF":
                case ".WMF":
                case ".JPEG":
                case ".TIFF":
                    return false;

                case ".PDF":                
                    return false;

                case ".TXT":
                case ".DOC":
                case ".RTF":
                case ".DOCX":
                        return false;

                case ".XLS":
                case ".XLSX":
                        return false;

            }
            return true;
        }
        /// <summary>
        /// Reads the pixel size of an encoded image held in memory by decoding it with GDI+. Null
        /// input, or an array of five bytes or fewer, gives 0 x 0. A longer array that is not a
        /// readable image makes Image.FromStream throw to the caller.
        /// </summary>
        public System.Drawing.Size GetThumbnailSize(byte[] thumbnail)
        {
            int width = 0;
            int height = 0;
            if (thumbnail != null && thumbnail.Length > 5)
            {
                using (MemoryStream stream = new MemoryStream(thumbnail))
                {
                    using (System.Drawing.Image image = System.Drawing.Image.FromStream(stream))
                    {
                        width = image.Width;
                        height = image.Height;
                    }
                }
            }
            return new System.Drawing.Size(width, height);
        }
        /// <summary>
        /// Re-encodes a GDI+ bitmap as BMP in memory and loads it into a WPF BitmapImage. OnLoad
        /// makes EndInit decode all pixels at once, which is what lets both streams be disposed as
        /// the method returns. IgnoreImageCache forces a fresh decode instead of reusing a cached
        /// image. The result is not frozen.
        /// </summary>
        public BitmapImage ConvertBitmapToBitmapImage(System.Drawing.Bitmap src)
        {
            using (MemoryStream memory = new MemoryStream())
            {
                src.Save(memory, ImageFormat.Bmp);
                memory.Seek(0, SeekOrigin.Begin);
                using (WrappingStream wrappingStream = new WrappingStream(memory))
                {
                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    wrappingStream.Seek(0, SeekOrigin.Begin);
                    image.StreamSource = wrappingStream;
                    image.CreateOptions = BitmapCreateOptions.IgnoreImageCache;
                    image.CacheOption = BitmapCacheOption.OnLoad;
                    image.EndInit();
                    return image;
                }
            }
        }
        /// <summary>
        /// Decodes a picture that WPF cannot read as it is (several planes, or formats left to
        /// GDI+) through System.Drawing, scaled to size, or with largestEdgeLength above 0 so that
        /// its longer side has that length. highQuality picks bicubic rather than bilinear scaling.
        /// </summary>
        public static BitmapSource GetBitmapSourceFromFile(string path, System.Drawing.Size size, int largestEdgeLength = 0, bool highQuality = true)
        {
            using (System.Drawing.Image src = System.Drawing.Image.FromFile(path))
            {
                int width = size.Width, height = size.Height;
                if (largestEdgeLength > 0)
                {
                    // Fits the longer side to largestEdgeLength while keeping the aspect ratio.
                    // For a 4000 x 3000 source and 100, scale is min(0.025, 0.0333) = 0.025,
                    // giving 100 x 75.
                    double scale = Math.Min((double)largestEdgeLength / src.Width, (double)largestEdgeLength / src.Height);
                    width = (int)Math.Round(src.Width * scale);
                    height = (int)Math.Round(src.Height * scale);
                }
                // Without a target edge and with an empty size, the picture keeps its original
                // dimensions.
                if (width <= 0 || height <= 0)
                {
                    width = src.Width;
                    height = src.Height;
                }
                using (System.Drawing.Bitmap scaled = new System.Drawing.Bitmap(width, height))
                using (MemoryStream memory = new MemoryStream())
                {
                    using (System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(scaled))
                    {
                        g.InterpolationMode = highQuality ? System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic : System.Drawing.Drawing2D.InterpolationMode.Bilinear;
                        g.DrawImage(src, 0, 0, width, height);
                    }
                    // The scaled bitmap is round-tripped through PNG to become a WPF image. OnLoad
                    // decodes during EndInit, so disposing the memory stream afterwards leaves the
                    // image intact, and Freeze makes the result read-only and usable from other
                    // threads.
                    scaled.Save(memory, ImageFormat.Png);
                    memory.Position = 0;
                    BitmapImage image = new BitmapImage();
                    image.BeginInit();
                    image.CacheOption = BitmapCacheOption.OnLoad;
                    image.StreamSource = memory;
                    image.EndInit();
                    image.Freeze();
                    return image;
                }
            }
        }
        private static bool ThumbNailAbort()
        {
            return false;
        }
        /// <summary>
        /// Fits an image into a square of iTargetSize, returning the new width and giving the
        /// height through hgt. Portrait images (height/width above 1) get the target height, others
        /// the target width, and the other side is scaled and truncated. For 3000 x 4000 and 100,
        /// ratio 1.333 gives 75 x 100; 4000 x 3000 gives 100 x 75; a square gives 100 x 100.
        /// </summary>
        public static int CalcThumbnailWidth(System.Drawing.Size imageSize, int iTargetSize, out int hgt)
        {
            int iNewWidth;
            int iNewHeight;

            iNewWidth = imageSize.Width;
            iNewHeight = imageSize.Height;

            // Calculate ratio between source and destination
            double dHeightFactor = (double)imageSize.Width;
            double dRatio = (double)imageSize.Height / dHeightFactor;

            if (dRatio > 1.0)
            {
                iNewHeight = iTargetSize;
                iNewWidth = (int)(iTargetSize / dRatio);
            }
            else
            {
                iNewWidth = iTargetSize;
                dHeightFactor = iTargetSize;
                iNewHeight = (int)(dHeightFactor * dRatio);
            }
            hgt = iNewHeight;
            return iNewWidth;
        }
        /// <summary>
        /// Provide the size for the thumbnail of the given target width
        /// </summary>
        /// <param name="imageSize">Actual size of the image</param>
        /// <returns>Thumbnail size</returns>
        public static System.Drawing.Size CalcThumbnailSize(System.Drawing.Size imageSize, int iTargetWidth)
        {
            int iNewWidth;
            int iNewHeight;

            iNewWidth = imageSize.Width;
            iNewHeight = imageSize.Height;

            // Calculate ratio between source and destination
            double dHeightFactor = (double)imageSize.Width;
            double dRatio = (double)imageSize.Height / dHeightFactor;

            // Width is always the target and height follows the aspect ratio, whatever the
            // orientation, so 3000 x 4000 at width 100 gives 100 x 133 after truncation.
            iNewWidth = iTargetWidth;
            dHeightFactor = iTargetWidth;
            iNewHeight = (int)(dHeightFactor * dRatio);
            return new System.Drawing.Size(iNewWidth, iNewHeight);
        }
        //Fix for Exif Orientation https://stackoverflow.com/questions/45149847/resizing-then-creating-a-thumbnail-from-exif-images
        const int exifOrientationID = 0x0112; /* 274 */
        /// <summary>
        /// Applies the EXIF orientation tag to the image in place. The first two bytes of the tag
        /// are read as a number from 1 to 8: 3 and 4 turn 180 degrees, 5 and 6 turn 90, 7 and 8
        /// turn 270, and 2, 4, 5 and 7 add a horizontal mirror, so 5 becomes Rotate90FlipX. After a
        /// change the tag is removed, so a second call or a later reader does not turn the image
        /// again. Value 1 or an unknown value leaves both image and tag as they are.
        /// </summary>
        public void ExifRotate(System.Drawing.Image img)
        {
            if (img.PropertyIdList.Contains(exifOrientationID) == false)
                return;

            var prop = img.GetPropertyItem(exifOrientationID);
            int val = BitConverter.ToUInt16(prop.Value, 0);
            var rot = RotateFlipType.RotateNoneFlipNone;

            if (val == 3 || val == 4)
                rot = RotateFlipType.Rotate180FlipNone;
            else if (val == 5 || val == 6)
                rot = RotateFlipType.Rotate90FlipNone;
            else if (val == 7 || val == 8)
                rot = RotateFlipType.Rotate270FlipNone;

            if (val == 2 || val == 4 || val == 5 || val == 7)
                rot |= RotateFlipType.RotateNoneFlipX;

            if (rot != RotateFlipType.RotateNoneFlipNone)
            {
                img.RotateFlip(rot);
                img.RemovePropertyItem(exifOrientationID);
            }
            return;
        }
        /// <summary>
        /// Gives static code the dialog service stored by the latest constructor call; it is null
        /// before any instance exists.
        /// </summary>
        public static IFenvalixDialogService Get_DialogService()
        {
            return _DialogService;
        }
        /// <summary>
        /// Set false before each rich-text or spreadsheet render and set true by the rich-text
        /// error handlers. GetBitmapFrame checks it after loading and again after layout.
        /// </summary>
        private bool _MediaProcessingError;
        /// <summary>
        /// Path named in error messages. The handlers' deferred callbacks read it when they run, so
        /// they name whatever file GetBitmapFrame was processing at that moment.
        /// </summary>
        private string _CurrentFileTarget = "";
        /// <summary>
        /// Shared by all instances and static helpers; null until a MediaService is constructed.
        /// </summary>
        public static IFenvalixDialogService _DialogService = null;
        /// <summary>
        /// Returns an image file's pixel size, DPI and bits per pixel plus its EXIF orientation.
        /// For orientations 5 to 8, width and height are swapped so the size matches how the
        /// picture is displayed. The first pass uses WPF decoding; a NotSupportedException there
        /// sets altProcessingRequired and falls through to a second pass that uses GDI+ alone.
        /// Other problems return 0 x 0 with an explanation in Message, which callers treat as the
        /// failure signal. The dialogService parameter hides the static field and may be null, in
        /// which case no alert is shown.
        /// </summary>
        public static System.Drawing.Size GetImageDimensions(string filePath, out double dpiX, out double dpiY, out int bpp,
            out bool altProcessingRequired, out string Message, out int orientationVal,
            IFenvalixDialogService _DialogService)
        {
            orientationVal = 1;
            altProcessingRequired = false;
            Message = "";
            string ext = Path.GetExtension(filePath).ToUpper();
            // AVIF and HEIC go through the WPF codec path by Uri and never through GDI+ in the
            // first pass.
            bool unstandard = (ext == ".AVIF" || ext == ".HEIC");
            try
            {
                if (string.IsNullOrEmpty(filePath))
                {
                    Message = "No filename was specified.";
                    LogUtil.Log($"MediaService: Stream could not be created for {filePath.ToString()}", ELogPriority.Information);
                    dpiX = 0;
                    dpiY = 0;
                    bpp = 0;
                    return new System.Drawing.Size(0, 0);
                }
                if (!File.Exists(filePath))
                {
                    Message = "The file specified does not exist.";
                    LogUtil.Log($"MediaService: Stream could not be created for {filePath.ToString()}", ELogPriority.Information);
                    dpiX = 0;
                    dpiY = 0;
                    bpp = 0;
                    return new System.Drawing.Size(0, 0);
                }
                // FileShare.Read lets other readers open the file while this stream is held.
                using (FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    if (stream == null)
                    {
                        Message = "Fenvalix could not gain access to the media file or it does not exist.";
                        LogUtil.Log($"MediaService: Stream could not be created for {filePath.ToString()}", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                    if (stream.Length == 0)
                    {
                        Message = "The media file had not contents.";
                        LogUtil.Log($"MediaService: Stream for {filePath.ToString()} had zero length.", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                    if (stream.CanRead)
                    {
                        if (unstandard)
                        {
                            // Decodes the first frame with OnLoad, which reads the whole image. If
                            // Windows has no codec for the format, this throws
                            // NotSupportedException, handled below with the extension alert. Zero
                            // DPI becomes 72 and a zero bit depth becomes 32.
                            BitmapFrame decoder = BitmapDecoder.Create(new Uri(filePath), BitmapCreateOptions.IgnoreColorProfile, BitmapCacheOption.OnLoad).Frames[0]; //   get frame, 
                            dpiX = decoder.DpiX == 0 ? 72 : decoder.DpiX;
                            dpiY = decoder.DpiY == 0 ? 72 : decoder.DpiY;
                            bpp = (decoder.Format.BitsPerPixel == 0) ? 32 : decoder.Format.BitsPerPixel;
                            return new System.Drawing.Size(decoder.PixelWidth, decoder.PixelHeight);
                        }
                        else
                        {
                            //check for exif data
                            using (System.Drawing.Image decoder = System.Drawing.Image.FromStream(stream, true, false))
                            {
                                if (decoder.PropertyIdList != null && decoder.PropertyIdList.Contains(exifOrientationID))
                                {
                                    var prop = decoder.GetPropertyItem(exifOrientationID);
                                    orientationVal = BitConverter.ToUInt16(prop.Value, 0);
                                }
                            }
                            // GDI+ moved the stream position, and BitmapFrame.Create reads from
                            // the current position, so the stream must be rewound first.
                            stream.Position = 0;
                            // DelayCreation defers initialisation; every value the method needs is
                            // read before the using block disposes the stream.
                            BitmapFrame decoder2 = BitmapFrame.Create(stream, BitmapCreateOptions.DelayCreation, BitmapCacheOption.None); //   get frame, 
                            dpiX = decoder2.DpiX == 0 ? 72 : decoder2.DpiX;
                            dpiY = decoder2.DpiY == 0 ? 72 : decoder2.DpiY;
                            bpp = (decoder2.Format.BitsPerPixel == 0) ? 32 : decoder2.Format.BitsPerPixel;
                            // Orientations 5 to 8 include a quarter turn, so a stored 4000 x 3000
                            // image tagged 6 is reported as 3000 x 4000.
                            if (orientationVal > 4)
                            {
                                return new System.Drawing.Size(decoder2.PixelHeight, decoder2.PixelWidth);
                            }
                            else
                            {
                                return new System.Drawing.Size(decoder2.PixelWidth, decoder2.PixelHeight);
                            }
                        }
                    }
                    else
                    {
                        Message = "Fenvalix is not allowed to read the media file.";
                        LogUtil.Log($"MediaService: Stream could not be read for {filePath.ToString()}", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                }
            }
            catch (System.NotSupportedException nse)
            {
                // Reached when WPF cannot decode the format. The out values are assigned in the
                // second pass below; if that pass fails too, its exception reaches the caller.
                if (unstandard && _DialogService != null)
                {
                    _DialogService.ShowAlertMessage("AVIF or HEIC files require the 'HEIF Image Extensions' from Microsoft to be installed in Windows", "Missing Windows Extension");
                }
                LogUtil.Log("MediaService: Getting Image Dimensions for thumbnail generation.", ELogPriority.Information);
                LogUtil.LogException(nse);
                altProcessingRequired = true;
            }
            catch (Exception ex)
            {
                // Any other first-pass failure returns the 0 x 0 failure result without trying the
                // second pass.
                Message = "Fenvalix could not get dimension of the media file.";
                LogUtil.Log($"MediaService: Dimension could not be determined for {filePath.ToString()}", ELogPriority.Information);
                LogUtil.LogException(ex);
                dpiX = 0;
                dpiY = 0;
                bpp = 0;
                return new System.Drawing.Size(0, 0);
            }
            //this is an alternate set of codes to determine size.  The above (BitmapImage) is faster.
            try
            {
                // The GDI+-only pass takes orientation, bits per pixel and DPI from a single Image
                // object. DPI is used as GDI+ reports it, without the 72 fallback of the first
                // pass. Failures are logged and rethrown, so callers such as GetBitmapFrame must
                // catch them.
                using (FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    if (stream == null)
                    {
                        Message = "Fenvalix could not gain access to the media file or it does not exist.";
                        LogUtil.Log($"MediaService: Alt Stream could not be created for {filePath.ToString()}", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                    if (stream.Length == 0)
                    {
                        Message = "The media file had not contents.";
                        LogUtil.Log($"MediaService: Alt Stream for {filePath.ToString()} had zero length.", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                    if (stream.CanRead)
                    {
                        using (System.Drawing.Image decoder = System.Drawing.Image.FromStream(stream, true, false))
                        {
                            if (decoder.PropertyIdList.Contains(exifOrientationID))
                            {
                                var prop = decoder.GetPropertyItem(exifOrientationID);
                                orientationVal = BitConverter.ToUInt16(prop.Value, 0);
                            }
                            // Maps the GDI+ pixel format to a bit count; for example
                            // Format48bppRgb gives 48, and any format not listed is reported as
                            // 32.
                            switch (decoder.PixelFormat)
                            {
                                case System.Drawing.Imaging.PixelFormat.Format1bppIndexed:
                                    bpp = 1;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format4bppIndexed:
                                    bpp = 4;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format8bppIndexed:
                                    bpp = 8;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format16bppRgb555:
                                case System.Drawing.Imaging.PixelFormat.Format16bppRgb565:
                                case System.Drawing.Imaging.PixelFormat.Format16bppArgb1555:
                                case System.Drawing.Imaging.PixelFormat.Format16bppGrayScale:
                                    bpp = 16;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format24bppRgb:
                                    bpp = 24;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format32bppRgb:
                                case System.Drawing.Imaging.PixelFormat.Format32bppPArgb:
                                case System.Drawing.Imaging.PixelFormat.Format32bppArgb:
                                    bpp = 32;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format48bppRgb:
                                    bpp = 48;
                                    break;
                                case System.Drawing.Imaging.PixelFormat.Format64bppPArgb:
                                case System.Drawing.Imaging.PixelFormat.Format64bppArgb:
                                    bpp = 64;
                                    break;
                                default:
                                    bpp = 32;
                                    break;
                            }
                            dpiX = decoder.HorizontalResolution;
                            dpiY = decoder.VerticalResolution;
                            if (orientationVal > 4)
                            {
                                return new System.Drawing.Size(decoder.Height, decoder.Width);
                            }
                            else
                            {
                                return new System.Drawing.Size(decoder.Width, decoder.Height);
                            }
                        }
                    }
                    else
                    {
                        Message = "Fenvalix is not allowed to read the media file.";
                        LogUtil.Log($"MediaService: Alt Stream could not be read for {filePath.ToString()}", ELogPriority.Information);
                        dpiX = 0;
                        dpiY = 0;
                        bpp = 0;
                        return new System.Drawing.Size(0, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.Log($"MediaService: Alt Size determination failed for {filePath.ToString()}", ELogPriority.Information);
                LogUtil.LogException(ex);
                throw ex;
            }
        }

        /// <summary>
        /// File.Exists returns false rather than throwing for null, empty or malformed paths, so
        /// URLs and unset paths simply test false.
        /// </summary>
        public bool FileExists(string path)
        {
            return File.Exists(path);
        }
        /// <summary>
        /// Builds a thumbnail no larger than 100 pixels on its longer side and returns it as BMP
        /// bytes, with its pixel size in Height and Width. Unlike GetImageBytes, it still returns
        /// bytes when GetBitmapFrame substitutes a placeholder icon, so HadErrors can be true
        /// alongside a non-null result. An empty path returns null with HadErrors false. A null
        /// frame from an out-of-memory failure makes the size read throw, which the catch below
        /// turns into a dialog and a null result.
        /// </summary>
        public byte[] CreateThumbnailBytes(string BitmapPath, EMediaType mediaType, out double Height, out double Width, out bool HadErrors)
        {
            Height = 0;
            Width = 0;
            HadErrors = false;
            if (string.IsNullOrEmpty(BitmapPath)) return null;
            try
            {
                const int smallSizeWindow = 100;
                BitmapFrame bmf = GetBitmapFrame(BitmapPath, mediaType, smallSizeWindow, ref HadErrors);
                Height = bmf.PixelHeight;
                Width = bmf.PixelWidth;
                byte[] outBytes;
                BmpBitmapEncoder thumbnailEncoder = new BmpBitmapEncoder();
                thumbnailEncoder.Frames.Add(bmf);
                using (MemoryStream stream = new MemoryStream())
                {
                    thumbnailEncoder.Save(stream);
                    outBytes = stream.ToArray();
                }
                thumbnailEncoder.Frames.Clear();
                return outBytes;
            }
            catch (Exception ex)
            {
                LogUtil.Log("Media Service (1): Cannot complete the Thumbnail Image for: ", BitmapPath, ELogPriority.Error);
                LogUtil.LogException(ex);
                HadErrors = true;
                _DialogService.ShowExceptionMessage($"Cannot complete the Thumbnail image for: {BitmapPath}",
                    $"Check to see if the media file is corrupted outside of Fenvalix. It is safe to proceed.",
                    $"{ex.Message}", true);
                return null;
            }
        }
        /// <summary>
        /// Renders a frame with the caller's longest edge and returns it as BMP bytes. A missing
        /// file, which includes any URL, returns null with HadErrors set. So does any frame
        /// GetBitmapFrame flagged, even when it returned a placeholder image; only a clean render
        /// yields bytes.
        /// </summary>
        public byte[] GetImageBytes(string BitmapPath, EMediaType mediaType, int largestEdge, out double Height, out double Width, out bool HadErrors)
        {
            Height = 0;
            Width = 0;
            HadErrors = false;
            if (!File.Exists(BitmapPath))
            {
                HadErrors = true;
                return null;
            }
            try
            {
                BitmapFrame bmf = GetBitmapFrame(BitmapPath, mediaType, largestEdge, ref HadErrors);
                if (!HadErrors)
                {
                    Height = bmf.PixelHeight;
                    Width = bmf.PixelWidth;
                    BmpBitmapEncoder thumbnailEncoder = new BmpBitmapEncoder();
                     thumbnailEncoder.Frames.Add(bmf);

                    byte[] outBytes;
                    MemoryStream stream = new MemoryStream();
                    thumbnailEncoder.Save(stream);
                    outBytes = stream.ToArray();
                    stream.Close();
                    stream.Dispose();
                    thumbnailEncoder.Frames.Clear();
                    bmf = null;
                    return outBytes;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                LogUtil.Log("Media Service (2): Cannot complete the Thumbnail Image for: ", BitmapPath, ELogPriority.Error);
                LogUtil.LogException(ex);
                HadErrors = true;
                return null;
            }
        }

        /// <summary>
        /// Builds a WPF frame for a media file, scaled so its longer side is about
        /// largestEdgeLength where the type can be rendered. PDFs, word-processing files and
        /// spreadsheets are drawn from their first page, pictures are decoded and turned upright,
        /// and URLs, audio, video and other types get fixed icons. Most failures return a
        /// placeholder icon with HadErrors set; out-of-memory failures return null. HadErrors is
        /// only ever set to true here, so the caller's starting value survives a clean run.
        /// </summary>
        public BitmapFrame GetBitmapFrame(string BitmapPath, EMediaType mediaType, int largestEdgeLength, ref bool HadErrors)
        {
            try
            {
                BitmapFrame bmf = null;
                int orientationVal = 1;
                // Pack URIs load placeholder images compiled into this assembly's resources. A
                // missing local file gets the "missing" icon and HadErrors, without any dialog.
                if (mediaType != EMediaType.URL && !FileExists(BitmapPath))
                {
                    HadErrors = true;
                    bmf = BitmapFrame.Create(
                        new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_missing_64px.png"),
                        BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                    return bmf;
                }

                switch (mediaType)
                {
                    case EMediaType.PDF:

                        try
                        {
                            // Renders page 1 of the PDF, scaled by DevExpress to
                            // largestEdgeLength, into a BMP stream, then decides which side is
                            // longer from the first page's crop box. A 90 or 270 degree page
                            // rotation swaps that answer, so a portrait 595 x 842 crop box rotated
                            // 90 counts as wide.
                            _CurrentFileTarget = BitmapPath;
                            using (var stream = new MemoryStream())
                            {
                                bool isWide = false;
                                using (PdfDocumentProcessor pdfDoc = new PdfDocumentProcessor())
                                {
                                    pdfDoc.LoadDocument(BitmapPath);
                                    pdfDoc.CreateBitmap(1, largestEdgeLength).Save(stream, ImageFormat.Bmp);                               
                                    if (pdfDoc.Document != null && pdfDoc.Document.Pages != null && pdfDoc.Document.Pages.Count > 0)
                                    {
                                        //we determine if width is greater than height and that affects whether to sent width or height to largestEdgeLength.
                                        isWide = pdfDoc.Document.Pages[0].CropBox.Width > pdfDoc.Document.Pages[0].CropBox.Height;
                                        if(pdfDoc.Document.Pages[0].Rotate == 90 || pdfDoc.Document.Pages[0].Rotate == 270)
                                        {
                                            isWide = !isWide;
                                        }
                                    }
                                    stream.Seek(0, SeekOrigin.Begin);
                                    pdfDoc.CloseDocument();
                                }
                                BitmapImage thumbnail2 = new BitmapImage();
                                thumbnail2.BeginInit();
                                // Setting only one decode dimension makes WPF keep the aspect
                                // ratio, so the longer side ends at largestEdgeLength.
                                if (isWide)
                                {
                                    thumbnail2.DecodePixelWidth = largestEdgeLength;
                                }
                                else
                                {
                                    thumbnail2.DecodePixelHeight = largestEdgeLength;
                                }
                                thumbnail2.CreateOptions = BitmapCreateOptions.None;
                                thumbnail2.StreamSource = stream;
                                thumbnail2.CacheOption = BitmapCacheOption.OnLoad;
                                thumbnail2.EndInit();
                                // OnLoad decoded the pixels during EndInit, so the frame keeps its
                                // image after the memory stream is disposed at the end of the
                                // using block.
                                bmf = BitmapFrame.Create(thumbnail2);
                                thumbnail2.StreamSource.Flush();  //It is expected that this is necessary. The stream needs to flush.
                                thumbnail2.StreamSource = null;  //Issure of: Can only be assigned once per stream instance!!!!!
                                thumbnail2 = null;
                            }
                        }
                        catch (OutOfMemoryException omex)
                        {
                            // Memory exhaustion shows a full exception dialog and leaves bmf null,
                            // which this method then returns.
                            LogUtil.Log($"Failed thumbnail creation for: {BitmapPath} (Out of memory)", ELogPriority.Error);
                            LogUtil.LogException(omex);
                            HadErrors = true;
                            _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                "Fenvalix has exhausted available computer memory.", omex.Message, false);
                            bmf = null;
                        }
                        catch (Exception ex)
                        {
                            // Any other PDF failure swaps in the generic document icon and reports
                            // through a MediaErrorMessage on the messenger rather than a dialog.
                            LogUtil.LogException(ex);
                            bmf = BitmapFrame.Create(
                        new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            mediaType = EMediaType.Other;
                            HadErrors = true;
                            Messenger.Default.Send(new MediaErrorMessage() { ErrorMessage = $"Image cannot be generated for file: {_CurrentFileTarget} ({ex.Message})" });
                        }
                        break;

                    case EMediaType.Picture:
                        // Picture handling runs in stages. GetImageDimensions checks that the file
                        // is readable and supplies size and orientation; a zero width gives the
                        // missing icon. Formats WPF cannot decode, plus AVIF and HEIC, take an
                        // alternate path, and everything else is decoded by WPF with EXIF rotation
                        // applied. The extension check at the end then replaces the result with
                        // the generic icon for any extension outside its list.
                        string ext = Path.GetExtension(BitmapPath).ToUpper();
                        //special handling for HEIF and AVIF
                        bool unstandard = (ext == ".AVIF" || ext == ".HEIC");

                        //first check to see if image is accessible or empty
                        System.Drawing.Size sz = GetImageDimensions(BitmapPath, out double dpix, out double dpiy, out int bpp,
                                                                    out bool altProcessingRequired, out string message,
                                                                    out orientationVal, Get_DialogService());
                        // A width of 0 is GetImageDimensions' failure result; its Message text
                        // becomes the detail in the dialog.
                        if (sz.Width == 0)
                        {
                            LogUtil.Log($"Failed to get image size for: {BitmapPath}", ELogPriority.Error);
                            _DialogService.ShowNonCriticalExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                                            "A 'missing file' image will be used instead for the thumbnail. Processing will continue.",
                                message, false);
                            bmf = BitmapFrame.Create(
                                new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_missing_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            HadErrors = true;
                        }
                        else if (altProcessingRequired || unstandard)
                        {
                            LogUtil.Log("MediaService: Alt processing of bitmap for thumbnail was required.  ",
                                        BitmapPath, ELogPriority.Information);
                            try
                            {
                                if (unstandard)  //where WIC Extensions not there to handle AVIF and HEIC thumbnail generation
                                {
                                    // Create the initial BitmapImage.
                                    BitmapFrame decoder = BitmapDecoder.Create(new Uri(BitmapPath), BitmapCreateOptions.IgnoreColorProfile, BitmapCacheOption.OnLoad).Frames[0]; //   get frame, 
                                    // For AVIF and HEIC, the decoded frame is used directly when
                                    // it is within 1% of the target size; otherwise it is wrapped
                                    // in a scale transform. For 4000 x 3000 and 100 the scale is
                                    // 0.025, giving 100 x 75. EXIF orientation is not applied on
                                    // this path.
                                    bmf = decoder;

                                    // Calculate the scaling factor.
                                    double largestSide = largestEdgeLength;
                                    double width = decoder.PixelWidth;
                                    double height = decoder.PixelHeight;
                                    double scale = Math.Min(largestSide / width, largestSide / height);

                                    // Create a new BtimapFrame and set the scale.
                                    if (scale < 0.99 || scale > 1.01)
                                    {
                                        bmf = BitmapFrame.Create(new TransformedBitmap(decoder, new ScaleTransform(scale, scale)));
                                    }
                                }
                                else
                                {
                                    // Formats WPF could not decode are drawn through GDI+ with
                                    // bilinear scaling; with largestEdgeLength above zero, the
                                    // size argument is recomputed from the source anyway.
                                    bmf = BitmapFrame.Create(GetBitmapSourceFromFile(BitmapPath, sz, largestEdgeLength, false));
                                }
                            }
                            catch (OutOfMemoryException omex)
                            {
                                LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (Out of memory)", ELogPriority.Error);
                                LogUtil.LogException(omex);
                                HadErrors = true;
                                _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                    "Fenvalix has exhausted available computer memory.", omex.Message, false);
                                bmf = null;
                            }
                            catch (Exception iae_ex)
                            {
                                LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (alternate method attempted)", ELogPriority.Error);
                                LogUtil.LogException(iae_ex);
                                _DialogService.ShowNonCriticalExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                                                "A 'missing file' image will be used instead for the thumbnail. Processing will continue.",
                                    iae_ex.Message, false);
                                bmf = BitmapFrame.Create(
                                    new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_missing_64px.png"),
                                    BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                                HadErrors = true;
                            }
                        }
                        else
                        {
                        //continue with the standard BitmapImage creation
                        try
                        {
                            // The FileStream constructor without a share argument lets others read
                            // the file meanwhile. The stream can be closed after EndInit because
                            // OnLoad has by then copied the pixels.
                            var stream = new FileStream(BitmapPath, FileMode.Open, FileAccess.Read);
                            var thumbnail = new BitmapImage();
                            thumbnail.BeginInit();
                            thumbnail.StreamSource = stream;
                            // sz is already in display orientation, so for orientations 5 to 8 the
                            // computed width and height are assigned crosswise to match the stored
                            // pixel axes. A stored 4000 x 3000 image tagged 6 gives sz 3000 x
                            // 4000; CalcThumbnailWidth returns 75 with height 100, and the decoder
                            // is asked for 100 wide by 75 high before the quarter turn.
                            if (orientationVal > 4)
                            {

                                thumbnail.DecodePixelHeight = CalcThumbnailWidth(sz, largestEdgeLength, out int hgt);
                                thumbnail.DecodePixelWidth = hgt;
                            }
                            else
                            {
                                thumbnail.DecodePixelWidth = CalcThumbnailWidth(sz, largestEdgeLength, out int hgt);
                                thumbnail.DecodePixelHeight = hgt;
                            }
                            thumbnail.CreateOptions = BitmapCreateOptions.None;
                            thumbnail.CacheOption = BitmapCacheOption.OnLoad;
                            // The orientation tag maps to a rotation as in ExifRotate: 3 and 4
                            // turn 180 degrees, 5 and 6 turn 90, 7 and 8 turn 270.
                            if (orientationVal == 3 || orientationVal == 4)
                            {
                                thumbnail.Rotation = Rotation.Rotate180;
                            }
                            else if (orientationVal == 6 || orientationVal == 5)
                            {
                                thumbnail.Rotation = Rotation.Rotate90;
                            }
                            else if (orientationVal == 8 || orientationVal == 7)
                            {
                                thumbnail.Rotation = Rotation.Rotate270;
                            }
                            thumbnail.EndInit();
                            // Tags 2, 4, 5 and 7 also need a mirror image. A ScaleTransform of -1
                            // on the X axis flips the rotated thumbnail left to right.
                            if (orientationVal == 2 || orientationVal == 4 || orientationVal == 5 || orientationVal == 7)
                            {
                                TransformedBitmap flippedImg = new TransformedBitmap();
                                flippedImg.BeginInit();
                                flippedImg.Source = thumbnail;
                                flippedImg.Transform = new ScaleTransform(-1, 1);  //flip horizontally
                                flippedImg.EndInit();
                                bmf = BitmapFrame.Create(flippedImg);
                            }
                            else
                            {
                                bmf = BitmapFrame.Create(thumbnail);
                            }
                            // Detaching the stream and freezing the thumbnail leave a
                            // self-contained image before the file handle is released.
                            thumbnail.StreamSource = null;
                            thumbnail.Freeze();
                            stream.Close();
                            stream.Dispose();
                            thumbnail = null;
                        }
                        catch (OutOfMemoryException omex)
                        {
                            LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (Out of memory)", ELogPriority.Error);
                            LogUtil.LogException(omex);
                            HadErrors = true;
                            _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                "Fenvalix has exhausted available computer memory.", omex.Message, false);
                            bmf = null;
                        }
                        catch (Exception ex)
                        {
                            LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}", ELogPriority.Error);
                            LogUtil.LogException(ex);
                            _DialogService.ShowNonCriticalExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                "A 'missing file' image will be used instead for the thumbnail. Processing will continue.",
                                ex.Message, false);
                            bmf = BitmapFrame.Create(
                                new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_missing_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            HadErrors = true;
                        }
                        }
                        // Only the listed extensions keep their rendered frame. Others that
                        // DetermineMediaType still classes as pictures, such as .WMF, are replaced
                        // here by the generic icon even when they decoded successfully.
                        switch (ext) //this section shows all the valid formats
                        {
                            case ".JPG": break;
                            case ".PNG": break;
                            case ".TIF": break;
                            case ".GIF": break;
                            case ".BMP": break;
                            case ".JPEG": break;
                            case ".TIFF": break;
                            case ".AVIF": break;
                            case ".HEIC": break;
                            default:
                                bmf = BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"),
                                    BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                                mediaType = EMediaType.Other;
                                break;
                        }
                        break;

                    case EMediaType.URL:
                        // URLs are never fetched; they always get the internet icon.
                        bmf = BitmapFrame.Create(
                            new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/window_internet_64px.png"),
                            BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                        break;

                    case EMediaType.Text:
                        try
                        {
                            // Word-processing and text files are loaded into a DevExpress
                            // rich-text server, laid out as a printout and exported as a 96 DPI
                            // PNG of page 1, then decoded to largestEdgeLength pixels high. The
                            // error flag and current target are set first because the event
                            // handlers attached below write and read them.
                            _MediaProcessingError = false;
                            _CurrentFileTarget = BitmapPath;

                            using (MemoryStream stream = new MemoryStream())
                            {
                                using (RichEditDocumentServer richEditDocumentServer = new RichEditDocumentServer())
                                {
                                    int res = 96;

                                    // Handlers are attached before LoadDocument so that format
                                    // problems during loading raise the flag. They are detached
                                    // again before the server is disposed.
                                    richEditDocumentServer.InvalidFormatException += richEditDocumentServer_InvalidFormatException;
                                    richEditDocumentServer.UnhandledException += richEditDocumentServer_UnhandledException;
                                    richEditDocumentServer.LoadDocument(BitmapPath);

                                    // Long documents are cut to their first 10000 characters
                                    // before layout. For a 150000-character document, the range
                                    // from 10000 to the end (140000 characters) is deleted.
                                    // Documents of up to 100000 characters are rendered whole.
                                    if (richEditDocumentServer.Document.Length > 100000)
                                    {
                                        DevExpress.XtraRichEdit.API.Native.DocumentRange deleteRange = richEditDocumentServer.Document.CreateRange(10000, richEditDocumentServer.Document.Length - 10000);
                                        richEditDocumentServer.Document.Delete(deleteRange);
                                    }
                                    if (!_MediaProcessingError)
                                    {
                                        using (PrintingSystem printingSystem = new PrintingSystem())
                                        {
                                            using (PrintableComponentLink link = new PrintableComponentLink(printingSystem))
                                            {
                                                link.Component = richEditDocumentServer;
                                                link.CreateDocument(true);
                                                // The flag is checked again because layout in
                                                // CreateDocument can also trigger the handlers.
                                                if (!_MediaProcessingError)
                                                {
                                                    ImageExportOptions imageExportOptions = new ImageExportOptions();
                                                    imageExportOptions.PageRange = "1";
                                                    imageExportOptions.ExportMode = ImageExportMode.SingleFilePageByPage;
                                                    imageExportOptions.Format = System.Drawing.Imaging.ImageFormat.Png;
                                                    imageExportOptions.Resolution = res;
                                                    link.ExportToImage(stream, imageExportOptions);
                                                    stream.Seek(0, SeekOrigin.Begin);
                                                }
                                                else
                                                {
                                                    HadErrors = true;
                                                }
                                            }
                                        }
                                        DBUtils.DoEvents();
                                    }
                                    else
                                    {
                                        HadErrors = true;
                                    }
                                    richEditDocumentServer.InvalidFormatException -= richEditDocumentServer_InvalidFormatException;
                                    richEditDocumentServer.UnhandledException -= richEditDocumentServer_UnhandledException;
                                }
                                // HadErrors is the caller's ref value, so a true passed in also
                                // sends this branch to the generic icon.
                                if (!HadErrors)
                                {
                                    BitmapImage thumbnail2 = new BitmapImage();
                                    thumbnail2.BeginInit();
                                    // Only the height is fixed, so the page image keeps its
                                    // proportions; a portrait page scaled to 100 pixels high ends
                                    // up narrower than 100.
                                    thumbnail2.DecodePixelHeight = largestEdgeLength;
                                    thumbnail2.CreateOptions = BitmapCreateOptions.None;
                                    thumbnail2.CacheOption = BitmapCacheOption.OnLoad;
                                    thumbnail2.StreamSource = stream;
                                    thumbnail2.EndInit();
                                    bmf = BitmapFrame.Create(thumbnail2);
                                }
                                else
                                {
                                    bmf = BitmapFrame.Create(
                                        new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"),
                                        BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                                    mediaType = EMediaType.Other;
                                }
                            }
                        }
                        catch (OutOfMemoryException omex)
                        {
                            // Memory exhaustion shows a dialog. bmf stays null, because its only
                            // assignment in this branch comes last.
                            LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (Out of memory)", ELogPriority.Error);
                            LogUtil.LogException(omex);
                            HadErrors = true;
                            _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                "Fenvalix has exhausted available computer memory.", omex.Message, false);
                        }
                        catch (Exception ex)
                        {
                            LogUtil.Log("MediaService Issue: ", BitmapPath, ELogPriority.Information);
                            LogUtil.LogException(ex);
                            bmf = BitmapFrame.Create(
                                new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            mediaType = EMediaType.Other;
                            HadErrors = true;
                            Messenger.Default.Send(new MediaErrorMessage() { ErrorMessage = $"Image cannot be generated for file: {_CurrentFileTarget} ({ex.Message})" });
                        }
                        break;

                    case EMediaType.EXCEL:

                        try
                        {

                            // Spreadsheets are rendered by loading the workbook and setting the
                            // first worksheet to a landscape letter page in black and white,
                            // fitted two pages wide. That printout is exported as PNG, and the
                            // image is then decoded to largestEdgeLength pixels high.
                            _MediaProcessingError = false;
                            _CurrentFileTarget = BitmapPath;

                            using (MemoryStream stream = new MemoryStream())
                            {
                                using (Workbook workbook = new Workbook())
                                {
                                    DevExpress.Spreadsheet.DocumentFormat dfExcel;
                                    string ext2 = Path.GetExtension(BitmapPath).ToUpper();
                                    // Any extension other than .XLSX is loaded as the older .XLS
                                    // format.
                                    switch (ext2)
                                    {
                                        case ".XLS": dfExcel = DevExpress.Spreadsheet.DocumentFormat.Xls; break;
                                        case ".XLSX": dfExcel = DevExpress.Spreadsheet.DocumentFormat.Xlsx; break;
                                        default: dfExcel = DevExpress.Spreadsheet.DocumentFormat.Xls; break;
                                    }

                                    workbook.LoadDocument(BitmapPath, dfExcel);
                                    Worksheet worksheet = workbook.Worksheets[0];

                                    worksheet.ActiveView.Orientation = DevExpress.Spreadsheet.PageOrientation.Landscape;
                                    worksheet.ActiveView.ShowHeadings = true;
                                    worksheet.ActiveView.PaperKind = DevExpress.Drawing.Printing.DXPaperKind.Letter;
                                    worksheet.ActiveView.Orientation = DevExpress.Spreadsheet.PageOrientation.Landscape;

                                    //setup printing options
                                    WorksheetPrintOptions pageSetup = worksheet.PrintOptions;
                                    pageSetup.BlackAndWhite = true;
                                    pageSetup.PrintGridlines = false;
                                    pageSetup.FitToPage = true;
                                    pageSetup.FitToWidth = 2;
                                    pageSetup.ErrorsPrintMode = ErrorsPrintMode.Dash;

                                    using (LegacyPrintableComponentLink link = new LegacyPrintableComponentLink(workbook))
                                    {
                                        // We want to print only the first worksheet, 
                                        // so create a hendler for the BeforePrintSheet event
                                        // to set the cancel flag for all worksheets except the first one (at which index=0).
                                        workbook.BeforePrintSheet += delegate (object send, BeforePrintSheetEventArgs evargs)
                                        {
                                            if (evargs.Index > 0) evargs.Cancel = true;
                                        };

                                        link.CreateDocument();
                                        link.ExportToImage(stream, System.Drawing.Imaging.ImageFormat.Png);
                                        link.Dispose();
                                    }
                                    // Writing the PNG left the stream position at its end, so it
                                    // is rewound before the BitmapImage reads it.
                                    stream.Seek(0, SeekOrigin.Begin);
                                    workbook.Dispose();
                                }
                                BitmapImage thumbnail2 = new BitmapImage();
                                thumbnail2.BeginInit();
                                thumbnail2.DecodePixelHeight = largestEdgeLength;
                                thumbnail2.CreateOptions = BitmapCreateOptions.None;
                                thumbnail2.CacheOption = BitmapCacheOption.OnLoad;
                                thumbnail2.StreamSource = stream;
                                thumbnail2.EndInit();
                                bmf = BitmapFrame.Create(thumbnail2);
                            }
                        }
                        catch (OutOfMemoryException omex)
                        {
                            LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (Out of memory)", ELogPriority.Error);
                            LogUtil.LogException(omex);
                            HadErrors = true;
                            _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                                "Fenvalix has exhausted available computer memory.", omex.Message, false);
                        }
                        catch (Exception ex)
                        {
                            LogUtil.LogException(ex);
                            bmf = BitmapFrame.Create(
                                new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                            mediaType = EMediaType.Other;
                            HadErrors = true;
                            Messenger.Default.Send(new MediaErrorMessage() { ErrorMessage = $"Image cannot be generated for file: {_CurrentFileTarget} ({ex.Message})" });
                        }
                        break;

                    case EMediaType.Audio:
                        // Audio, video and unclassified types get fixed icons without the file
                        // being opened.
                        bmf = BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_sound_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                        break;

                    case EMediaType.Video:
                        bmf = BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_movie_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                        break;

                    case EMediaType.Other:
                        bmf = BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                        break;

                    default:
                        bmf = BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_other_64px.png"),
                                BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
                        break;

                }
                return bmf;
            }
            catch (OutOfMemoryException omex)
            {
                // Outer handler for anything the per-type handlers did not catch, such as the
                // rethrow from GetImageDimensions; memory exhaustion returns null.
                LogUtil.Log($"Failed thumbnail creation for: {BitmapPath}   (Out of memory)", ELogPriority.Error);
                LogUtil.LogException(omex);
                HadErrors = true;
                _DialogService.ShowExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                    "Fenvalix has exhausted available computer memory.", omex.Message, false);
                return null;
            }
            catch (Exception ex)
            {
                // Any other failure returns the missing icon after a non-critical dialog.
                LogUtil.Log("Media Service:GetBitmapFram: Cannot complete the Thumbnail Image for: ", BitmapPath, ELogPriority.Error);
                LogUtil.LogException(ex);
                HadErrors = true;
                _DialogService.ShowNonCriticalExceptionMessage($"A thumbnail for the file: {BitmapPath} could not be created.",
                    "A 'missing file' image will be used instead for the thumbnail. Processing will continue.",
                    ex.Message, false);
                return BitmapFrame.Create(new Uri("pack://application:,,,/Fenvalix.Common;component/Resources/document_missing_64px.png"),
                    BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
            }

        }
        /// <summary>
        /// Subscribed to the rich-text server's UnhandledException event during loading and layout.
        /// Marking the event handled and setting the flag happen at once, so GetBitmapFrame sees
        /// the flag at its next check. Logging and the MediaErrorMessage are queued on the UI
        /// dispatcher and run later, reading _CurrentFileTarget at that time.
        /// </summary>
        private void richEditDocumentServer_UnhandledException(object sender, RichEditUnhandledExceptionEventArgs e)
        {
            e.Handled = true;
            _MediaProcessingError = true;
            Application.Current.Dispatcher.InvokeAsync(() =>
            {
                LogUtil.LogException(e.Exception);
                Messenger.Default.Send(new MediaErrorMessage() { ErrorMessage = $"Thumbnail cannot be generated for file: {_CurrentFileTarget} ({e.Exception.Message})" });
            }, DispatcherPriority.Normal);
        }
        /// <summary>
        /// Raised for files the rich-text server cannot parse. It sets the same flag but does not
        /// mark the event handled; its log entries and message are queued on the dispatcher like
        /// those of the handler above.
        /// </summary>
        private void richEditDocumentServer_InvalidFormatException(object sender, RichEditInvalidFormatExceptionEventArgs e)
        {
            _MediaProcessingError = true;
            Application.Current.Dispatcher.InvokeAsync(() =>
            {
                LogUtil.Log($"Thumbnail image could not be generated for {_CurrentFileTarget}, Invalid Format", ELogPriority.Information);
                LogUtil.LogException(e.Exception);
                Messenger.Default.Send(new MediaErrorMessage() { ErrorMessage = $"Thumbnail cannot be generated for file: {_CurrentFileTarget} ({e.Exception.Message})" });
            }, DispatcherPriority.Normal);
        }

        /// <summary>
        /// Reads descriptive metadata from JPEG and TIFF files only; other extensions return null
        /// without the file being opened. The frame is decoded from a shared-read stream, and its
        /// BitmapMetadata is copied field by field into a FileMetaData, with pixel size and
        /// horizontal DPI turned into strings. Missing metadata, or any exception, gives null.
        /// </summary>
        public FileMetaData ReadMetaData(string filePath)
        {
            string ext = Path.GetExtension(filePath).ToUpper();
            if (ext != ".JPEG" && ext != ".JPG" && ext != ".TIF" && ext != ".TIFF") return null;
            try
            {
                FileStream stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
                BitmapFrame decoder = BitmapFrame.Create(stream);
                BitmapMetadata metadata = decoder.Metadata as BitmapMetadata;

                if (metadata == null)
                    return null;

                FileMetaData fmd = new FileMetaData();

                /* Availalbe Metdata types
                 * ApplicationName
                 * Author
                 * CameraManufacturer
                 * CameraModel
                 * Comment
                 * Copyright
                 * DateTaken
                 * Format
                 * Keywords
                 * Subject
                 * Title
                 */

                fmd.ApplicationName = metadata.ApplicationName;
                // Author and Keywords are collections in the WPF metadata and are flattened into
                // comma-separated text.
                fmd.Author = ToCommaSeparatedString(metadata.Author);
                fmd.CameraManufacturer = metadata.CameraManufacturer;
                fmd.CameraModel = metadata.CameraModel;
                fmd.Comment = metadata.Comment;
                fmd.Copyright = metadata.Copyright;
                fmd.DateTaken = metadata.DateTaken;
                fmd.Keywords = ToCommaSeparatedString(metadata.Keywords);
                fmd.Format = metadata.Format;
                fmd.Subject = metadata.Subject;
                fmd.Title = metadata.Title;
                fmd.PixelWidth = decoder.PixelWidth.ToString();
                fmd.PixelHeight = decoder.PixelHeight.ToString();
                fmd.Dpi = decoder.DpiX.ToString();
                stream.Dispose();
                return fmd;
            }
            catch (Exception ex)
            {
                LogUtil.Log("Error reading meta data", ELogPriority.Error);
                LogUtil.LogException(ex);
            }
            return null;
        }
        /// <summary>
        /// Joins with commas and no spaces, so {"a", "b"} gives "a,b"; an empty collection gives ""
        /// and null gives null.
        /// </summary>
        private string ToCommaSeparatedString(ICollection<string> collection)
        {
            if (collection == null)
                return null;
            return string.Join(",", collection.ToArray());
        }
        /// <summary>
        /// Reads the ProgId of the current user's http handler from the registry; Registry.GetValue
        /// returns null here when either the key or the value is missing.
        /// </summary>
        public string GetDefBrowserName()
        {
            return (string)Registry.GetValue(@"HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\Shell\Associations\UrlAssociations\http\UserChoice", "ProgId", null);
        }
        /// <summary>
        /// When the value contains ".exe" with text after it, everything past the last ".exe" is
        /// cut, so "viewer.exe --new" becomes "viewer.exe". Other values, including a plain ProgId
        /// with no ".exe", come back unchanged, and DisplayFile then falls back because no file has
        /// that name.
        /// </summary>
        public string GetDefaultBrowser()
        {
            string pat = GetDefBrowserName();
            if (pat != null && !pat.ToLower().EndsWith(".exe") && pat.ToLower().Contains(".exe"))
            {
                pat = pat.Substring(0, pat.ToLower().LastIndexOf(".exe") + 4);
            }
            return pat;
        }
        public void DisplayFile(string filePath, EMediaType mediaType)
        {
            if (string.IsNullOrEmpty(filePath)) return;
            try
            {
                if (mediaType == EMediaType.URL)
                {
                    // Ensure URL has proper prefix
                    string target = filePath;
                    if (!(target.ToLower().StartsWith("http://") || target.ToLower().StartsWith("https://") || target.ToLower().StartsWith("ftp://")))
                    {
                        target = "http://" + target;
                    }

                    string bpath = GetDefaultBrowser();
                    // Default browser has been tested most often.
                    if (FileExists(bpath))
                    {
                        // Navigate to the url using an explicit navigation.
                        Process process = new Process
                        {
                            StartInfo =
                                {
                                    FileName = bpath,
                                    Arguments = target
                                }
                        };
                        // The browser executable receives the URL as its command-line argument.
                        process.Start();
                    }
                    else
                    {
                        System.Diagnostics.Process.Start(target);
                    }
                }
                else
                {
                    if (!FileExists(filePath))
                    {
                        _DialogService.ShowInfoMessage(
                        $"The file selected could not be found." + Environment.NewLine +
                        "(See media location tool for help in correcting broken file paths.)", "File Not Found");
                        return;
                    }
                    else if (string.IsNullOrWhiteSpace(Path.GetExtension(filePath)))
                    {
                        _DialogService.ShowInfoMessage(
                            $"The file selected does not have a file extension." + Environment.NewLine +
                            "(File extensions are required to identify the file type.)", "Missing File Extension");
                        return;
                    }
                    System.Diagnostics.Process.Start(filePath);
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                string s = Path.GetFileName(filePath);
                LogUtil.Log(s, ELogPriority.Information);
                _DialogService.ShowNonCriticalExceptionMessage($"{s} could not be opened.", "Ensure Windows settings have a default application for this file type.",
                    $"{ex.Message}", true);
            }
        }
    }
}
