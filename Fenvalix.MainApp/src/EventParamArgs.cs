/*
 * Event arguments that carry a single settable boolean flag for handlers to read.
 */
using System;

namespace Fenvalix.MainApp
{
    public class EventParamArgs : EventArgs
    {
        public bool AlternateAction { get; set; }
    }
}
