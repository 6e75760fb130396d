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
}
