/*
 * Event arguments carrying a list of `LayoutChangedType` values.
 */
using System;
using System.Collections.Generic;

namespace Fenvalix.MainApp
{
    public class MyEventArgs : EventArgs
    {
        public List<LayoutChangedType> LayoutChangedTypes { get; set; }
    }
}
