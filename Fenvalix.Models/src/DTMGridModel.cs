/*
 * Holds one row for a selectable grid, with two display-name columns, external sync identifiers, a
 * record type, audit fields and up to three event dates and places kept as text. The type stores
 * values only and has no logic.
 */
namespace Fenvalix.Models
{
    using System;
    using DevExpress.Mvvm;

    public class DTMGridModel
    {
        public bool IsSelected { get; set; }

        public long ID { get; set; }

        public string NameCol1 { get; set; }

        public string NameCol2 { get; set; }

        public bool IsExternal { get; set; }

        public string ALTERNATEID { get; set; }

        public string SUBJECTFSFTID { get; set; }

        public string SUBJECTUIDLIST { get; set; }

        public string SYNCUNIQUEID { get; set; }

        /// <summary>
        /// SYNCID and CLOOZID are non-nullable and read 0 when unset, while SYNCFILEID and EXTID
        /// are nullable, so "no value" shows up differently depending on the field.
        /// </summary>
        public long SYNCID { get; set; }

        public long CLOOZID { get; set; }

        public long? SYNCFILEID { get; set; }

        public long? EXTID { get; set; }

        public string SYNCID1 { get; set; }

        public string SYNCID2 { get; set; }

        public string SYNCID3 { get; set; }

        public string SYNCID4 { get; set; }

        public string UIDLIST { get; set; }

        public long CLOOZRECTYPE { get; set; }

        /// <summary>
        /// The audit values are nullable, so rows built without audit data leave them null rather
        /// than at a default date.
        /// </summary>
        public long? CREATEDBYID { get; set; }

        public DateTime? CREATEDDATE { get; set; }

        public long? UPDATEDBYID { get; set; }

        public DateTime? UPDATEDDATE { get; set; }

        public string AltNameCol1 { get; set; }

        public string Event1Date { get; set; }

        public string Event2Date { get; set; }

        public string Event3Date { get; set; }

        public string Event1Loc { get; set; }

        public string Event2Loc { get; set; }

        public string Event3Loc { get; set; }
    }
}
