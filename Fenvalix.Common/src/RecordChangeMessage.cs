
namespace Fenvalix.Common
{
    /// <summary>
    /// Announces that a record shown on a screen has changed; ID's meaning depends on ScreenType.
    /// </summary>
    public class RecordChangeMessage
    {
        public EClzScreenTypes ScreenType { get; set; }
        public long ID { get; set; }  //can be sourceid, subjectid, familyid, etc
        public bool IsNew { get; set; } //Set to true when user is in process of adding new subject, event, source 
        public bool LinkSubject { get; set; } = false; //Link a subject, the linking param when needed
    }
}
