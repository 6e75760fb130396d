/*
 * Plain data holder describing one report parameter, its display and filter settings, and its
 * ClzParamType.
 */
using Fenvalix.Common;

namespace Fenvalix.ReportService
{

    public class ReportParameterDef
    {
        public string Name;
        public string Description;
        public string Type;
        public string Filter;
        public bool Visible;
        public bool? Enabled;
        public bool Use;
        public ClzParamType ClzParamType;
    }
}
