using System;
using TalneFen;

namespace Pmg.Service.Tasks
{
    /// <summary>
    /// The running state of the outgoing queue: the queued messages (read from the queue index at
    /// start), which priorities arrived, since when each priority's queue is critical, and the
    /// queue status text.
    /// </summary>
    public class COutgoingTemp
    {
        private COutgoing moOutgoing;

        public COutgoingTemp(COutgoing oOutgoing, out string strErrMsg)
        {
            moOutgoing = oOutgoing;
            PQueuedSmtpMsgs = new COblavikSmtpMsgs(oOutgoing, new CMsgsToDeleteFreeze(oOutgoing), out strErrMsg);
            PQStat = string.Empty;
        }

        public COblavikSmtpMsgs PQueuedSmtpMsgs { get; private set; }

        public bool PPriorityHighReceived { get; set; }
        public bool PPriorityNormalReceived { get; set; }
        public bool PPriorityLowReceived { get; set; }

        public DateTime? PMsgQCriticalHighPri { get; set; }
        public DateTime? PMsgQCriticalNormalPri { get; set; }
        public DateTime? PMsgQCriticalLowPri { get; set; }

        public string PQStat { get; set; }

        public bool PTransientErrorOccurred { get; set; }

        /// <summary>
        /// The size limit of the ISP relay as configured (-1: the size the relay reports, 0: none).
        /// </summary>
        public int P_IspSizeLimitToUse { get { return moOutgoing.P_IspSizeLimit; } }
    }
}
