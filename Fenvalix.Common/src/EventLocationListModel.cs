using DevExpress.Mvvm;
using System.Collections.Generic;

namespace Fenvalix.Common;

/// <summary>
/// Groups event/info-record pairs under one location text. EventIRs starts null.
/// </summary>
public class EventLocationListModel : BindableBase
{
    /// <summary>There is no report group of events: the report service files such reports under "All Types".</summary>
    public const long EVENT_TEMPLATE_GROUP = 222189896813385245L;
    public int EventCount { get; set; }
    public string LocationText { get; set; }
    public List<EventInfoRecModel> EventIRs { get; set; }
}
