/*
 * Carries a zoom scale value that defaults to 1 when it is not assigned.
 */
namespace Fenvalix.Common
{
    public class ZoomScaleChangeMessage
    {
        public double ZoomScale {  get; set; } = 1;
    }
}
