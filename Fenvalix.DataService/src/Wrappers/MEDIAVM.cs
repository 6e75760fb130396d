/*
 * Wraps a MEDIA model for editing and adds file-path validation. Validate first decides whether
 * FILEPATH is a bad local path. When the path differs from the one remembered in LastFilePath, it
 * then sends a MediaFilePathMessage through the DevExpress Messenger carrying this wrapper and the
 * path's validity. Finally it yields an error for an empty or bad path. LastFilePath is the state
 * that carries the last seen path from one Validate run to the next.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class MEDIAVM : ModelWrapper<MEDIA>
    {
        /// <summary>
        /// Declared without the OriginalValue and IsChanged companions that the other model
        /// properties have.
        /// </summary>
        public byte[] THUMBNAIL
        {
            get { return GetValue<byte[]>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// A plain auto-property that is not stored through SetValue, and Validate uses it to
        /// remember the path seen on its previous run.
        /// </summary>
        public string LastFilePath { get; set; }

        /// <summary>
        /// Because this is an iterator, nothing in the body, the message send included, runs until
        /// the caller starts enumerating the results, and each new enumeration runs it all again.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            bool badPath = false;
            string validPath = string.Empty;
            string critique = string.Empty;
            Exception ex;

            // Paths starting with http or www in any case are never checked, so badPath stays
            // false for them. Only a non-empty path that fails PathEx.IsFilePathLegitimate sets
            // badPath, and the validPath text from that call becomes the error yielded below.
            if (!string.IsNullOrEmpty(this.FILEPATH) && !this.FILEPATH.ToUpper().StartsWith("HTTP") && !this.FILEPATH.ToUpper().StartsWith("WWW") && !PathEx.IsFilePathLegitimate(this.FILEPATH, out validPath, out critique, out ex))
            {
                badPath = true;
            }
            // Nothing is sent when LastFilePath is empty and FILEPATH is unchanged, for example on
            // the first run over a freshly loaded record where LastFilePath is still null.
            if (!string.IsNullOrEmpty(this.LastFilePath) || this.FILEPATHIsChanged)
            {
                // The comparison ignores case, so changing only the case of the path, such as
                // a.jpg to A.JPG, sends nothing, and two nulls also compare equal.
                if (string.Compare(this.LastFilePath, this.FILEPATH, true) != 0)
                {
                    // Updated before the send, so a listener that reads LastFilePath while
                    // handling the message sees the new path.
                    this.LastFilePath = this.FILEPATH;
                    // IsValid is the inverse of badPath, so a path starting with http or www
                    // always reports as valid here.
                    Messenger.Default.Send(new MediaFilePathMessage()
                    {
                        MediaVM = this,
                        IsValid = !badPath
                    });
                }
            }

            /******************************************************************************************************
             * Process/Check any business rules for inconsistency *************************************************
             ******************************************************************************************************/

            LastFilePath = this.FILEPATH;
            // Empty and bad cannot both hold, because badPath is only set for a non-empty path, so
            // at most one result is yielded and it is tied to FILEPATH.
            if (string.IsNullOrEmpty(this.FILEPATH))
            {
                yield return new ValidationResult("A filepath is required.", new[] { "FILEPATH" });
            }
            else if (badPath)
            {
                yield return new ValidationResult(validPath, new[] { "FILEPATH" });
            }
        }

        /// <summary>
        /// LastFilePath starts null, so the first Validate sends a message only if FILEPATH has
        /// already been changed.
        /// </summary>
        public MEDIAVM(MEDIA model)
            : base(model)
        {
        }

        public long MEDIAID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }
        public long MEDIAIDOriginalValue => GetOriginalValue<long>(nameof(MEDIAID));
        public bool MEDIAIDIsChanged => GetIsChanged(nameof(MEDIAID));

        public string FILEPATH
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string FILEPATHOriginalValue => GetOriginalValue<string>(nameof(FILEPATH));
        public bool FILEPATHIsChanged => GetIsChanged(nameof(FILEPATH));

        public int MEDIATYPE
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }
        public int MEDIATYPEOriginalValue => GetOriginalValue<int>(nameof(MEDIATYPE));
        public bool MEDIATYPEIsChanged => GetIsChanged(nameof(MEDIATYPE));

        public string TITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TITLEOriginalValue => GetOriginalValue<string>(nameof(TITLE));
        public bool TITLEIsChanged => GetIsChanged(nameof(TITLE));

        public string TAGS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string TAGSOriginalValue => GetOriginalValue<string>(nameof(TAGS));
        public bool TAGSIsChanged => GetIsChanged(nameof(TAGS));

        public string MADEBY
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string MADEBYOriginalValue => GetOriginalValue<string>(nameof(MADEBY));
        public bool MADEBYIsChanged => GetIsChanged(nameof(MADEBY));

        public string FILINGREF
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string FILINGREFOriginalValue => GetOriginalValue<string>(nameof(FILINGREF));
        public bool FILINGREFIsChanged => GetIsChanged(nameof(FILINGREF));

        public double THUMBHEIGHT
        {
            get { return GetValue<double>(); }
            set { SetValue(value); }
        }
        public double THUMBHEIGHTOriginalValue => GetOriginalValue<double>(nameof(THUMBHEIGHT));
        public bool THUMBHEIGHTIsChanged => GetIsChanged(nameof(THUMBHEIGHT));

        public double THUMBWIDTH
        {
            get { return GetValue<double>(); }
            set { SetValue(value); }
        }
        public double THUMBWIDTHOriginalValue => GetOriginalValue<double>(nameof(THUMBWIDTH));
        public bool THUMBWIDTHIsChanged => GetIsChanged(nameof(THUMBWIDTH));

        public string VIEWSETTINGS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }
        public string VIEWSETTINGSOriginalValue => GetOriginalValue<string>(nameof(VIEWSETTINGS));
        public bool VIEWSETTINGSIsChanged => GetIsChanged(nameof(VIEWSETTINGS));

        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? CREATEDBYIDOriginalValue => GetOriginalValue<long?>(nameof(CREATEDBYID));
        public bool CREATEDBYIDIsChanged => GetIsChanged(nameof(CREATEDBYID));

        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? CREATEDDATEOriginalValue => GetOriginalValue<DateTime?>(nameof(CREATEDDATE));
        public bool CREATEDDATEIsChanged => GetIsChanged(nameof(CREATEDDATE));

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }
        public long? UPDATEDBYIDOriginalValue => GetOriginalValue<long?>(nameof(UPDATEDBYID));
        public bool UPDATEDBYIDIsChanged => GetIsChanged(nameof(UPDATEDBYID));

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>(nameof(UPDATEDDATE));
        public bool UPDATEDDATEIsChanged => GetIsChanged(nameof(UPDATEDDATE));

    }
}
