/*
 * Brackets work on a CloudBase with begin and end calls, pumps pending events, toggles a waiting
 * panel, and takes HTTP progress as a work count against a content length.
 */
using BRIRENEX.Cloud.Base;

namespace BRIRENEX.Common.AntiFreeze {
    public interface IAntiFreezeBase
    {  
        bool ShowWaitingPanel { get; set; }

        void DoEvents();

        void BeginWork(CloudBase parent);

        void EndWork(CloudBase parent);

        void WorkingProgress(HttpWorkType worktype, HttpRequestContext requestcontext, long workcount, long contentlength);
    }
}
