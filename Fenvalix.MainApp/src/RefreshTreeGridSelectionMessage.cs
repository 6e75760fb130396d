/*
 * Carries an untyped tree grid object, the selected TreeGridRecordVM node and a DirUp flag.
 */
using Fenvalix.DataService.Wrappers;
using System;

namespace Fenvalix.MainApp
{
    public class RefreshTreeGridSelectionMessage
    {
        public Object TreeGrid { get; set; }
        public TreeGridRecordVM SelectedNode { get; set; }
        public bool DirUp { get; set; }
    }
}
