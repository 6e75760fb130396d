/*
 * Adds event fields to the shared analysis base model: identity, type, title, date forms, place,
 * principal count, a main-event flag, an info rating and a subject-link title.
 */
namespace Fenvalix.Common;

public class EventAnalysisDataModel : BaseAnalysisDataModel
{
    public long EVENTID { get; set; }
    public string EventType { get; set; }
    public string EventTitle { get; set; }
    /// <summary>
    /// The year is numeric, while EventDate and EvtSortDate are separate strings that nothing here
    /// keeps in step with it.
    /// </summary>
    public long EventYear { get; set; }
    public string EventDate { get; set; }
    public string EventLocation { get; set; }
    public string EventDescription { get; set; }
    public string EvtPlaceDetail { get; set; }
    public string EvtSortDate { get; set; }
    public int EventNumPrincipals { get; set; }
    public bool IsMainEvent { get; set; }

    //EventInfo
    public int EvtInfoRating { get; set; }

    // EvtSubjectLink
    public string EvtSubjectTitle { get; set; }
}
