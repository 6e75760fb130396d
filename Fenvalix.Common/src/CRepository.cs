using System;

namespace Fenvalix.Common
{
    /// <summary>
    /// One repository (address record) as read from or written to an external file. IDAR is the
    /// repository's ID in the external file, ExtID the ID it was given there on export, and
    /// RepositoryID the local one.
    /// </summary>
    public class CRepository
    {
        public Int64 IDAR { get; set; }
        public Int64 ExtID { get; set; }
        public Int64 RepositoryID { get; set; }
        public String AddrName { get; set; }
        public String Address1 { get; set; }
        public String Address2 { get; set; }
        public String City { get; set; }
        public String State { get; set; }
        public String ZipCode { get; set; }
        public String Country { get; set; }
        public String Phone1 { get; set; }
        public String Phone2 { get; set; }
        public String Email { get; set; }
        public String HomePage { get; set; }
        public String AddrNotes { get; set; }
        public DateTime UpdateDate { get; set; }

        public CRepository()
        {
            this.Clear();
        }

        /// <summary>
        /// Resets the record so it can be loaded again: IDs 0, strings empty.
        /// </summary>
        public void Clear()
        {
            this.IDAR = 0;
            this.ExtID = 0;
            this.RepositoryID = 0;
            this.AddrName = "";
            this.Address1 = "";
            this.Address2 = "";
            this.City = "";
            this.State = "";
            this.ZipCode = "";
            this.Country = "";
            this.Phone1 = "";
            this.Phone2 = "";
            this.Email = "";
            this.HomePage = "";
            this.AddrNotes = "";
            this.UpdateDate = new DateTime();
        }
    }
}
