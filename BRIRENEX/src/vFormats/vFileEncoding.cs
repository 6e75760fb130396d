/*
 * File encodings: AutoDetect is the default at zero, ExternalUrl one, Base64 two.
 */
namespace BRIRENEX.vFormats
{
	public enum vFileEncoding
	{
		AutoDetect,
        ExternalUrl,
		Base64		
	}
}
