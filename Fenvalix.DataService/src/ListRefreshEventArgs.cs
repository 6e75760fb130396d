/*
 * Event data naming the list control, screen type, template group and optional template code that
 * a refresh concerns.
 */
using System;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public class ListRefreshEventArgs:EventArgs
    {
        public EListControlTypes UpdatedListType { get; set; }
        public EClzScreenTypes DataType { get; set; }
        public long TemplateGroupCode { get; set; }
        public long? TemplateCode { get; set; }

    }
}
