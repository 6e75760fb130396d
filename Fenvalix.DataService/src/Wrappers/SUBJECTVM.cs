/*
 * Wraps one SUBJECT record for editing. Each column is a property whose getter and setter pass
 * through the base wrapper's GetValue and SetValue, with read-only OriginalValue and IsChanged
 * companions beside it. Validation is an iterator override that checks the name rule for the
 * current SUBJECTTYPE and the first character of SEX, and ReapplyValidation reruns validation
 * through the base class. GetBMDString reads only the three sort-date columns to build a short
 * year summary. The state shared by every member is the wrapped model held in the base class;
 * ExternalPerson and IsNew are the only values this class keeps itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using Fenvalix.Common;
using Fenvalix.Models;
using System.ComponentModel.DataAnnotations;
using System.Text.RegularExpressions;

namespace Fenvalix.DataService.Wrappers
{
    /// <summary>
    /// Editable wrapper around a SUBJECT model. Each column has three members: the current value,
    /// the value it held when wrapped, and whether it has changed since. The subject's kind comes
    /// from SUBJECTTYPE, not from the class, so one wrapper serves people, families, businesses,
    /// properties, ships and artifacts.
    /// </summary>
    public class SUBJECTVM : ModelWrapper<Fenvalix.Models.SUBJECT>
    {
        /// <summary>
        /// Holds a CPerson alongside the wrapped model. It is not part of the change tracking that
        /// the wrapped properties use.
        /// </summary>
        public CPerson ExternalPerson { get; set; }
        /// <summary>
        /// A plain flag outside the change tracking. Setting it does not mark any property as
        /// changed.
        /// </summary>
        public bool IsNew { get; set; }

        /// <summary>
        /// Runs validation again through the base class. Call it after changing a value that a rule
        /// depends on but that the UI did not edit, such as SUBJECTTYPE, so that stale errors are
        /// cleared or new ones appear.
        /// </summary>
        public void ReapplyValidation()
        {
            // This calls the parameterless Validate inherited from the base class, not the
            // override below, which takes a ValidationContext. The override's rules take effect
            // only through what the base class does with them. The method returns void, so the
            // caller gets no result from this call directly.
            this.Validate();
        }

        /// <summary>
        /// Yields one result per rule broken, so a blank Name1 and a bad gender entry can both be
        /// reported in the same pass. Each result names the properties it belongs to, so the
        /// message can appear beside those fields.
        /// </summary>
        public override IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // Name rules only apply when Name1 is null, empty or whitespace. A non-blank Name1
            // satisfies every subject type, so no name error is raised for it.
            if (String.IsNullOrWhiteSpace(this.Name1))
            {
                // SUBJECTTYPE is cast without a range check. An integer that matches no listed
                // member falls through the switch and yields no name error.
                switch ((ESubjectType)this.SUBJECTTYPE)
                {
                    // A family may have a blank Name1 with no error.
                    case ESubjectType.Family:
                        // The break ends the case without yielding. A family with blank Name1,
                        // Name2 and every other name field therefore gets no name error, and only
                        // the gender rule below can add a result for it.
                        break;
                    // A person passes with a blank Name1 if Name2 is non-empty. Name2 is checked
                    // with IsNullOrEmpty rather than IsNullOrWhiteSpace, so a Name2 of only spaces
                    // counts as present.
                    case ESubjectType.Person:
                        // Because the method is an iterator, none of these checks runs until the
                        // results are enumerated. Each enumeration reads the current Name1, Name2
                        // and SUBJECTTYPE again, so a list of results kept from an earlier pass
                        // can differ from what a new pass would yield.
                        if (String.IsNullOrEmpty(this.Name2))
                            yield return new ValidationResult("People must have at least a surname or a given name.", new string[] { "Name2", "Name1" });
                        // After this break, control still reaches the SEX check. A person can
                        // therefore get both this name error and a gender error in one pass.
                        break;
                    // Every non-person, non-family type requires Name1 and reports the error
                    // against Name1 alone.
                    case ESubjectType.Business:
                        // A business whose Name1 is "   " reaches this line, because
                        // IsNullOrWhiteSpace treats all-space text as blank, and gets this single
                        // result. Name2 is never consulted for this type, so filling it does not
                        // help.
                        yield return new ValidationResult("A business name is required.", new string[] { "Name1" });
                        break;
                    case ESubjectType.Building:
                        // For Building, only the message wording differs from Business. The rule
                        // is the same blank-Name1 test, and the error is tied to the same Name1
                        // field.
                        yield return new ValidationResult("A property or building name is required.", new string[] { "Name1" });
                        break;
                    case ESubjectType.Ship:
                        yield return new ValidationResult("A ship name is required.", new string[] { "Name1" });
                        break;
                    case ESubjectType.Artifact:
                        // Each named case yields at most once before its break, so at most one
                        // name error comes back per pass, whatever the subject type.
                        yield return new ValidationResult("An artifact name is required.", new string[] { "Name1" });
                        break;
                }
            }
            // An unset or whitespace-only gender is allowed; only a non-blank entry is checked.
            if (!System.String.IsNullOrWhiteSpace(this.SEX))
            {
                // Only the first character is checked: it must be one of M, F, U, X or ? in either
                // case, and any text may follow. "Male", "female" and "?" pass; "Q" fails. An
                // entry with a leading space, such as " M", also fails, because the anchor
                // requires the allowed letter to come first.
                var gendChecker = new Regex("^[mMfFuUXx?](.*)?$");
                // A new Regex is built on each call, with no options. Without those options, '.'
                // does not match a line break and '$' matches only at the end or just before a
                // final line break. "M" and "M\n" pass, but "M\nx" fails. "Unknown" passes because
                // its first letter is U.
                if (!gendChecker.IsMatch(this.SEX))
                    yield return new ValidationResult("Gender must begin with M, F, U, X, or ?.", new string[] { "SEX" });
            }
        }

        /// <summary>
        /// Builds a short summary such as "b: 1850, m: 1872, d: 1901" from the first four
        /// characters of the three sort dates. The labels treat event 1 as birth, 2 as marriage and
        /// 3 as death. Each part appears only when its sort date has more than four characters. For
        /// example, "18500312" gives "b: 1850", while a sort date of exactly "1850" is left out.
        /// Each sort date must be non-null, because Length is read without a check. If no date
        /// qualifies, the result is an empty string.
        /// </summary>
        public System.String GetBMDString()
        {
            // Tracks whether an earlier part was written, so ", " goes only between parts and
            // never at the start. For example, with only marriage and death present the result is
            // "m: 1872, d: 1901".
            Boolean b_typed = false;
            System.Text.StringBuilder returnString = new System.Text.StringBuilder();
            // The test looks only at Length, not at content. A non-numeric sort date such as
            // "abcde" passes it, and its first four characters give "b: abcd".
            if (this.EVENT1SORTDATE.Length > 4)
            {
                // Substring(0, 4) cannot run past the end here, because the Length test above
                // guarantees at least five characters.
                returnString.Append(String.Format("b: {0}", this.EVENT1SORTDATE.Substring(0, 4)));
                b_typed = true;
            } 
            // This test does not depend on the birth test. The only link between the blocks is
            // b_typed, which decides whether a separator goes first.
            if (this.EVENT2SORTDATE.Length > 4)
            {
                // b_typed is true only if the birth part was written. With birth "18500312" and
                // marriage "18720601", the builder already holds "b: 1850" and then receives ", "
                // and "m: 1872".
                if (b_typed)
                    returnString.Append(", ");
                returnString.Append(String.Format("m: {0}", this.EVENT2SORTDATE.Substring(0, 4)));
                // The flag is set here as well as after birth, because the death block must add a
                // separator if either earlier part exists. With birth too short and marriage
                // present, only this assignment makes the flag true.
                b_typed = true;
            } 
            // Death is the last part, so the flag is not set after it.
            if (this.EVENT3SORTDATE.Length > 4)
            {
                // With birth "18500312", marriage "" and death "19010105", the flag is still true
                // from birth, so the result is "b: 1850, d: 1901".
                if (b_typed)
                    returnString.Append(", ");
                returnString.Append(String.Format("d: {0}", this.EVENT3SORTDATE.Substring(0, 4)));
            }
            // The builder is local, so each call starts empty. Repeated calls on unchanged dates
            // give the same text.
            return returnString.ToString();
        }

        /// <summary>
        /// The base wrapper keeps the model passed in. Every property below reads and writes
        /// through the base accessors rather than through fields of its own.
        /// </summary>
        public SUBJECTVM(Fenvalix.Models.SUBJECT model) : base(model)
        {
        }
        /// <summary>
        /// Key of the subject. Like every value property here, the setter goes through SetValue,
        /// which is where the change tracking is recorded.
        /// </summary>
        public long SUBJECTID
        {
            // No column name is passed to GetValue, so this getter's body is the same in every
            // long property. Only the property's name and type tell the base class which value is
            // wanted.
            get { return GetValue<long>(); }
            // The setter does nothing besides SetValue. There is no range check here, so any long,
            // including zero or a negative number, is accepted as the key.
            set { SetValue(value); }
        }

        /// <summary>
        /// The value captured when the model was wrapped, for comparison or undo. Every
        /// "OriginalValue" member follows this pattern.
        /// </summary>
        public long SUBJECTIDOriginalValue
        {
            // There is no setter, so the original value cannot be replaced through this wrapper,
            // only read.
            get { return GetOriginalValue<long>(); }
        }

        /// <summary>
        /// True while SUBJECTID differs from its original value. Every "IsChanged" member follows
        /// this pattern.
        /// </summary>
        public bool SUBJECTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Stored as an int and read as ESubjectType during validation. Changing it can make a
        /// previously valid Name1 invalid.
        /// </summary>
        public int SUBJECTTYPE
        {
            // The property is stored and read as a plain int; ESubjectType is applied only by the
            // cast in Validate. Setting a number that matches no member is therefore accepted
            // here, and the name rule skips it.
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int SUBJECTTYPEOriginalValue
        {
            get { return GetOriginalValue<int>(); }
        }

        public bool SUBJECTTYPEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// A tracked flag that neither Validate nor GetBMDString reads, so changing it affects no
        /// rule or summary in this class.
        /// </summary>
        public bool ISCOMPOSITE
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISCOMPOSITEOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool ISCOMPOSITEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Name1 drives the required-name rules in Validate, so editing it changes which errors are
        /// reported.
        /// </summary>
        public string Name1
        {
            get { return GetValue<string>(); }
            // Whitespace-only text counts as blank for every rule in Validate, because the check
            // there uses IsNullOrWhiteSpace. Setting "   " on a business therefore still raises
            // the required-name error. The value is stored as given and never trimmed here.
            set { SetValue(value); }
        }

        public string Name1OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool Name1IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// For a person, Name2 alone can satisfy the name rule when Name1 is blank.
        /// </summary>
        public string Name2
        {
            get { return GetValue<string>(); }
            // For a person with a blank Name1, setting Name2 to "" or null brings the name error
            // back on the next pass. Any other value, even a single space, removes it.
            set { SetValue(value); }
        }

        public string Name2OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool Name2IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Validate does not read Name3 or Name4. A person with only these two filled still fails
        /// the name rule while Name1 and Name2 are blank.
        /// </summary>
        public string Name3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Name3OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool Name3IsChanged
        {
            get { return GetIsChanged(); }
        }

        public string Name4
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string Name4OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool Name4IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This id is nullable, so a subject may hold no value here. Nothing in this class sets
        /// NAMEID1 when Name1 changes, or sets Name1 when NAMEID1 changes; the two are edited
        /// independently.
        /// </summary>
        public long? NAMEID1
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? NAMEID1OriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool NAMEID1IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Same pattern as NAMEID1. Each NAMEID column is set on its own, and none of them is read
        /// by Validate.
        /// </summary>
        public long? NAMEID2
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? NAMEID2OriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool NAMEID2IsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? NAMEID3
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? NAMEID3OriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool NAMEID3IsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? NAMEID4
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? NAMEID4OriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool NAMEID4IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Free text with no rule in Validate, so a null or empty alias is accepted.
        /// </summary>
        public string ALIAS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ALIASOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ALIASIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// NICKNAME is not consulted by the person name rule. A nickname alone does not satisfy it
        /// when Name1 and Name2 are blank.
        /// </summary>
        public string NICKNAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string NICKNAMEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool NICKNAMEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Stored as text with no format or uniqueness check in this class.
        /// </summary>
        public string ALTERNATEID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// ALTFIELD1 and ALTFIELD2 are plain tracked strings. No method here reads them.
        /// </summary>
        public string ALTFIELD1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ALTFIELD1OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ALTFIELD1IsChanged
        {
            get { return GetIsChanged(); }
        }

        public string ALTFIELD2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ALTFIELD2OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ALTFIELD2IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This is kept apart from EVENT1SORTDATE. GetBMDString reads only the sort date, so
        /// editing this text without also changing the sort date leaves the summary as it was.
        /// </summary>
        public string EVENT1DATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT1DATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT1DATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// No method in this class reads the location, so it has no effect on validation or on the
        /// summary.
        /// </summary>
        public string EVENT1LOCATION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT1LOCATIONOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT1LOCATIONIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// GetBMDString reads the first four characters of this value as the birth year.
        /// </summary>
        public string EVENT1SORTDATE
        {
            get { return GetValue<string>(); }
            // Setting "" leaves the birth part out of GetBMDString. Any value of five or more
            // characters puts its first four into the summary, whatever they are.
            set { SetValue(value); }
        }

        public string EVENT1SORTDATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT1SORTDATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This text is independent of EVENT2SORTDATE. Only the sort date reaches GetBMDString,
        /// where it is labelled as marriage.
        /// </summary>
        public string EVENT2DATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT2DATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT2DATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string EVENT2LOCATION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT2LOCATIONOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT2LOCATIONIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// GetBMDString reads the first four characters of this value as the marriage year.
        /// </summary>
        public string EVENT2SORTDATE
        {
            get { return GetValue<string>(); }
            // This value must be non-null for GetBMDString to run. An empty string drops the
            // marriage part, and the separator before death then depends only on the birth part.
            set { SetValue(value); }
        }

        public string EVENT2SORTDATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT2SORTDATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This text is independent of EVENT3SORTDATE, which is the only death value GetBMDString
        /// reads.
        /// </summary>
        public string EVENT3DATE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT3DATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT3DATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string EVENT3LOCATION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EVENT3LOCATIONOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT3LOCATIONIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// GetBMDString reads the first four characters of this value as the death year.
        /// </summary>
        public string EVENT3SORTDATE
        {
            get { return GetValue<string>(); }
            // The death part is written last, so a qualifying value here never gets a separator
            // after it. "19010105" on its own gives "d: 1901".
            set { SetValue(value); }
        }

        public string EVENT3SORTDATEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EVENT3SORTDATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// The place-part ids for levels 0 to 5 are all nullable and set one at a time. Setting one
        /// level here does not clear or fill any other level, and no method in this class reads
        /// them.
        /// </summary>
        public long? ADM0PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM0PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM0PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ADM1PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM1PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM1PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ADM2PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM2PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM2PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ADM3PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM3PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM3PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ADM4PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM4PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM4PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ADM5PLACEPARTID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ADM5PLACEPARTIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ADM5PLACEPARTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Latitude is stored as text, with no parsing or range check in this class, so "91" or
        /// "north" is accepted as set.
        /// </summary>
        public string PLACELATITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string PLACELATITUDEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool PLACELATITUDEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Longitude follows the same pattern as latitude: plain text, with no check that the two
        /// are set together.
        /// </summary>
        public string PLACELONGITUDE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string PLACELONGITUDEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool PLACELONGITUDEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// The person name rule does not consult this field. A person with only other surnames and
        /// a blank Name1 and Name2 still fails it.
        /// </summary>
        public string OTHERSURNAMES
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string OTHERSURNAMESOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool OTHERSURNAMESIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Like OTHERSURNAMES, this is plain tracked text that Validate ignores.
        /// </summary>
        public string MARRIEDNAMES
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string MARRIEDNAMESOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool MARRIEDNAMESIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Checked in Validate only when it is non-blank, and only on its first character.
        /// </summary>
        public string SEX
        {
            get { return GetValue<string>(); }
            // The stored text is kept exactly as set. Validate checks it but never trims or
            // upper-cases it, so "f" stays lowercase after validation.
            set { SetValue(value); }
        }

        public string SEXOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool SEXIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// GetBMDString does not read this flag, so a death year can appear in the summary while it
        /// is true. Nothing here ties the two together.
        /// </summary>
        public bool ISLIVING
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool ISLIVINGOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool ISLIVINGIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Free text with no rule attached. It is not read by any method in this class.
        /// </summary>
        public string REMARKS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string REMARKSOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool REMARKSIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// EXTRA1 to EXTRA3 are plain tracked strings that no method here reads.
        /// </summary>
        public string EXTRA1
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EXTRA1OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EXTRA1IsChanged
        {
            get { return GetIsChanged(); }
        }

        public string EXTRA2
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EXTRA2OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EXTRA2IsChanged
        {
            get { return GetIsChanged(); }
        }

        public string EXTRA3
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string EXTRA3OriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool EXTRA3IsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Description is stored as given, and an empty value is not checked.
        /// </summary>
        public string DESCRIPTION
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// ENTITYTYPE and ENTITYTYPEID are set independently of each other. Validate chooses its
        /// name rule from SUBJECTTYPE, not from either of these.
        /// </summary>
        public string ENTITYTYPE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ENTITYTYPEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ENTITYTYPEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public long? ENTITYTYPEID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? ENTITYTYPEIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool ENTITYTYPEIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// The list is kept as one string, and this class does not split or parse it.
        /// </summary>
        public string UIDLIST
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string UIDLISTOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool UIDLISTIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// The matching include flag further down is named IncFSID, not IncFSFTID, so a search on
        /// one name will not find the other.
        /// </summary>
        public string FSFTID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string FSFTIDOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool FSFTIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// No format check is made here. Any string, including an empty one, is accepted.
        /// </summary>
        public string URL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// The audit columns are writable like any other property here, and nothing in this class
        /// fills them in.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// A nullable DateTime, so null is a valid stored value. This wrapper does no time zone
        /// conversion on it.
        /// </summary>
        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Same pattern as CREATEDBYID. No method in this class writes it.
        /// </summary>
        public long? UPDATEDBYID
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>(); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged(); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>(); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// ADM0PLACE shares a name stem with ADM0PLACEPARTID, but the two are set separately. Code
        /// that changes the id needs to set this text too if the two are meant to agree.
        /// </summary>
        public string ADM0PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM0PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM0PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Each ADM place text level is independent of the others and of its id. Setting level 1
        /// does not touch level 0 or level 2.
        /// </summary>
        public string ADM1PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM1PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM1PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string ADM2PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM2PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM2PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string ADM3PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM3PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM3PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string ADM4PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM4PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM4PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        public string ADM5PLACE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string ADM5PLACEOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool ADM5PLACEIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Plain text with no check here. Nothing in this class links it to SUBJECTID.
        /// </summary>
        public string LinkedID
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string LinkedIDOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool LinkedIDIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// This is a non-nullable long, unlike the nullable id columns above. It always holds a
        /// number and cannot record an absent value.
        /// </summary>
        public long IDIR
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long IDIROriginalValue
        {
            get { return GetOriginalValue<long>(); }
        }

        public bool IDIRIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// AFN is paired by name with the IncAFN flag below. Setting the flag does not require this
        /// text to be filled.
        /// </summary>
        public string AFN
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string AFNOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool AFNIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// RefNo is paired by name with IncRefNo. Neither is read by Validate.
        /// </summary>
        public string RefNo
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string RefNoOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool RefNoIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Include is one of a run of boolean Inc flags. None of them is read by Validate or
        /// GetBMDString, so setting one changes only its own value.
        /// </summary>
        public bool Include
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncludeOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncludeIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncGiven
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncGivenOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncGivenIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncSurname
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncSurnameOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncSurnameIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncPrefix
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncPrefixOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncPrefixIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncSuffix
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncSuffixOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncSuffixIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncNickname
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncNicknameOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncNicknameIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncSex
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncSexOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncSexIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// IncBirth, IncMarriage and IncDeath are separate from the sort dates. Turning IncBirth
        /// off does not drop the birth part from GetBMDString.
        /// </summary>
        public bool IncBirth
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncBirthOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncBirthIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncMarriage
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncMarriageOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncMarriageIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncDeath
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncDeathOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncDeathIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncBuried
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncBuriedOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncBuriedIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncChris
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncChrisOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncChrisIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This flag sits beside the citename text column. Setting one does not change the other.
        /// </summary>
        public bool IncCiteName
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncCiteNameOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncCiteNameIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This flag is paired by name with citeunspecifiedcomment, and the two are set
        /// independently.
        /// </summary>
        public bool IncCiteUnspecified
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncCiteUnspecifiedOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncCiteUnspecifiedIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncFamily
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncFamilyOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncFamilyIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// Role is plain text, stored as given with no check.
        /// </summary>
        public string Role
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string RoleOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool RoleIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// FamilyPsn is plain text that no method in this class reads.
        /// </summary>
        public string FamilyPsn
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string FamilyPsnOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool FamilyPsnIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// C# member names are case-sensitive, so code must use citename exactly. "CiteName" names
        /// nothing in this class, and IncCiteName is a separate bool.
        /// </summary>
        public string citename
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string citenameOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool citenameIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This column is also spelled in lower case and is matched only by that exact name.
        /// </summary>
        public string citeunspecifiedcomment
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string citeunspecifiedcommentOriginalValue
        {
            get { return GetOriginalValue<string>(); }
        }

        public bool citeunspecifiedcommentIsChanged
        {
            get { return GetIsChanged(); }
        }
        /// <summary>
        /// This flag sits beside RefNo. Setting it to true does not require RefNo to be non-blank.
        /// </summary>
        public bool IncRefNo
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncRefNoOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncRefNoIsChanged
        {
            get { return GetIsChanged(); }
        }

        public bool IncAFN
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncAFNOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        public bool IncAFNIsChanged
        {
            get { return GetIsChanged(); }
        }

        /// <summary>
        /// This is the include flag for the FSFTID column, despite the shorter name. The two are
        /// set independently.
        /// </summary>
        public bool IncFSID
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool IncFSIDOriginalValue
        {
            get { return GetOriginalValue<bool>(); }
        }

        /// <summary>
        /// Like every IsChanged member here, this getter passes no name to GetIsChanged. Only the
        /// property's own name tells the base class which value to compare.
        /// </summary>
        public bool IncFSIDIsChanged
        {
            get { return GetIsChanged(); }
        }
    }
}
