/*
 * Image types declared on one line; None is zero and Png three.
 */
namespace BRIRENEX.vFormats
{
    public enum vImageType
    {
        None,Gif,Jpeg,Png
    }
}
