/*
 * Names the conversion message kinds as int values counting up from 1. An unset value is therefore
 * 0, which matches no member name.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Starts at 1, so 0 is not a named member; cvEndLongDoc is 16.
    /// </summary>
    public enum EConvMsgType : int
    {
        cvBeginConversion = 1,
        cvEndConversion,
        cvError,
        cvLog,
        cvBeginTask,
        cvEndTask,
        cvBeginItem,
        cvEndItem,
        cvImageError,
        cvWarning,
        cvCountUpdate,
        cvBeginMemClear,
        cvEndMemClear,
        cvBeginLongDoc,
        cvLongDocStatus,
        cvEndLongDoc,
        /// <summary>
        /// COUNT is 17, one past cvEndLongDoc. It is an ordinary member, not a count of the sixteen
        /// above it.
        /// </summary>
        COUNT,
        DOCLINKTICKER,
        METHODBEGIN,
        METHODEND,
        ROW,
        TABLEBEGIN,
        TABLEEND,
        Begin,
        BeginRow,
        BeginTable,
        End,
        EndRow,
        EndTable,
        LogMessage,
        LongDocBegin,
        LongDocEnd,
        LongDocIncr,
        StartSweep,
        StopSweep,
        UpdateCountMessage
    }
}
