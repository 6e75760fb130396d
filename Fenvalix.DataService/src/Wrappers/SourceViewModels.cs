/*
 * Wraps record and lookup model objects in view-model classes that expose each model member as a
 * property backed by the shared ModelWrapper base. Each member also gets a companion property for
 * the value the base recorded as original and a flag saying whether it has changed. Reads and
 * writes go through GetValue and SetValue, so the base decides where values live and how change
 * tracking works. Three container wrappers turn a model's list of lookup rows into a
 * ChangeTrackingCollection of item wrappers and register it against that list, rejecting a model
 * whose list is null.
 */
using Fenvalix.Common;
using System;
using System.Linq;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Wraps a single researcher record: a key, postal address parts, contact details, free-text
    /// notes and two timestamps. Each one is exposed as a value, an original value and a changed
    /// flag.
    /// </summary>
    public class RESEARCHERVM : ModelWrapper<Fenvalix.Models.RESEARCHER>
    {
        /// <summary>
        /// Hands the model straight to the base; nothing else is set up here because this wrapper
        /// has no collection members to initialize.
        /// </summary>
        public RESEARCHERVM(Fenvalix.Models.RESEARCHER model)
            : base(model) { }

        /// <summary>
        /// The key is a non-nullable long, so reading it yields a number, never null.
        /// </summary>
        public long RESEARCHERID
        {
            // Neither accessor names the model member it targets, so the base must work it out
            // from the calling property; keep this property's name identical to the model member's
            // when editing.
            get => GetValue<long>();
            set => SetValue(value);
        }
        /// <summary>
        /// Paired with the property above and typed the same, so a caller can compare the current
        /// key with the one the base holds as original.
        /// </summary>
        public long RESEARCHERIDOriginalValue => GetOriginalValue<long>();
        /// <summary>
        /// Read-only and expression-bodied, so GetIsChanged is called afresh on every access rather
        /// than cached here.
        /// </summary>
        public bool RESEARCHERIDIsChanged => GetIsChanged();
        public string? NAME
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? NAMEOriginalValue => GetOriginalValue<string?>();
        public bool NAMEIsChanged => GetIsChanged();
        public string? ADDRESS1
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? ADDRESS1OriginalValue => GetOriginalValue<string?>();
        public bool ADDRESS1IsChanged => GetIsChanged();
        public string? ADDRESS2
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? ADDRESS2OriginalValue => GetOriginalValue<string?>();
        public bool ADDRESS2IsChanged => GetIsChanged();
        /// <summary>
        /// City, state and country are nullable longs, not text, so an address may leave any of
        /// them unset; null is a valid value for the wrapper.
        /// </summary>
        public long? CITYID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? CITYIDOriginalValue => GetOriginalValue<long?>();
        public bool CITYIDIsChanged => GetIsChanged();
        public long? STATEID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? STATEIDOriginalValue => GetOriginalValue<long?>();
        public bool STATEIDIsChanged => GetIsChanged();
        public string? POSTALCODE
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? POSTALCODEOriginalValue => GetOriginalValue<string?>();
        public bool POSTALCODEIsChanged => GetIsChanged();
        public long? COUNTRYID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? COUNTRYIDOriginalValue => GetOriginalValue<long?>();
        public bool COUNTRYIDIsChanged => GetIsChanged();
        public string? PHONE1
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? PHONE1OriginalValue => GetOriginalValue<string?>();
        public bool PHONE1IsChanged => GetIsChanged();
        public string? PHONE2
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? PHONE2OriginalValue => GetOriginalValue<string?>();
        public bool PHONE2IsChanged => GetIsChanged();
        public string? EMAIL
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? EMAILOriginalValue => GetOriginalValue<string?>();
        public bool EMAILIsChanged => GetIsChanged();
        public string? HOMEPAGEURL
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? HOMEPAGEURLOriginalValue => GetOriginalValue<string?>();
        public bool HOMEPAGEURLIsChanged => GetIsChanged();
        public string? ADDRNOTES
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? ADDRNOTESOriginalValue => GetOriginalValue<string?>();
        public bool ADDRNOTESIsChanged => GetIsChanged();
        public string? COMMENTS
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? COMMENTSOriginalValue => GetOriginalValue<string?>();
        public bool COMMENTSIsChanged => GetIsChanged();
        /// <summary>
        /// Both timestamps are nullable and settable like any other member; nothing in this class
        /// stamps them automatically.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get => GetValue<DateTime?>();
            set => SetValue(value);
        }
        public DateTime? CREATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool CREATEDDATEIsChanged => GetIsChanged();
        public DateTime? UPDATEDDATE
        {
            get => GetValue<DateTime?>();
            set => SetValue(value);
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool UPDATEDDATEIsChanged => GetIsChanged();
    }
    /// <summary>
    /// Wraps a link row carrying several ids, an enum target type, detail notes and display strings
    /// such as a title, an alternate id and tooltip text.
    /// </summary>
    public class RESEARCHTARGETLINKVM : ModelWrapper<Fenvalix.Models.RESEARCHTARGETLINK>
    {
        public RESEARCHTARGETLINKVM(Fenvalix.Models.RESEARCHTARGETLINK model)
            : base(model) { }

        /// <summary>
        /// Unlike the researcher key, every id on this link is nullable, so the wrapper accepts a
        /// link with any of its ids unset.
        /// </summary>
        public long? RESEARCHTARGETID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? RESEARCHTARGETIDOriginalValue => GetOriginalValue<long?>();
        public bool RESEARCHTARGETIDIsChanged => GetIsChanged();
        public long? RESEARCHOBJECTIVEID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? RESEARCHOBJECTIVEIDOriginalValue => GetOriginalValue<long?>();
        public bool RESEARCHOBJECTIVEIDIsChanged => GetIsChanged();
        public long? TARGETID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? TARGETIDOriginalValue => GetOriginalValue<long?>();
        public bool TARGETIDIsChanged => GetIsChanged();
        /// <summary>
        /// A non-nullable enum, so it can never read as null; TARGETTYPEIsChanged compares enum
        /// values, not presence.
        /// </summary>
        public EResearchTargetType TARGETTYPE
        {
            get => GetValue<EResearchTargetType>();
            set => SetValue(value);
        }
        public EResearchTargetType TARGETTYPEOriginalValue => GetOriginalValue<EResearchTargetType>();
        public bool TARGETTYPEIsChanged => GetIsChanged();
        public string? DETAILNOTES
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? DETAILNOTESOriginalValue => GetOriginalValue<string?>();
        public bool DETAILNOTESIsChanged => GetIsChanged();
        /// <summary>
        /// The mixed-case names follow the same value, original and changed pattern as the
        /// upper-case members and must still match the model's member names exactly.
        /// </summary>
        public string? LinkTitle
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? LinkTitleOriginalValue => GetOriginalValue<string?>();
        public bool LinkTitleIsChanged => GetIsChanged();
        public string? LinkAltID
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? LinkAltIDOriginalValue => GetOriginalValue<string?>();
        public bool LinkAltIDIsChanged => GetIsChanged();
        public string? AltField1
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? AltField1OriginalValue => GetOriginalValue<string?>();
        public bool AltField1IsChanged => GetIsChanged();
        public string? AltField2
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? AltField2OriginalValue => GetOriginalValue<string?>();
        public bool AltField2IsChanged => GetIsChanged();
        public string? ToolTipText
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? ToolTipTextOriginalValue => GetOriginalValue<string?>();
        public bool ToolTipTextIsChanged => GetIsChanged();
    }
    /// <summary>
    /// Wraps one row of the role lookup: a row id, a numeric role code with its descriptor, an
    /// info-type code, a standard flag and an update timestamp. RolesModelVM creates one of these
    /// for each model role.
    /// </summary>
    public class ROLELOOKUPVM : ModelWrapper<Fenvalix.Models.ROLELOOKUP>
    {
        public ROLELOOKUPVM(Fenvalix.Models.ROLELOOKUP model)
            : base(model) { }

        /// <summary>
        /// ID and ROLECODE are separate non-nullable longs; changing one does not touch the other.
        /// </summary>
        public long ID
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long IDOriginalValue => GetOriginalValue<long>();
        public bool IDIsChanged => GetIsChanged();
        public long ROLECODE
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long ROLECODEOriginalValue => GetOriginalValue<long>();
        public bool ROLECODEIsChanged => GetIsChanged();
        public string? ROLEDESCRIPTOR
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? ROLEDESCRIPTOROriginalValue => GetOriginalValue<string?>();
        public bool ROLEDESCRIPTORIsChanged => GetIsChanged();
        public long INFOTYPECODE
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long INFOTYPECODEOriginalValue => GetOriginalValue<long>();
        public bool INFOTYPECODEIsChanged => GetIsChanged();
        /// <summary>
        /// A plain bool, so it is always true or false, never null.
        /// </summary>
        public bool STANDARD
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool STANDARDOriginalValue => GetOriginalValue<bool>();
        public bool STANDARDIsChanged => GetIsChanged();
        public DateTime? UPDATEDDATE
        {
            get => GetValue<DateTime?>();
            set => SetValue(value);
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool UPDATEDDATEIsChanged => GetIsChanged();
    }
    /// <summary>
    /// Wraps the container model holding the full list of role lookups and exposes it as a
    /// change-tracking collection of ROLELOOKUPVM items.
    /// </summary>
    public class RolesModelVM : ModelWrapper<Fenvalix.Models.RolesModel>
    {
        public RolesModelVM(Fenvalix.Models.RolesModel model)
            : base(model) { }

        /// <summary>
        /// Starts null and is filled by InitializeCollectionProperties. The setter is public, but
        /// assigning a new collection here does not call RegisterCollection again.
        /// </summary>
        public ChangeTrackingCollection<ROLELOOKUPVM>? Roles { get; set; }

        /// <summary>
        /// Overrides the base hook for collection members. A null model list is rejected with
        /// ArgumentException, while an empty list is accepted and gives an empty sequence of
        /// wrappers. Each model role is wrapped in a new ROLELOOKUPVM, then the wrapper collection
        /// is registered alongside the model list.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.RolesModel model)
        {
            // The check comes first so RegisterCollection never receives a null model list, and
            // Roles stays null when the exception is thrown.
            if (model.Roles == null)
            {
                throw new ArgumentException("Roles cannot be null");
            }

            // Select is lazy, so each item wrapper is created when the collection constructor
            // enumerates the sequence. For example, three model roles give three ROLELOOKUPVM
            // items, each built on the same model object as its source row.
            Roles = new ChangeTrackingCollection<ROLELOOKUPVM>(
                model.Roles.Select(e => new ROLELOOKUPVM(e)));
            // Registration must follow the assignment, because it is given the collection just
            // built together with model.Roles, the list that collection was built from.
            RegisterCollection(Roles, model.Roles);
        }
    }
    /// <summary>
    /// Same arrangement as RolesModelVM, applied to the list of source category lookups, which
    /// becomes Categories, a collection of SOURCECATEGORYLOOKUPVM items.
    /// </summary>
    public class SourceCategoriesVM : ModelWrapper<Fenvalix.Models.SourceCategories>
    {
        public SourceCategoriesVM(Fenvalix.Models.SourceCategories model)
            : base(model) { }

        public ChangeTrackingCollection<SOURCECATEGORYLOOKUPVM>? Categories { get; set; }

        /// <summary>
        /// A null Categories list throws before anything is assigned, leaving Categories null.
        /// Otherwise each category row is wrapped and the collection is registered against
        /// model.Categories.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.SourceCategories model)
        {
            if (model.Categories == null)
            {
                throw new ArgumentException("Categories cannot be null");
            }

            Categories = new ChangeTrackingCollection<SOURCECATEGORYLOOKUPVM>(
                model.Categories.Select(e => new SOURCECATEGORYLOOKUPVM(e)));
            // Pairs the new wrapper collection with model.Categories; at this point they hold one
            // wrapper per model row.
            RegisterCollection(Categories, model.Categories);
        }
    }
    /// <summary>
    /// Wraps one category-form lookup row: a row id, a numeric form code, its text and an update
    /// timestamp. SourceCategoryFormsVM creates one of these for each row of its model.
    /// </summary>
    public class SOURCECATEGORYFORMLOOKUPVM : ModelWrapper<Fenvalix.Models.SOURCECATEGORYFORMLOOKUP>
    {
        public SOURCECATEGORYFORMLOOKUPVM(Fenvalix.Models.SOURCECATEGORYFORMLOOKUP model)
            : base(model) { }

        public long ID
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long IDOriginalValue => GetOriginalValue<long>();
        public bool IDIsChanged => GetIsChanged();
        /// <summary>
        /// The code is a non-nullable long while its text is a nullable string, so the wrapper
        /// accepts a row with a code and no text.
        /// </summary>
        public long CATEGORYFORMCODE
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long CATEGORYFORMCODEOriginalValue => GetOriginalValue<long>();
        public bool CATEGORYFORMCODEIsChanged => GetIsChanged();
        public string? CATEGORYFORM
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? CATEGORYFORMOriginalValue => GetOriginalValue<string?>();
        public bool CATEGORYFORMIsChanged => GetIsChanged();
        public DateTime? UPDATEDDATE
        {
            get => GetValue<DateTime?>();
            set => SetValue(value);
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool UPDATEDDATEIsChanged => GetIsChanged();
    }
    /// <summary>
    /// Third list container, built the same way as the other two, turning model.CategoryForms into
    /// CategoryForms.
    /// </summary>
    public class SourceCategoryFormsVM : ModelWrapper<Fenvalix.Models.SourceCategoryForms>
    {
        public SourceCategoryFormsVM(Fenvalix.Models.SourceCategoryForms model)
            : base(model) { }

        public ChangeTrackingCollection<SOURCECATEGORYFORMLOOKUPVM>? CategoryForms { get; set; }

        /// <summary>
        /// Same order as the other containers: reject a null list with ArgumentException, wrap each
        /// row, then register the wrapper collection with model.CategoryForms. For example, two
        /// rows in the model give two SOURCECATEGORYFORMLOOKUPVM items.
        /// </summary>
        protected override void InitializeCollectionProperties(Fenvalix.Models.SourceCategoryForms model)
        {
            if (model.CategoryForms == null)
            {
                throw new ArgumentException("CategoryForms cannot be null");
            }

            CategoryForms = new ChangeTrackingCollection<SOURCECATEGORYFORMLOOKUPVM>(
                model.CategoryForms.Select(e => new SOURCECATEGORYFORMLOOKUPVM(e)));
            RegisterCollection(CategoryForms, model.CategoryForms);
        }
    }
    /// <summary>
    /// Wraps one source category lookup row with the same shape as the form lookup: id, numeric
    /// code, nullable text and update timestamp. SourceCategoriesVM builds one per model row.
    /// </summary>
    public class SOURCECATEGORYLOOKUPVM : ModelWrapper<Fenvalix.Models.SOURCECATEGORYLOOKUP>
    {
        public SOURCECATEGORYLOOKUPVM(Fenvalix.Models.SOURCECATEGORYLOOKUP model)
            : base(model) { }

        public long ID
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long IDOriginalValue => GetOriginalValue<long>();
        public bool IDIsChanged => GetIsChanged();
        public long CATEGORYCODE
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long CATEGORYCODEOriginalValue => GetOriginalValue<long>();
        public bool CATEGORYCODEIsChanged => GetIsChanged();
        public string? CATEGORY
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? CATEGORYOriginalValue => GetOriginalValue<string?>();
        public bool CATEGORYIsChanged => GetIsChanged();
        public DateTime? UPDATEDDATE
        {
            get => GetValue<DateTime?>();
            set => SetValue(value);
        }
        public DateTime? UPDATEDDATEOriginalValue => GetOriginalValue<DateTime?>();
        public bool UPDATEDDATEIsChanged => GetIsChanged();
    }
    /// <summary>
    /// Wraps one field-content row: its own id, optional source and descriptor ids, a text value,
    /// and enum, flag and id members used for typing, display, sorting and lookup. Every member
    /// follows the same value, original and changed triple.
    /// </summary>
    public class SOURCEFIELDCONTENTVM : ModelWrapper<Fenvalix.Models.SOURCEFIELDCONTENT>
    {
        public SOURCEFIELDCONTENTVM(Fenvalix.Models.SOURCEFIELDCONTENT model)
            : base(model) { }

        /// <summary>
        /// FIELDID is a non-nullable long, while SOURCEID and FIELDDESCCODE are nullable, so the
        /// wrapper accepts a row with no source set.
        /// </summary>
        public long FIELDID
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long FIELDIDOriginalValue => GetOriginalValue<long>();
        public bool FIELDIDIsChanged => GetIsChanged();
        public long? SOURCEID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? SOURCEIDOriginalValue => GetOriginalValue<long?>();
        public bool SOURCEIDIsChanged => GetIsChanged();
        public long? FIELDDESCCODE
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? FIELDDESCCODEOriginalValue => GetOriginalValue<long?>();
        public bool FIELDDESCCODEIsChanged => GetIsChanged();
        /// <summary>
        /// Held as a string whatever VALUETYPE says; this wrapper does no conversion between
        /// FIELDVALUE and VALUETYPE.
        /// </summary>
        public string? FIELDVALUE
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? FIELDVALUEOriginalValue => GetOriginalValue<string?>();
        public bool FIELDVALUEIsChanged => GetIsChanged();
        /// <summary>
        /// Non-nullable long, typed the same as the INFOTYPECODE member on ROLELOOKUPVM.
        /// </summary>
        public long INFOTYPECODE
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long INFOTYPECODEOriginalValue => GetOriginalValue<long>();
        public bool INFOTYPECODEIsChanged => GetIsChanged();
        /// <summary>
        /// VALUETYPE and CONTROLTYPE are non-nullable enums, so each always holds some enum value
        /// and never null.
        /// </summary>
        public EInfoValueType VALUETYPE
        {
            get => GetValue<EInfoValueType>();
            set => SetValue(value);
        }
        public EInfoValueType VALUETYPEOriginalValue => GetOriginalValue<EInfoValueType>();
        public bool VALUETYPEIsChanged => GetIsChanged();
        public EInfoControlType CONTROLTYPE
        {
            get => GetValue<EInfoControlType>();
            set => SetValue(value);
        }
        public EInfoControlType CONTROLTYPEOriginalValue => GetOriginalValue<EInfoControlType>();
        public bool CONTROLTYPEIsChanged => GetIsChanged();
        /// <summary>
        /// Four independent bool flags; nothing here keeps them mutually exclusive, so any
        /// combination can be set.
        /// </summary>
        public bool ISPLACETYPE
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool ISPLACETYPEOriginalValue => GetOriginalValue<bool>();
        public bool ISPLACETYPEIsChanged => GetIsChanged();
        public bool ISSOURCEDETAIL
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool ISSOURCEDETAILOriginalValue => GetOriginalValue<bool>();
        public bool ISSOURCEDETAILIsChanged => GetIsChanged();
        public bool ISSOURCEFIELD
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool ISSOURCEFIELDOriginalValue => GetOriginalValue<bool>();
        public bool ISSOURCEFIELDIsChanged => GetIsChanged();
        /// <summary>
        /// SORTABLE, SORTVALUE and SORTTYPE are not linked by this wrapper: setting SORTABLE to
        /// false leaves SORTVALUE and SORTTYPE as they were.
        /// </summary>
        public bool SORTABLE
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool SORTABLEOriginalValue => GetOriginalValue<bool>();
        public bool SORTABLEIsChanged => GetIsChanged();
        public string? SORTVALUE
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? SORTVALUEOriginalValue => GetOriginalValue<string?>();
        public bool SORTVALUEIsChanged => GetIsChanged();
        public ESortType SORTTYPE
        {
            get => GetValue<ESortType>();
            set => SetValue(value);
        }
        public ESortType SORTTYPEOriginalValue => GetOriginalValue<ESortType>();
        public bool SORTTYPEIsChanged => GetIsChanged();
        /// <summary>
        /// LOOKUPID is nullable and may be left unset, whereas TABLENAMEID below is a non-nullable
        /// long that always holds a number.
        /// </summary>
        public long? LOOKUPID
        {
            get => GetValue<long?>();
            set => SetValue(value);
        }
        public long? LOOKUPIDOriginalValue => GetOriginalValue<long?>();
        public bool LOOKUPIDIsChanged => GetIsChanged();
        public long TABLENAMEID
        {
            get => GetValue<long>();
            set => SetValue(value);
        }
        public long TABLENAMEIDOriginalValue => GetOriginalValue<long>();
        public bool TABLENAMEIDIsChanged => GetIsChanged();
        public bool ISCONTENT
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }
        public bool ISCONTENTOriginalValue => GetOriginalValue<bool>();
        public bool ISCONTENTIsChanged => GetIsChanged();
        /// <summary>
        /// A second text member beside FIELDVALUE; nothing in this class copies one into the other.
        /// </summary>
        public string? FIELDVALUESTRING
        {
            get => GetValue<string?>();
            set => SetValue(value);
        }
        public string? FIELDVALUESTRINGOriginalValue => GetOriginalValue<string?>();
        public bool FIELDVALUESTRINGIsChanged => GetIsChanged();
    }
}
