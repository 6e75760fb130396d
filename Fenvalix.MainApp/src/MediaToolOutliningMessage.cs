/*
 * Carries an outline action, an untyped row object and a flag saying whether to select that row.
 */
using Fenvalix.Common;
using System;

namespace Fenvalix.MainApp
{
    public class MediaToolOutliningMessage
    {
        public EOutlineAction Action { get; set; }
        public object RowData { get; set; }
        public bool SelectRow { get; set; }
    }
}
