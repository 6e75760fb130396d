/*
 * Eight event states; Accepted, not NeedsAction, is zero and the default.
 */
namespace BRIRENEX.vFormats
{
	public enum vEventStatus
	{
		Accepted,
		NeedsAction,
		Sent,
		Tentative,
		Confirmed,
		Declined,
		Completed,
		Delegated
	}
}
