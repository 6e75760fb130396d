/*
 * Bundles a collection of conflicts with a callback that takes a ConflictResponse. The constructor
 * requires the callback, and Conflicts stays null until it is assigned. The response struct
 * selects overwrite, a desired action or an abort of the transfer.
 */
using System;
using System.Collections.ObjectModel;

namespace Fenvalix.Common
{

    public struct ConflictResponse
    {
        public bool Overwrite { get; set; }
        public EConflictAction DesiredAction { get; set; }
        public bool AbortTransfer { get; set; }
    }

    public class TransferConflictMessage
    {
        public Action<ConflictResponse>? CallBack { get; set; }
        public ObservableCollection<Conflict>? Conflicts { get; set; }
        public ESyncType RecordType { get; set; }

        public TransferConflictMessage(Action<ConflictResponse> callback)
        {
            CallBack = callback;
        }
    }
}
