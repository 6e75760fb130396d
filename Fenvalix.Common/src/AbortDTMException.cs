/*
 * Signals an operation aborted by the user; the reported message is always the same fixed text.
 */
using System;

namespace Fenvalix.Common
{
    public class AbortDTMException : Exception
    {
        public override string Message
        {
            get
            {
                return "Operation aborted by user.";
            }
        }

    }
    
}
