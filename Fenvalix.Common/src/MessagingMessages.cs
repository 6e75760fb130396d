using DevExpress.Mvvm;

namespace Fenvalix.Common {
    /// <summary>
    /// Message sent when the primary external file link changes; either ID may be null.
    /// </summary>
    public class PrimaryExternalLinkChangeMessage {
        public long? NewExtFileID { get; set; }
        public long? PrevExtFileID { get; set; }
        public string FilePath { get; set; }
    }

    public class ValidationChangeMessage {
        public ETemplateLevelType EditorType { get; set; }
        public bool IsValid { get; set; }
    }

    public class EnableMainTabsMessage {
        public bool EnableMainTabs { get; set; }
    }

    public class ReadyToGenEventsMessage {
        public bool DenyAction { get; set; }
    }

    public class ViewerActionMessage {
        public EMediaOwnerType EditorType { get; set; }
        public EViewerActions ViewerAction { get; set; }
    }

    /// <summary>Sent by the data service when the open database changes; empty when none is open.</summary>
    public class DbPathChangeMessage {
        public string DbPath { get; set; }
    }

    /// <summary>Sent when the user changes a form field, so the views of that level and context can follow.</summary>
    public class FormFieldChangeMessage {
        public long ID { get; set; }
        public object Value { get; set; }
        public ETemplateLevelType Level { get; set; }
        public EEditorContext EditorContext { get; set; }
        public long InfoType { get; set; }
        public EInfoValueType valueType { get; set; }
        public bool ResetAsCopySource { get; set; }
        public string Validation { get; set; }
    }

    /// <summary>Asks the documents view to offer the subjects that a deletion left without links.</summary>
    public class CheckOrphansSubjectsMessage {
        public long? DocumentID { get; set; }
        public ESubjectType SubjectType { get; set; }
        public bool DocumentDeleted { get; set; }
        public bool AllowDelete { get; set; }
        public System.Collections.Generic.List<long> RemovedSubjectIDs { get; set; }
    }

    public class ViewerUseModeMessage {
        public EMediaOwnerType OwnerType { get; set; }
        public EMediaViewerUseModes ViewerUseMode { get; set; }
    }
}
