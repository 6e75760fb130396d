/*
 * Declares an empty class whose only member is a public parameterless constructor.
 */
using DevExpress.Mvvm;


namespace Fenvalix.Common.BaseClasses
{
    class GridListSupport
    {
        public GridListSupport() { }
    }
}
