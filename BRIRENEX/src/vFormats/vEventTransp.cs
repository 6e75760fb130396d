/*
 * Opaque or Transparent, with Opaque at zero as the default.
 */
namespace BRIRENEX.vFormats
{
	public enum vEventTransp
	{
		Opaque,
		Transparent
	}
} 
