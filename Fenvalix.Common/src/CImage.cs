/*
 * Plain data holder for one image record: file details, catalog IDs, a date split into day and
 * year strings, format check flags, a thumbnail byte array and update audit fields. The empty
 * constructor leaves every property at its type default.
 */
using System;

namespace Fenvalix.Common
{
    public class CImage
    {
        public int PhotoFileID { get; set; }
        public string PhotoFile { get; set; }
        public int DocumentTypeID { get; set; }
        public int MonthID { get; set; }
        public int RepositoryID { get; set; }
        public int SourceID { get; set; }
        public int EventID { get; set; }
        public int SubjectID { get; set; }
        /// <summary>
        /// Day and Year are plain strings, so nothing here checks that they form a valid date.
        /// </summary>
        public string Day { get; set; }
        public string Year { get; set; }
        public string Description { get; set; }
        public string File { get; set; }
        public String Size { get; set; }
        public bool OriginalChk { get; set; }
        public bool CopyChk { get; set; }
        public bool NegChk { get; set; }
        public bool DigitizedChk { get; set; }
        public bool SlideChk { get; set; }
        public string FileType { get; set; }
        public byte[] Thumbnail { get; set; }
        public DateTime UpdateDate { get; set; }
        public String UpdatedBy { get; set; }

        public CImage()
        {
        }
    }
}
