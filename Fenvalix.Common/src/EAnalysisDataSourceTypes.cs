/*
 * Data sources an analysis display can draw from, valued 0 to 4, each with a display label; the
 * upper-case names are aliases sharing those values.
 */
namespace Fenvalix.Common
{
    public enum EAnalysisDataSourceTypes : int
    {
        [EnumLabel("Empty Display")]    EmptyDisplay = 0,
        [EnumLabel("Source-IR Pivot")]  SrcIRPivot,
        [EnumLabel("Subject-IR Pivot")] SubjIRPivot,
        [EnumLabel("Events Pivot")]     EventsPivot,
        [EnumLabel("Families Pivot")]   FamiliesPivot,
        // Names other parts give the members above.
        NONE = EmptyDisplay,
        INFORECS = SrcIRPivot,
        SUBJECTINFORECS = SubjIRPivot,
        EVENTINFORECS = EventsPivot,
        FAMILYINFORECS = FamiliesPivot
    }
}
