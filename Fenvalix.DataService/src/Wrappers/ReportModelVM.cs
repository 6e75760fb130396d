/*
 * Wraps a ReportModel record for editing, exposing each model field as a read-write property plus
 * OriginalValue and IsChanged companions that all go through the ModelWrapper base by a key string
 * equal to the property name. Two auto-properties, Report (a DevExpress XtraReport) and
 * PARAMETERVALUES, sit beside the model and bypass the base, so neither has an original value or a
 * change flag. The class adds no validation, collections or methods of its own, and each keyed
 * member is a direct call into the base.
 */
using System;
using Fenvalix.Models;
using DevExpress.XtraReports.UI;

namespace Fenvalix.DataService.Wrappers
{
    public class ReportModelVM : ModelWrapper<ReportModel>
    {
        /// <summary>
        /// Holds a live XtraReport object only on the wrapper. Nothing here builds it from REPX or
        /// writes it back, so the two can differ until a caller brings them into line.
        /// </summary>
        public XtraReport Report { get; set; }

        /// <summary>
        /// Upper-case like the model fields, yet untracked: assigning it bypasses SetValue, and
        /// there is no PARAMETERVALUESIsChanged.
        /// </summary>
        public string PARAMETERVALUES { get; set; }

        /// <summary>
        /// The model passes straight to ModelWrapper. This class does no setup of its own and has
        /// no InitializeCollectionProperties override.
        /// </summary>
        public ReportModelVM(ReportModel model)
            : base(model)
        {
        }

