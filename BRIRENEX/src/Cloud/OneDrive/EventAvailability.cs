/*
 * Five availability values; Free is the default, None comes last at four.
 */
namespace BRIRENEX.Cloud.OneDrive
{
	public enum EventAvailability
	{
		Free,
		Busy,
		Tentative,
		OutOfOffice,
		None
	}
}
