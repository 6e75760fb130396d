/*
 * Wraps a TEMPLATE model for editing: its columns and two save-option flags are exposed as value,
 * original-value and changed-flag triples backed by the ModelWrapper base, and its BANDHEADERS
 * block is wrapped in a BandHeaderBlockVM registered with the base in InitializeComplexProperties.
 * Validate reports a missing TITLE. SUBJECTTYPE is treated as a bit set that
 * GetAllowedSubjectTypes filters enum entries against and GetActiveSubjectType resolves to one
 * value by a fixed priority. HasPrimaryField answers from a cached flag that CheckPrimaryField
 * fills from the details layout of an ITemplateLib, so the first call scans and later calls reuse
 * the answer until CheckPrimaryField runs again.
 */
using Fenvalix.Common;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Fenvalix.DataService.Wrappers
{
    public class TEMPLATEVM : ModelWrapper<Fenvalix.Models.TEMPLATE>
    {
        /// <summary>
        /// Setup of BANDHEADERS is not done here but in the InitializeComplexProperties override
        /// below.
        /// </summary>
        public TEMPLATEVM(Fenvalix.Models.TEMPLATE model) : base(model) { }

        /// <summary>
        /// Each column follows the same triple; the string passed to GetOriginalValue and
        /// GetIsChanged repeats the property name, so a rename has to update that literal as well.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }

        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        public long TEMPLATECODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long TEMPLATECODEOriginalValue
        {
            get { return GetOriginalValue<long>("TEMPLATECODE"); }
        }

        public bool TEMPLATECODEIsChanged
        {
            get { return GetIsChanged("TEMPLATECODE"); }
        }

        public string TITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }

        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        /// <summary>
        /// EVENTTYPECODE and the other long? columns can hold null, and their OriginalValue
        /// companions are nullable too, so comparisons between them must allow for null.
        /// </summary>
        public long? EVENTTYPECODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? EVENTTYPECODEOriginalValue
        {
            get { return GetOriginalValue<long?>("EVENTTYPECODE"); }
        }

        public bool EVENTTYPECODEIsChanged
        {
            get { return GetIsChanged("EVENTTYPECODE"); }
        }

        public long FORMATTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long FORMATTYPEOriginalValue
        {
            get { return GetOriginalValue<long>("FORMATTYPE"); }
        }

        public bool FORMATTYPEIsChanged
        {
            get { return GetIsChanged("FORMATTYPE"); }
        }

        public bool USERDEFINED
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool USERDEFINEDOriginalValue
        {
            get { return GetOriginalValue<bool>("USERDEFINED"); }
        }

        public bool USERDEFINEDIsChanged
        {
            get { return GetIsChanged("USERDEFINED"); }
        }

        public string SHORTLABEL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SHORTLABELOriginalValue
        {
            get { return GetOriginalValue<string>("SHORTLABEL"); }
        }

        public bool SHORTLABELIsChanged
        {
            get { return GetIsChanged("SHORTLABEL"); }
        }

        public string HELPTEXT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string HELPTEXTOriginalValue
        {
            get { return GetOriginalValue<string>("HELPTEXT"); }
        }

        public bool HELPTEXTIsChanged
        {
            get { return GetIsChanged("HELPTEXT"); }
        }

        public bool SHOW
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool SHOWOriginalValue
        {
            get { return GetOriginalValue<bool>("SHOW"); }
        }

        public bool SHOWIsChanged
        {
            get { return GetIsChanged("SHOW"); }
        }

        public long HEADERROWHEIGHT
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long HEADERROWHEIGHTOriginalValue
        {
            get { return GetOriginalValue<long>("HEADERROWHEIGHT"); }
        }

        public bool HEADERROWHEIGHTIsChanged
        {
            get { return GetIsChanged("HEADERROWHEIGHT"); }
        }

        public int PAGES
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int PAGESOriginalValue
        {
            get { return GetOriginalValue<int>("PAGES"); }
        }

        public bool PAGESIsChanged
        {
            get { return GetIsChanged("PAGES"); }
        }

        public int SORTORDER
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int SORTORDEROriginalValue
        {
            get { return GetOriginalValue<int>("SORTORDER"); }
        }

        public bool SORTORDERIsChanged
        {
            get { return GetIsChanged("SORTORDER"); }
        }

        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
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
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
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
            get { return GetValue<long?>(); }
            set { SetValue(value); }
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
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        public long? PLACEFORMATCODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? PLACEFORMATCODEOriginalValue
        {
            get { return GetOriginalValue<long?>("PLACEFORMATCODE"); }
        }

        public bool PLACEFORMATCODEIsChanged
        {
            get { return GetIsChanged("PLACEFORMATCODE"); }
        }

        /// <summary>
        /// A template's TEMPLATEGROUPCODE is long? while TEMPLATEGROUPVM.TEMPLATEGROUPCODE is a
        /// plain long, so matching a template to its group has to allow for a template with no
        /// code.
        /// </summary>
        public long? TEMPLATEGROUPCODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? TEMPLATEGROUPCODEOriginalValue
        {
            get { return GetOriginalValue<long?>("TEMPLATEGROUPCODE"); }
        }

        public bool TEMPLATEGROUPCODEIsChanged
        {
            get { return GetIsChanged("TEMPLATEGROUPCODE"); }
        }

        public int C3DOCTYPE
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int C3DOCTYPEOriginalValue
        {
            get { return GetOriginalValue<int>("C3DOCTYPE"); }
        }

        public bool C3DOCTYPEIsChanged
        {
            get { return GetIsChanged("C3DOCTYPE"); }
        }

        public long LANGUAGE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long LANGUAGEOriginalValue
        {
            get { return GetOriginalValue<long>("LANGUAGE"); }
        }

        public bool LANGUAGEIsChanged
        {
            get { return GetIsChanged("LANGUAGE"); }
        }

        public bool ISMULTISUBJTYPE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISMULTISUBJTYPEOriginalValue
        {
            get { return GetOriginalValue<bool>("ISMULTISUBJTYPE"); }
        }

        public bool ISMULTISUBJTYPEIsChanged
        {
            get { return GetIsChanged("ISMULTISUBJTYPE"); }
        }

        /// <summary>
        /// SUBJECTTYPE is read as a bit set by GetAllowedSubjectTypes and GetActiveSubjectType, so
        /// setting it changes what both return.
        /// </summary>
        public long SUBJECTTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SUBJECTTYPEOriginalValue
        {
            get { return GetOriginalValue<long>("SUBJECTTYPE"); }
        }

        public bool SUBJECTTYPEIsChanged
        {
            get { return GetIsChanged("SUBJECTTYPE"); }
        }

        public long? DEFAULTCITETEMPLATE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? DEFAULTCITETEMPLATEOriginalValue
        {
            get { return GetOriginalValue<long?>("DEFAULTCITETEMPLATE"); }
        }

        public bool DEFAULTCITETEMPLATEIsChanged
        {
            get { return GetIsChanged("DEFAULTCITETEMPLATE"); }
        }

        public string DEFAULTCOLUMNS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string DEFAULTCOLUMNSOriginalValue
        {
            get { return GetOriginalValue<string>("DEFAULTCOLUMNS"); }
        }

        public bool DEFAULTCOLUMNSIsChanged
        {
            get { return GetIsChanged("DEFAULTCOLUMNS"); }
        }

        /// <summary>
        /// BANDHEADERS is a plain auto-property, not routed through GetValue/SetValue and without
        /// OriginalValue or IsChanged companions; only InitializeComplexProperties passes it to
        /// RegisterComplex, and assigning a new instance later does not register that instance.
        /// </summary>
        public BandHeaderBlockVM BANDHEADERS { get; set; }

        /// <summary>
        /// Rejects a model whose BANDHEADERS is null with an ArgumentException, so a TEMPLATE must
        /// carry a band-header block before it is wrapped. Otherwise the wrapper is stored in the
        /// property before RegisterComplex is called, so the property already holds the registered
        /// instance.
        /// </summary>
        protected override void InitializeComplexProperties(Fenvalix.Models.TEMPLATE model)
        {
            if (model.BANDHEADERS == null)
                throw new ArgumentException("BANDHEADERS cannot be null");

            BANDHEADERS = new BandHeaderBlockVM(model.BANDHEADERS);
            RegisterComplex(BANDHEADERS);
        }

        /// <summary>
        /// ClearOldCommonOnSave and ClearOldDetailsOnSave use the same GetValue/SetValue path as
        /// the model columns, so they get original values and changed flags under the names given
        /// in their literals.
        /// </summary>
        public bool ClearOldCommonOnSave
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ClearOldCommonOnSaveOriginalValue
        {
            get { return GetOriginalValue<bool>("ClearOldCommonOnSave"); }
        }

        public bool ClearOldCommonOnSaveIsChanged
        {
            get { return GetIsChanged("ClearOldCommonOnSave"); }
        }

        public bool ClearOldDetailsOnSave
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ClearOldDetailsOnSaveOriginalValue
        {
            get { return GetOriginalValue<bool>("ClearOldDetailsOnSave"); }
        }

        public bool ClearOldDetailsOnSaveIsChanged
        {
            get { return GetIsChanged("ClearOldDetailsOnSave"); }
        }

        /// <summary>
        /// Cache for HasPrimaryField: null means no check has run yet; CheckPrimaryField sets it to
        /// false first and to true on a match.
        /// </summary>
        private bool? _hasPrimaryField;

        /// <summary>
        /// FieldSetModelVM and FieldPagesSetModelVM are untracked auto-properties; nothing in this
        /// class reads or assigns them.
        /// </summary>
        public FieldSetModelVM FieldSetModelVM { get; set; }

        public FieldPagesSetModelVM FieldPagesSetModelVM { get; set; }

        /// <summary>
        /// Runs CheckPrimaryField only while the cache is null, so the templateLib passed on the
        /// first call decides the answer and later arguments are ignored until CheckPrimaryField is
        /// called directly. The cast cannot meet null, since CheckPrimaryField assigns false before
        /// anything else; if the scan then throws, the cache is already false, so a later call
        /// returns false without scanning.
        /// </summary>
        public bool HasPrimaryField(ITemplateLib templateLib)
        {
            if (_hasPrimaryField == null)
                CheckPrimaryField(templateLib);

            return (bool)_hasPrimaryField;
        }

        /// <summary>
        /// Checks only TITLE: null, empty or whitespace-only text yields one ValidationResult
        /// tagged with the member name "TITLE". Being an iterator, the check runs when the results
        /// are enumerated, not when Validate is called.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            if (string.IsNullOrWhiteSpace(TITLE))
            {
                yield return new ValidationResult("Title is required", new[] { nameof(TITLE) });
            }
        }

        /// <summary>
        /// Builds a new list on each call from the ESubjectType entries returned by GetEnumList, in
        /// that order, keeping an entry when all of its bits are set in SUBJECTTYPE. Example: with
        /// SUBJECTTYPE 6, an entry of value 4 passes (6 &amp; 4 = 4) and one of value 1 fails (6
        /// &amp; 1 = 0); an entry of value 0 would pass for any SUBJECTTYPE, since x &amp; 0 is 0.
        /// </summary>
        public List<EnumLabelBinder> GetAllowedSubjectTypes()
        {
            var allowedSubjectTypes = new List<EnumLabelBinder>();

            var results = EnumBindingExt.GetEnumList<ESubjectType>();
            // The Count guard keeps RemoveAt from throwing on an empty list; the first entry is
            // dropped and never tested against SUBJECTTYPE.
            if (results.Count > 0)
                results.RemoveAt(0);

            foreach (var eType in results)
            {
                if ((SUBJECTTYPE & eType.IntValue) == eType.IntValue)
                    allowedSubjectTypes.Add(eType);                
            }

            return allowedSubjectTypes;
        }

        /// <summary>
        /// Returns the first subject type whose bits are all set in SUBJECTTYPE, testing Patient,
        /// Donor, CBU, MaternalDonor, then ProductSubject, or 0 when none match. The order is a
        /// priority: with the Donor and CBU bits set and Patient not, the result is Donor, so
        /// reordering the branches changes the answer for combined values.
        /// </summary>
        public long GetActiveSubjectType()
        {
            if ((SUBJECTTYPE & (long)ESubjectType.Patient) == (long)ESubjectType.Patient)
                return (long)ESubjectType.Patient;
            else if ((SUBJECTTYPE & (long)ESubjectType.Donor) == (long)ESubjectType.Donor)
                return (long)ESubjectType.Donor;
            else if ((SUBJECTTYPE & (long)ESubjectType.CBU) == (long)ESubjectType.CBU)
                return (long)ESubjectType.CBU;
            else if ((SUBJECTTYPE & (long)ESubjectType.MaternalDonor) == (long)ESubjectType.MaternalDonor)
                return (long)ESubjectType.MaternalDonor;
            else if ((SUBJECTTYPE & (long)ESubjectType.ProductSubject) == (long)ESubjectType.ProductSubject)
                return (long)ESubjectType.ProductSubject;
            else
                return 0;
        }

        /// <summary>
        /// Recomputes the cache unconditionally, so calling it after the layout changes refreshes
        /// what HasPrimaryField returns. A null layout or one with no pages leaves the result
        /// false.
        /// </summary>
        public void CheckPrimaryField(ITemplateLib templateLib)
        {
            _hasPrimaryField = false;

            // GetDetailsLayout is called again for each use, so the null check, the page-count
            // check and the loop each see whatever the library returns at that moment.
            if (templateLib.GetDetailsLayout() != null &&
                 templateLib.GetDetailsLayout().Pages.Count > 0)
            {
                // Only the first page is scanned, and the loop stops at the first field whose
                // INFOTYPECODE equals SUBJ_DOC_PRINCIPAL_INFOTYPECODE; matching fields on later
                // pages never count.
                foreach (FieldModelVM field in templateLib.GetDetailsLayout().Pages[0].Fields)
                {
                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_PRINCIPAL_INFOTYPECODE)
                    {
                        _hasPrimaryField = true;
                        break;
                    }
                }
            }
        }
    }
}
