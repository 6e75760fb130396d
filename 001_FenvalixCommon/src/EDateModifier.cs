namespace Fenvalix.Common
{
    /// <summary>
    /// Values are stored by position, so new members go only at the end. The dm entries are
    /// qualifiers and the dp entries are characterizations.
    /// </summary>
    public enum EDateModifier
    {
        //	NOTE: These must remain in order, for DB support
        //	NOTE: Date/Time Characterizations treated as DateModifiers
        dmNone,
        dmExact,
        dmAbout,
        dmCalculated,
        dmEstimated,
        dmMaybe,
        dmPerhaps,
        dmApparently,
        dmLikely,
        dmPossibly,
        dmProbably,
        dmCertainly,
        dmCirca,
        dmSay,
        dmWFTEst,
        dmBanns,
        dmLic,
        dmFrom,
        dmTo,
        dmFromTo,
        dmSince,
        dmUntil,
        dmBy,
        dmOr,
        dmBefore,
        dmAfter,
        dmBetween,
        dmAnd,
        dmHyphen,
        /// <summary>
        /// dpNone begins the characterization block; dmNone and dpNone are different values.
        /// </summary>
        dpNone,
        dpDead,
        dpDeceased,
        dpChild,
        dpInfant,
        dpStillborn,
        dpYoung,
        dpSubmitted,
        dpCleared,
        dpUncleared,
        dpCompleted,
        dpCancelled,
        dpBic,
        dpDns,
        dpDnsCan,
        dpSeeNotes,
        dpPre1970,
        dpDone,
        dpPrivate,
        dpBanns,
        dpLic,
        dpNotMarried,
        dpNeverMarried,
        dpUnknown,
    }
}
