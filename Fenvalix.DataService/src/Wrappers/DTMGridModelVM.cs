/*
 * Wraps a DTMGridModel so that callers read and write its columns through the ModelWrapper base
 * instead of touching the model directly. Each column is a trio: a read-write property that calls
 * GetValue or SetValue, plus an OriginalValue getter and an IsChanged getter. Those two getters
 * pass the column's name as a string literal to GetOriginalValue and GetIsChanged. IsLinked alone
 * sits outside this scheme as a plain auto-property.
 */
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// The class declares no fields or logic of its own apart from IsLinked, so all tracking for
    /// the other columns lives in ModelWrapper. To add a column, copy a trio and change its name,
    /// its type argument and both string literals together.
    /// </summary>
    public class DTMGridModelVM : ModelWrapper<DTMGridModel>
    {
        /// <summary>
        /// The model goes straight to the base constructor and the class keeps no reference of its
        /// own. Every property below reaches the model only through the inherited helpers.
        /// </summary>
        public DTMGridModelVM(DTMGridModel model)
        : base(model) { }

        /// <summary>
        /// GetValue and SetValue receive no name argument here. Which model member they reach is
        /// therefore decided inside the base class, not by anything written in this file.
        /// </summary>
        public bool IsSelected
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        /// <summary>
        /// The literal "IsSelected" is the only link between this getter and the property above,
        /// and the compiler does not check it. Renaming IsSelected without editing this string and
        /// the one in IsSelectedIsChanged leaves both companions naming something the property no
        /// longer is.
        /// </summary>
        public bool IsSelectedOriginalValue
        {
            get { return GetOriginalValue<bool>("IsSelected"); }
        }

        /// <summary>
        /// Keeps no flag of its own; it asks the base class under the same literal. Whether it
        /// reads false again after a value is set back to its original is decided by GetIsChanged.
        /// </summary>
        public bool IsSelectedIsChanged
        {
            get { return GetIsChanged("IsSelected"); }
        }

        /// <summary>
        /// ID is a non-nullable long, so this getter can never return null. That differs from the
        /// long? columns such as SYNCFILEID further down.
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

        /// <summary>
        /// NameCol1 and NameCol2 are separate columns, each with its own trio. When one block is
        /// copied to make another, every literal must be updated, or the new IsChanged would report
        /// on the old column.
        /// </summary>
        public string NameCol1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string NameCol1OriginalValue
        {
            get { return GetOriginalValue<string>("NameCol1"); }
        }

        public bool NameCol1IsChanged
        {
            get { return GetIsChanged("NameCol1"); }
        }

        public string NameCol2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string NameCol2OriginalValue
        {
            get { return GetOriginalValue<string>("NameCol2"); }
        }

        public bool NameCol2IsChanged
        {
            get { return GetIsChanged("NameCol2"); }
        }

        public bool IsExternal
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IsExternalOriginalValue
        {
            get { return GetOriginalValue<bool>("IsExternal"); }
        }

        public bool IsExternalIsChanged
        {
            get { return GetIsChanged("IsExternal"); }
        }

        /// <summary>
        /// The upper-case names from ALTERNATEID onward are used as they stand, and the literals
        /// repeat each one character for character.
        /// </summary>
        public string ALTERNATEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>("ALTERNATEID"); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged("ALTERNATEID"); }
        }

        public string SUBJECTFSFTID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SUBJECTFSFTIDOriginalValue
        {
            get { return GetOriginalValue<string>("SUBJECTFSFTID"); }
        }

        public bool SUBJECTFSFTIDIsChanged
        {
            get { return GetIsChanged("SUBJECTFSFTID"); }
        }

        public string SUBJECTUIDLIST
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SUBJECTUIDLISTOriginalValue
        {
            get { return GetOriginalValue<string>("SUBJECTUIDLIST"); }
        }

        public bool SUBJECTUIDLISTIsChanged
        {
            get { return GetIsChanged("SUBJECTUIDLIST"); }
        }

        public string SYNCUNIQUEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCUNIQUEIDOriginalValue
        {
            get { return GetOriginalValue<string>("SYNCUNIQUEID"); }
        }

        public bool SYNCUNIQUEIDIsChanged
        {
            get { return GetIsChanged("SYNCUNIQUEID"); }
        }

        /// <summary>
        /// SYNCID is a long, while SYNCID1 to SYNCID4 further down are strings. The similar names
        /// do not share a type, so each trio's type argument follows its own property.
        /// </summary>
        public long SYNCID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long SYNCIDOriginalValue
        {
            get { return GetOriginalValue<long>("SYNCID"); }
        }

        public bool SYNCIDIsChanged
        {
            get { return GetIsChanged("SYNCID"); }
        }

        public long CLOOZID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long CLOOZIDOriginalValue
        {
            get { return GetOriginalValue<long>("CLOOZID"); }
        }

        public bool CLOOZIDIsChanged
        {
            get { return GetIsChanged("CLOOZID"); }
        }

        /// <summary>
        /// SYNCFILEID, EXTID, CREATEDBYID and UPDATEDBYID use long?, so their getters, original
        /// values and setters can carry null. Each of their companions passes long? as the type
        /// argument, matching the property.
        /// </summary>
        public long? SYNCFILEID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? SYNCFILEIDOriginalValue
        {
            get { return GetOriginalValue<long?>("SYNCFILEID"); }
        }

        public bool SYNCFILEIDIsChanged
        {
            get { return GetIsChanged("SYNCFILEID"); }
        }

        public long? EXTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? EXTIDOriginalValue
        {
            get { return GetOriginalValue<long?>("EXTID"); }
        }

        public bool EXTIDIsChanged
        {
            get { return GetIsChanged("EXTID"); }
        }

        /// <summary>
        /// SYNCID1 through SYNCID4 are four independent string columns. Each trio names only its
        /// own column, so they do not share change state through any literal.
        /// </summary>
        public string SYNCID1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID1OriginalValue
        {
            get { return GetOriginalValue<string>("SYNCID1"); }
        }

        public bool SYNCID1IsChanged
        {
            get { return GetIsChanged("SYNCID1"); }
        }

        public string SYNCID2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID2OriginalValue
        {
            get { return GetOriginalValue<string>("SYNCID2"); }
        }

        public bool SYNCID2IsChanged
        {
            get { return GetIsChanged("SYNCID2"); }
        }

        public string SYNCID3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID3OriginalValue
        {
            get { return GetOriginalValue<string>("SYNCID3"); }
        }

        public bool SYNCID3IsChanged
        {
            get { return GetIsChanged("SYNCID3"); }
        }

        public string SYNCID4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SYNCID4OriginalValue
        {
            get { return GetOriginalValue<string>("SYNCID4"); }
        }

        public bool SYNCID4IsChanged
        {
            get { return GetIsChanged("SYNCID4"); }
        }

        public string UIDLIST
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string UIDLISTOriginalValue
        {
            get { return GetOriginalValue<string>("UIDLIST"); }
        }

        public bool UIDLISTIsChanged
        {
            get { return GetIsChanged("UIDLIST"); }
        }

        /// <summary>
        /// CLOOZRECTYPE is a non-nullable long like ID and CLOOZID, so reading it can never give
        /// null.
        /// </summary>
        public long CLOOZRECTYPE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long CLOOZRECTYPEOriginalValue
        {
            get { return GetOriginalValue<long>("CLOOZRECTYPE"); }
        }

        public bool CLOOZRECTYPEIsChanged
        {
            get { return GetIsChanged("CLOOZRECTYPE"); }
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

        /// <summary>
        /// CREATEDDATE and UPDATEDDATE are nullable DateTime values, while Event1Date to Event3Date
        /// below are plain strings. Code that compares or sorts these must treat the two groups
        /// differently.
        /// </summary>
        public System.DateTime? CREATEDDATE
        {
            get { return GetValue<System.DateTime?>(); }
            set { SetValue(value); }
        }

        public System.DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>("CREATEDDATE"); }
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

        public System.DateTime? UPDATEDDATE
        {
            get { return GetValue<System.DateTime?>(); }
            set { SetValue(value); }
        }

        public System.DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<System.DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        public string AltNameCol1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string AltNameCol1OriginalValue
        {
            get { return GetOriginalValue<string>("AltNameCol1"); }
        }

        public bool AltNameCol1IsChanged
        {
            get { return GetIsChanged("AltNameCol1"); }
        }

        /// <summary>
        /// Event1Date through Event3Date are stored and returned as strings, and this wrapper does
        /// no parsing or format checking. Any text a caller assigns is handed to SetValue
        /// unchanged.
        /// </summary>
        public string Event1Date
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event1DateOriginalValue
        {
            get { return GetOriginalValue<string>("Event1Date"); }
        }

        public bool Event1DateIsChanged
        {
            get { return GetIsChanged("Event1Date"); }
        }

        public string Event2Date
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event2DateOriginalValue
        {
            get { return GetOriginalValue<string>("Event2Date"); }
        }

        public bool Event2DateIsChanged
        {
            get { return GetIsChanged("Event2Date"); }
        }

        public string Event3Date
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event3DateOriginalValue
        {
            get { return GetOriginalValue<string>("Event3Date"); }
        }

        public bool Event3DateIsChanged
        {
            get { return GetIsChanged("Event3Date"); }
        }

        /// <summary>
        /// The three Event*Loc columns follow the same string trio as the dates. Each matches an
        /// Event*Date only by the number in its name; nothing here ties a date to its location.
        /// </summary>
        public string Event1Loc
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event1LocOriginalValue
        {
            get { return GetOriginalValue<string>("Event1Loc"); }
        }

        public bool Event1LocIsChanged
        {
            get { return GetIsChanged("Event1Loc"); }
        }

        public string Event2Loc
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event2LocOriginalValue
        {
            get { return GetOriginalValue<string>("Event2Loc"); }
        }

        public bool Event2LocIsChanged
        {
            get { return GetIsChanged("Event2Loc"); }
        }

        public string Event3Loc
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Event3LocOriginalValue
        {
            get { return GetOriginalValue<string>("Event3Loc"); }
        }

        public bool Event3LocIsChanged
        {
            get { return GetIsChanged("Event3Loc"); }
        }

        /// <summary>
        /// IsLinked is an ordinary auto-property held on the wrapper and never goes through
        /// GetValue or SetValue. It therefore has no OriginalValue or IsChanged companion and is
        /// not read from DTMGridModel. It starts false for each new wrapper.
        /// </summary>
        public bool IsLinked { get; set; }
    }
}
