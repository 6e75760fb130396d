/*
 * Seven participation states; NeedsAction is zero and so the default.
 */
namespace BRIRENEX.vFormats
{
	public enum vEventParticipationStatus
	{
		NeedsAction,
		Accepted,
		Declined,
		Tentative,
		Delegated,
		xName,
		ianaToken
	}
} 
