/*
 * Holds one bounce notification: whom to notify, the reason, the value it concerns and when it was
 * last sent. That time is set to the current local time at construction, and no member changes any
 * value afterwards.
 */
using System;

namespace Pmg.Service.Tasks
{
    //========================================
    // Filtering bounced messages list management
    //========================================
    public class CBounceMsg
    {
        public enum Reason { UnknownInDomain, LeftCompany, TooBig }

        public CBounceMsg(string strNotifyTo, Reason enumReason, string strNotifyFor)
        {
            PNotifyTo = strNotifyTo;
            PBounceReason = enumReason;
            PNotifyFor = strNotifyFor;
            PLastSent = DateTime.Now;
        }

        public string PNotifyTo { get; private set; }
        public DateTime PLastSent { get; private set; }
        public Reason PBounceReason { get; private set; }
        public string PNotifyFor { get; private set; }
    }
}
