/*
 * Eight image file formats, listed alphabetically and numbered 0 to 7.
 */
namespace Fenvalix.Common
{
    public enum EImageFormat
    {
        Bmp,
        Emf,
        Exif,
        Gif,
        Jpeg,
        Png,
        Tiff,
        Wmf
    }
}