        /// <summary>
        /// ID and REPORTCODE are separate long keys and REPORTID is a string. The three are set
        /// independently, so changing one leaves the others' values untouched.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>("ID"); }
            set { SetValue(value, "ID"); }
        }

        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }

        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        public long REPORTCODE
        {
            get { return GetValue<long>("REPORTCODE"); }
            set { SetValue(value, "REPORTCODE"); }
        }

        public long REPORTCODEOriginalValue
        {
            get { return GetOriginalValue<long>("REPORTCODE"); }
        }

        public bool REPORTCODEIsChanged
        {
            get { return GetIsChanged("REPORTCODE"); }
        }

        public string REPORTID
        {
            get { return GetValue<string>("REPORTID"); }
            set { SetValue(value, "REPORTID"); }
        }

        public string REPORTIDOriginalValue
        {
            get { return GetOriginalValue<string>("REPORTID"); }
        }

        public bool REPORTIDIsChanged
        {
            get { return GetIsChanged("REPORTID"); }
        }

        public long TEMPLATEGROUPCODE
        {
            get { return GetValue<long>("TEMPLATEGROUPCODE"); }
            set { SetValue(value, "TEMPLATEGROUPCODE"); }
        }

        public long TEMPLATEGROUPCODEOriginalValue
        {
            get { return GetOriginalValue<long>("TEMPLATEGROUPCODE"); }
        }

        public bool TEMPLATEGROUPCODEIsChanged
        {
            get { return GetIsChanged("TEMPLATEGROUPCODE"); }
        }

        public string REPORTNAME
        {
            get { return GetValue<string>("REPORTNAME"); }
            set { SetValue(value, "REPORTNAME"); }
        }

        public string REPORTNAMEOriginalValue
        {
            get { return GetOriginalValue<string>("REPORTNAME"); }
        }

        public bool REPORTNAMEIsChanged
        {
            get { return GetIsChanged("REPORTNAME"); }
        }

        public string DESCRIPTION
        {
            get { return GetValue<string>("DESCRIPTION"); }
            set { SetValue(value, "DESCRIPTION"); }
        }

        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>("DESCRIPTION"); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged("DESCRIPTION"); }
        }

        /// <summary>
        /// STANDARD and DEFAULT are tracked flags. This class does not stop several wrappers from
        /// holding DEFAULT true at once, and it does not keep the two flags consistent with each
        /// other.
        /// </summary>
        public bool STANDARD
        {
            get { return GetValue<bool>("STANDARD"); }
            set { SetValue(value, "STANDARD"); }
        }

        public bool STANDARDOriginalValue
        {
            get { return GetOriginalValue<bool>("STANDARD"); }
        }

        public bool STANDARDIsChanged
        {
            get { return GetIsChanged("STANDARD"); }
        }

        public bool DEFAULT
        {
            get { return GetValue<bool>("DEFAULT"); }
            set { SetValue(value, "DEFAULT"); }
        }

        public bool DEFAULTOriginalValue
        {
            get { return GetOriginalValue<bool>("DEFAULT"); }
        }

        public bool DEFAULTIsChanged
        {
            get { return GetIsChanged("DEFAULT"); }
        }

        /// <summary>
        /// REPORTTYPE and NAVIGATIONCLASS are plain long values rather than enum types, so the
        /// setter accepts any long.
        /// </summary>
        public long REPORTTYPE
        {
            get { return GetValue<long>("REPORTTYPE"); }
            set { SetValue(value, "REPORTTYPE"); }
        }

        public long REPORTTYPEOriginalValue
        {
            get { return GetOriginalValue<long>("REPORTTYPE"); }
        }

        public bool REPORTTYPEIsChanged
        {
            get { return GetIsChanged("REPORTTYPE"); }
        }

        public long NAVIGATIONCLASS
        {
            get { return GetValue<long>("NAVIGATIONCLASS"); }
            set { SetValue(value, "NAVIGATIONCLASS"); }
        }

        public long NAVIGATIONCLASSOriginalValue
        {
            get { return GetOriginalValue<long>("NAVIGATIONCLASS"); }
        }

        public bool NAVIGATIONCLASSIsChanged
        {
            get { return GetIsChanged("NAVIGATIONCLASS"); }
        }

        /// <summary>
        /// SORTORDER is just a stored long. Nothing here sorts by it or checks for duplicate values
        /// across reports.
        /// </summary>
        public long SORTORDER
        {
            get { return GetValue<long>("SORTORDER"); }
            set { SetValue(value, "SORTORDER"); }
        }

        public long SORTORDEROriginalValue
        {
            get { return GetOriginalValue<long>("SORTORDER"); }
        }

        public bool SORTORDERIsChanged
        {
            get { return GetIsChanged("SORTORDER"); }
        }

        public bool SHOW
        {
            get { return GetValue<bool>("SHOW"); }
            set { SetValue(value, "SHOW"); }
        }

        public bool SHOWOriginalValue
        {
            get { return GetOriginalValue<bool>("SHOW"); }
        }

        public bool SHOWIsChanged
        {
            get { return GetIsChanged("SHOW"); }
        }

        /// <summary>
        /// LANDSCAPE and PAPERKIND are stored values only. This class does not apply them to the
        /// Report object.
        /// </summary>
        public bool LANDSCAPE
        {
            get { return GetValue<bool>("LANDSCAPE"); }
            set { SetValue(value, "LANDSCAPE"); }
        }

        public bool LANDSCAPEOriginalValue
        {
            get { return GetOriginalValue<bool>("LANDSCAPE"); }
        }

        public bool LANDSCAPEIsChanged
        {
            get { return GetIsChanged("LANDSCAPE"); }
        }

        public long PAPERKIND
        {
            get { return GetValue<long>("PAPERKIND"); }
            set { SetValue(value, "PAPERKIND"); }
        }

        public long PAPERKINDOriginalValue
        {
            get { return GetOriginalValue<long>("PAPERKIND"); }
        }

        public bool PAPERKINDIsChanged
        {
            get { return GetIsChanged("PAPERKIND"); }
        }

        public bool USECACHE
        {
            get { return GetValue<bool>("USECACHE"); }
            set { SetValue(value, "USECACHE"); }
        }

        public bool USECACHEOriginalValue
        {
            get { return GetOriginalValue<bool>("USECACHE"); }
        }

        public bool USECACHEIsChanged
        {
            get { return GetIsChanged("USECACHE"); }
        }

        /// <summary>
        /// REPX is a tracked string kept apart from Report. Its OriginalValue and IsChanged members
        /// refer to this string, not to the XtraReport instance.
        /// </summary>
        public string REPX
        {
            get { return GetValue<string>("REPX"); }
            set { SetValue(value, "REPX"); }
        }

        public string REPXOriginalValue
        {
            get { return GetOriginalValue<string>("REPX"); }
        }

        public bool REPXIsChanged
        {
            get { return GetIsChanged("REPX"); }
        }

        /// <summary>
        /// The audit fields use nullable types, so each can hold no value. Callers reading them
        /// must handle null.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>("CREATEDBYID"); }
            set { SetValue(value, "CREATEDBYID"); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("CREATEDBYID"); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged("CREATEDBYID"); }
        }

        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>("CREATEDDATE"); }
            set { SetValue(value, "CREATEDDATE"); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("CREATEDDATE"); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>("UPDATEDBYID"); }
            set { SetValue(value, "UPDATEDBYID"); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("UPDATEDBYID"); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged("UPDATEDBYID"); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>("UPDATEDDATE"); }
            set { SetValue(value, "UPDATEDDATE"); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }
    }
}
