using DevExpress.Mvvm;
using System.Collections.Generic;

namespace Fenvalix.Common;

/// <summary>
/// Groups event/info-record pairs under one location text. EventIRs starts null.
/// </summary>
public class EventLocationListModel : BindableBase
{
    public int EventCount { get; set; }
    public string LocationText { get; set; }
    public List<EventInfoRecModel> EventIRs { get; set; }
}
