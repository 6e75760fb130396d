/*
 * Analysis field kinds valued 0 to 3, with Qty as the zero default.
 */
namespace Fenvalix.Common
{
    public enum EAnalysisFieldType : int
    {
        Qty = 0,
        Subjects,
        Events,
        Families
    }
    
}
