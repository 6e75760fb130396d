namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService.Wrappers;

    /// <summary>
    /// A Boxing Message that is sent in order to request a record be edited.
    /// </summary>
    public class EditRecordRequestMessage
    {
        /// <summary>
        /// The class of record + the type of record if needed.
        /// </summary>
        public EOverlayScreenType RecordClass { get; set; }

        /// <summary>
        /// Optional -- When RecordClass == EOverlayScreenType?
        /// </summary>
        public long? RecordType { get; set; }

        /// <summary>
        /// The optional Primary Key of the record that has to be edited.
        /// Will be ignored if the IsNew flag is on.
        /// </summary>
        public long? RecordID { get; set; }

        /// <summary>
        /// Creates a new record - the RecordID field is then superfluous.
        /// </summary>
        public bool IsNewItem { get; set; }

        /// <summary>
        /// Creates a copy of the existing record.
        /// </summary>
        public bool IsNewCopy { get; set; }

        /// <summary>
        /// It was added to make it easier to map from 
        /// Properties.EditRecordRequest message objects
        /// </summary>
        public long? SubjectID { get; set; }

        /// <summary>
        /// The primary key for the parent project record (if applicable)
        /// </summary>
        /// <remarks>
        /// This value is a duplicate of the ParentProject property below, but provides
        /// a representation that's easier for other classes to use (e.g. strings for keys)
        /// </remarks>
        public long? ProjectID { get; set; }

        /// <summary>
        /// The primary key for the Source record to be used (if applicable)
        /// </summary>
        public long? SourceID { get; set; }

        /// <summary>
        /// The primary key for the Repository record to be used (if applicable)
        /// </summary>
        public long? RepositoryID { get; set; }

        /// <summary>
        /// The primary key for the parent Research Objective (if applicable)
        /// </summary>
        /// <remarks>
        /// This value is a duplicate of the ParentResearchObjective property below, but provides
        /// a representation that's easier for other classes to use (e.g. strings for keys)
        /// </remarks>
        public long? ResearchObjectiveID { get; set; }

        /// <summary>
        /// The parent project record
        /// </summary>
        public PROJECTVM ParentProject { get; set; }

        /// <summary>
        /// The parent research objective
        /// </summary>
        public RESEARCHOBJECTIVEVM ParentResearchObjective { get; set; }

        /// <summary>
        /// The parent task
        /// </summary>
        public RESEARCHTASKVM ParentTask { get; set; }

        /// <summary>
        /// This is used when a new record is created from a pop-up template
        /// add to main template from pop-up
        /// </summary>
        public long? NewTemplateCode { get; set; }

        /// <summary>
        /// Default Constructor
        /// </summary>
        public EditRecordRequestMessage()
        {
            // Every nullable ID and parent starts null, and both flags start false. A bare message
            // therefore edits no record and creates nothing until the sender sets RecordID,
            // IsNewItem or IsNewCopy. Receivers must treat null as "not supplied" rather than as a
            // zero key. If IsNewItem is set, RecordID is ignored, so a sender that sets both gets
            // a new record. ProjectID and ResearchObjectiveID mirror ParentProject and
            // ParentResearchObjective, and nothing here keeps each pair in sync. A sender that
            // sets one side must set the other itself, or receivers reading different sides will
            // disagree. NewTemplateCode stays null except when a record is created from a pop-up
            // template.
            RecordType = null;
            RecordID = null;
            IsNewCopy = false;
            IsNewItem = false;
            SubjectID = null;
            ProjectID = null;
            SourceID = null;
            RepositoryID = null;
            ResearchObjectiveID = null;
            ParentProject = null;
            ParentResearchObjective = null;
            ParentTask = null;
            NewTemplateCode = null;
        }
    }
}
