/*
 * Two enums share names in different orders: Busy is 3 in vFreeBusyStatus but 1 in vFreeBusyType.
 */
namespace BRIRENEX.vFormats
{
    public enum vFreeBusyStatus
    {   
        Free,
        BusyTentative,
        BusyUnavailable,
        Busy
    }

    public enum vFreeBusyType 
    {
        Free,
 	    Busy,
     	BusyUnavailable,
        BusyTentative,
        XName
    }
}
