namespace Fenvalix.Common
{
    public enum EZoomScaling
    {
        /// <summary>
        /// GridsOnly leaves edit controls at their normal size.
        /// </summary>
        Window,     //- Scale all visual controls including edit boxes, window, etc.
        GridsOnly   //- Do not scale edit controls but scale grids and other
    }
}
