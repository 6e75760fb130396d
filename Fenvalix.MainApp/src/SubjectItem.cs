/*
 * Holds one subject's ID, name and selection flag; CloseWithMerger reads the ID.
 */
using System;

namespace Fenvalix.MainApp
{
    public class SubjectItem
    {
        public Int64 SubjectID { get; set; }
        public string Name { get; set; }
        public Boolean IsSelected { get; set; }
    }

}
