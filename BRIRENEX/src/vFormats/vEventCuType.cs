/*
 * Five calendar user types, with Individual at zero as the default.
 */
namespace BRIRENEX.vFormats
{
	public enum vEventCuType
	{
		Individual,
		Group,
		Resource,
		Room,
		Unknown
	}
} 
