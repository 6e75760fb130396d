/*
 * Flattens one subject of an information record into a report row. The full constructor picks the
 * subject at subjectIndex from the document model and copies three kinds of values: the subject's
 * own stored fields, the values held on its link to the document, and the role and name strings on
 * the model wrapper. It then builds a TemplatedContentSet for the same document, subject and
 * template and loads the template's form fields into it. The row therefore carries both fixed
 * subject columns and template-driven content. The parameterless constructor leaves every property
 * at its default.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.ReportService;
using System.ComponentModel;

namespace Fenvalix.ReportService
{
    /// <summary>
    /// Properties come from three sources. The shared subject record supplies Name1 to Name4
    /// through ADM5PLACE. The subject-to-document link supplies InfoRecSubjectID,
    /// InformationRecordID, ACTUALNAME1 to ACTUALNAME4 and ISPRINCIPALSUBJECT. The subject model
    /// wrapper supplies Role, ActualName and SubjectName.
    /// </summary>
    public class RptInfoRecSubject
    {
        [Description("Internal Fenvalix ID for the Subject to InfoRec link record.")]
        [DisplayName("InfoRec Subject Link ID")]
        public long InfoRecSubjectID { get; set; }

        [Description("Fenvalix ID for the Information Record.")]
        [DisplayName("Information Record ID")]
        public long InformationRecordID { get; set; }

        /// <summary>
        /// Only the full constructor builds this; after the parameterless constructor it stays
        /// null.
        /// </summary>
        [DisplayName(null)]
        public TemplatedContentSet ContentSet { get; set; }

        public long SubjectID { get; set; }
        /// <summary>
        /// Holds the display label of SubjectTypeCode, and both are set from the same stored
        /// integer, so the text and the enum agree.
        /// </summary>
        public string SUBJECTTYPE { get; set; }
        public ESubjectType SubjectTypeCode { get; set; }
        public string Name1 { get; set; }
        public string Name2 { get; set; }
        public string Name3 { get; set; }
        public string Name4 { get; set; }
        public string ALIAS { get; set; }
        public string NICKNAME { get; set; }
        public string ALTERNATEID { get; set; }
        public string ALTFIELD1 { get; set; }
        public string ALTFIELD2 { get; set; }
        public string EVENT1DATE { get; set; }
        public string EVENT1LOCATION { get; set; }
        public string EVENT1SORTDATE { get; set; }
        public string EVENT2DATE { get; set; }
        public string EVENT2LOCATION { get; set; }
        public string EVENT2SORTDATE { get; set; }
        public string EVENT3DATE { get; set; }
        public string EVENT3LOCATION { get; set; }
        public string EVENT3SORTDATE { get; set; }
        public string SEX { get; set; }
        public string EXTRA1 { get; set; }
        public string EXTRA2 { get; set; }
        public string EXTRA3 { get; set; }
        public string DESCRIPTION { get; set; }
        public string ENTITYTYPE { get; set; }

        [Description("Country where real estate/building is located.")]
        [DisplayName("Country")]
        public string ADM0PLACE { get; set; }

        [Description("Administrative subdivision where real estate/building is located, ex. State.")]
        [DisplayName("Location: 1st Administrative subdivision")]
        public string ADM1PLACE { get; set; }

        [Description("Administrative subdivision where real estate/building is located, ex. County.")]
        [DisplayName("Location: 2nd Administrative subdivision")]
        public string ADM2PLACE { get; set; }

        [Description("Administrative subdivision where real estate/building is located, ex. City.")]
        [DisplayName("Location: 3rd Administrative subdivision")]
        public string ADM3PLACE { get; set; }

        [Description("Administrative subdivision where real estate/building is located.")]
        [DisplayName("Location: 4th Administrative subdivision")]
        public string ADM4PLACE { get; set; }

        [Description("Administrative subdivision where real estate/building is located.")]
        [DisplayName("Location: 5th Administrative subdivision")]
        public string ADM5PLACE { get; set; }

        /// <summary>
        /// Taken from the template passed to the constructor, not from the record itself.
        /// </summary>
        [Description("Template code of the information record.")]
        [DisplayName("")]
        public long? TEMPLATECODE { get; set; }

        [Description("Surname or other name (business, etc) of the subject as shown.")]
        [DisplayName("Surname/main name as shown")]
        public string ACTUALNAME1 { get; set; }

        [Description("Given name of the subject as shown.")]
        [DisplayName("Given name as shown")]
        public string ACTUALNAME2 { get; set; }

        [Description("Name Prefix of the subject as shown.")]
        [DisplayName("Name Prefix as shown")]
        public string ACTUALNAME3 { get; set; }

        [Description("Name suffix of the subject as shown.")]
        [DisplayName("Name Suffix as shown")]
        public string ACTUALNAME4 { get; set; }

        [Description("Shows whether the subject is a principal person in main event.")]
        [DisplayName("Subject is Principal")]
        public bool ISPRINCIPALSUBJECT { get; set; }

        [Description("Name of the subject as shown.")]
        [DisplayName("Actual Name")]
        public string ActualName { get; set; }

        [Description("Preferred Name of the subject.")]
        [DisplayName("Subject Name")]
        public string SubjectName { get; set; }

        [Description("Subject's role (or relation) in the main event described by this Information Record.")]
        [DisplayName("Role")]
        public string Role { get; set; }

        public RptInfoRecSubject() { }
        /// <summary>
        /// subjectIndex selects the subject in docDataModelVM.DocSubjects and is also handed to the
        /// content set, so both describe the same position. includeBlankFields and
        /// combinePlaceFields only reach the content set, and eventType only reaches
        /// LoadFormFields.
        /// </summary>
        public RptInfoRecSubject(DocumentDataModelVM docDataModelVM, TEMPLATEVM templateVM, IDataService datasvc,
                                bool includeBlankFields, bool combinePlaceFields, int subjectIndex, string eventType)
        {
            DocumentSubjectModelVM docsubj = docDataModelVM.DocSubjects[subjectIndex];
            InfoRecSubjectID = docsubj.SUBJDOCLINK.SUBJECTDOCUMENTID;
            // A link whose DOCUMENTID is null yields 0 here instead of null.
            InformationRecordID = docsubj.SUBJDOCLINK.DOCUMENTID.GetValueOrDefault();
            TEMPLATECODE = templateVM.TEMPLATECODE;
            SubjectID = docsubj.Subject.SUBJECTID;
            // The stored integer type is cast to the enum first, and the label on the next line is
            // derived from that enum value.
            SubjectTypeCode = (ESubjectType)docsubj.Subject.SUBJECTTYPE;
            SUBJECTTYPE = SubjectTypeCode.GetLabel();
            Name1 = docsubj.Subject.Name1;
            Name2 = docsubj?.Subject.Name2;
            Name3 = docsubj.Subject.Name3;
            Name4 = docsubj.Subject.Name4;
            ALIAS = docsubj.Subject.ALIAS;
            NICKNAME = docsubj.Subject.NICKNAME;
            ALTERNATEID = docsubj.Subject.ALTERNATEID;
            ALTFIELD1 = docsubj.Subject.ALTFIELD1;
            ALTFIELD2 = docsubj.Subject.ALTFIELD2;
            EVENT1DATE = docsubj.Subject.EVENT1DATE;
            EVENT1LOCATION = docsubj.Subject.EVENT1LOCATION;
            EVENT1SORTDATE = docsubj.Subject.EVENT1SORTDATE;
            EVENT2DATE = docsubj.Subject.EVENT2DATE;
            EVENT2LOCATION = docsubj.Subject.EVENT2LOCATION;
            EVENT2SORTDATE = docsubj.Subject.EVENT2SORTDATE;
            EVENT3DATE = docsubj.Subject.EVENT3DATE;
            EVENT3LOCATION = docsubj.Subject.EVENT3LOCATION;
            EVENT3SORTDATE = docsubj.Subject.EVENT3SORTDATE;
            SEX = docsubj.Subject.SEX;
            EXTRA1 = docsubj.Subject.EXTRA1;
            EXTRA2 = docsubj.Subject.EXTRA2;
            EXTRA3 = docsubj.Subject.EXTRA3;
            DESCRIPTION = docsubj.Subject.DESCRIPTION;
            ENTITYTYPE = docsubj.Subject.ENTITYTYPE;

            // Place levels are copied as stored. combinePlaceFields does not touch these columns,
            // because it only goes to the content set.
            ADM0PLACE = docsubj.Subject.ADM0PLACE;
            ADM1PLACE = docsubj.Subject.ADM1PLACE;
            ADM2PLACE = docsubj.Subject.ADM2PLACE;
            ADM3PLACE = docsubj.Subject.ADM3PLACE;
            ADM4PLACE = docsubj.Subject.ADM4PLACE;
            ADM5PLACE = docsubj.Subject.ADM5PLACE;

            // These names come from the link record, not the subject, so they hold the name as
            // written on this record, separate from Name1 to Name4.
            ACTUALNAME1 = docsubj.SUBJDOCLINK.ACTUALNAME1;
            ACTUALNAME2 = docsubj.SUBJDOCLINK.ACTUALNAME2;
            ACTUALNAME3 = docsubj.SUBJDOCLINK.ACTUALNAME3;
            ACTUALNAME4 = docsubj.SUBJDOCLINK.ACTUALNAME4;

            ISPRINCIPALSUBJECT = docsubj.SUBJDOCLINK.ISPRINCIPALSUBJECT;

            // Role and both name strings come from the model wrapper, not from either stored
            // record.
            Role = docsubj.ROLE;
            ActualName = docsubj.ACTUALNAME;
            SubjectName = docsubj.NAME;

            // The content set is built after all scalar copies. It is keyed to the same document
            // ID, subject ID, template code and subjectIndex, and it is typed as information
            // record details.
            ContentSet = new TemplatedContentSet(EReportContentSetTypes.InformationRecordDetails, docDataModelVM.DocumentID, docsubj.Subject.SUBJECTID, templateVM.TEMPLATECODE, subjectIndex, string.Empty, null, includeBlankFields, combinePlaceFields, datasvc);
            // LoadFormFields must run after construction. It receives the subject type again, cast
            // from the stored value, together with the eventType passed in.
            ContentSet.LoadFormFields(docDataModelVM, templateVM, (ESubjectType)docsubj.Subject.SUBJECTTYPE, eventType);
        }
    }
}
