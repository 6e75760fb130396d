/*
 * One tree-map item: a text label, a Double Count and a TClass string.
 */
using System;

namespace Fenvalix.Common
{
    public class TreeMapInfoModel
    {
        public string Text { get; set; }

        public Double Count { get; set; }

        public string TClass { get; set; }


    }
}
