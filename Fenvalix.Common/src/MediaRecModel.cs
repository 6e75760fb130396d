/*
 * Data holder for one media file entry. The constructor gives every property a known starting
 * value, and Clone copies each property, one by one, into a new instance.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Common data structure model that may be used by any application that needs to handle media files
    /// </summary>
    public class MediaRecModel
    {
        public MediaRecModel()
        {
            // Strings start empty rather than null, Include starts true, FileExists false and
            // ExternalID -1.
            this.FilePath = "";
            this.FileName = "";
            this.Caption = "";
            this.FDate = "";
            this.Description = "";
            this.FileRef = "";
            this.Include = true;
            this.FileExists = false;
            this.ExternalID = -1;
            this.EventName = "";
        }

        /// <summary>
        /// Makes a copy of the MediaRecModel
        /// </summary>
        public object Clone()
        {
            // Any property added to the class must also be copied here, or clones get the
            // constructor default instead. The result is returned as object, so callers cast it
            // back.
            MediaRecModel cloneInstance = new MediaRecModel();
            cloneInstance.FilePath = this.FilePath;
            cloneInstance.FileName = this.FileName;
            cloneInstance.Caption = this.Caption;
            cloneInstance.FDate = this.FDate;
            cloneInstance.Description = this.Description;
            cloneInstance.FileRef = this.FileRef;
            cloneInstance.Include = this.Include;
            cloneInstance.FileExists = this.FileExists;
            cloneInstance.ExternalID = this.ExternalID;
            cloneInstance.EventName = this.EventName;

            return cloneInstance;
        }

        public string Caption { get; set; }

        public string Description { get; set; }

        public string FDate { get; set; }

        public bool FileExists { get; set; }

        public string FileName { get; set; }

        public string FilePath { get; set; }

        public string FileRef { get; set; }

        public bool Include { get; set; }

        public long ExternalID { get; set; }

        public string EventName { get; set; }
    }
}
