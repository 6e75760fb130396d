/*
 * Holds one citation's detail, comment, text and attached media, with flags that choose which
 * parts to include and record whether text or a note exists. The constructor sets the strings to
 * empty and supplies a new media list. Clone builds a separate copy whose media list holds the
 * result of calling Clone on each record.
 */
using System.Collections.Generic;


namespace Fenvalix.Common
{
    public class SourceDetailModel
    {
        public string FullCitation { get; set; } // for when we need to display the full citation -- eg: quick info pane
        public string SourceDetail { get; set; }
        public List<MediaRecModel> SourceDetailMedia { get; set; }
        public string SourceDetailComment { get; set; }
        public string SourceDetailText { get; set; }
        public bool IncSrcDetail { get; set; }
        public bool IncSrcComment  { get; set; }
        public bool IncSrcText  { get; set; }
        public bool IncSrcMedia { get; set; }
        public bool HasSrcText  { get; set; }
        public bool HasSrcNote  { get; set; }

        /// <summary>
        /// By default detail, comment and media are included and text is not; HasSrcText and
        /// HasSrcNote start false.
        /// </summary>
        public SourceDetailModel()
        {
            SourceDetail = "";
            SourceDetailMedia = new List<MediaRecModel>();
            SourceDetailComment = "";
            SourceDetailText = "";
            IncSrcDetail = true;
            IncSrcComment = true;
            IncSrcText = false;
            IncSrcMedia = true;
            HasSrcText = false;
            HasSrcNote = false;
            FullCitation = "";
        }

        /// <summary>
        /// Returns object, so callers cast to SourceDetailModel. Building from a new instance means
        /// the media list itself is never shared. SourceDetailMedia must be non-null here, or the
        /// foreach throws.
        /// </summary>
        public object Clone()
        {
            SourceDetailModel result = new SourceDetailModel();

            result.SourceDetail = this.SourceDetail;

            foreach(MediaRecModel medrec in SourceDetailMedia)
            {
                result.SourceDetailMedia.Add((MediaRecModel)medrec.Clone());
            }
            
            result.SourceDetailComment = this.SourceDetailComment;
            result.SourceDetailText = this.SourceDetailText;
            result.IncSrcDetail = this.IncSrcDetail;
            result.IncSrcComment = this.IncSrcComment;
            result.IncSrcText = this.IncSrcText;
            result.IncSrcMedia = this.IncSrcMedia;
            result.HasSrcText = this.HasSrcText;
            result.HasSrcNote = this.HasSrcNote;
            result.FullCitation =this.FullCitation;

           return result;
        }
    }
}
