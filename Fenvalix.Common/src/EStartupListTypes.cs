/*
 * Two startup list layouts: a grid or a composite view.
 */
namespace Fenvalix.Common
{
    public enum EStartupListTypes
    { 
        Grid,
        Composite_View
    }
}
