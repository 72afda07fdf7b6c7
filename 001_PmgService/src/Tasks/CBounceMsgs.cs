/*
 * Decides whether a bounce notification should go out, suppressing repeats of the same recipient,
 * reason and subject within one day. M_ShouldSend holds a lock while it prunes expired entries,
 * checks for a match and records a new entry. This means two concurrent callers cannot both get
 * true for the same key.
 */
namespace Pmg.Service.Tasks
{
    using System;
    using System.Collections.Generic;

    public class CBounceMsgs
    {
        private List<CBounceMsg> mList;
        private object lockList = new object();

        public CBounceMsgs()
        {
            mList = new List<CBounceMsg>();
        }

        public bool M_ShouldSend(String strNotifyTo, CBounceMsg.Reason enumReason, String strNotifyFor)
        {
            lock (lockList)
            {
                RemoveOldItems();
                if (IsInList(strNotifyTo, enumReason, strNotifyFor)) return false;
                mList.Add(new CBounceMsg(strNotifyTo, enumReason, strNotifyFor));
                return true;
            }
        }

        private bool IsInList(string strNotifyTo, CBounceMsg.Reason enumReason, string strNotifyFor)
        {

            foreach (CBounceMsg oMsg in mList)
            {
                // The recipient is compared ignoring case, but PNotifyFor must match exactly.
                if (String.Equals(oMsg.PNotifyTo, strNotifyTo, StringComparison.InvariantCultureIgnoreCase)
                    && oMsg.PBounceReason == enumReason
                    && String.Equals(oMsg.PNotifyFor, strNotifyFor))
                    return true;
            }
            return false;
        }

        private void RemoveOldItems()
        {
            // Walking backwards keeps RemoveAt from shifting unvisited items past the index.
            for (int intI = mList.Count - 1; intI >= 0; intI--)
            {
                // An entry sent at 10:00 keeps blocking repeats until 10:00 the next day has
                // passed.
                if (mList[intI].PLastSent.Add(new TimeSpan(1, 0, 0, 0)) < DateTime.Now)
                {
                    mList.RemoveAt(intI);
                }
            }
        }

    }
}
