using System;

namespace Pmg.Service.Tasks
{
    /// <summary>
    /// One remembered message ID of a POP3 account: when it was first seen, and whether the
    /// message was too big to download.
    /// </summary>
    public class CIncMsgID
    {
        /// <summary>
        /// The first-seen date of a message that was deleted on the server in this session: the
        /// entry is dropped when the account's IDs are stored.
        /// </summary>
        public static readonly DateTime DATE_DeleteImm = new DateTime(2000, 1, 1);

        /// <summary>
        /// The first-seen date given for a stored date that cannot be used: counting starts again
        /// today, so the message does not expire at once.
        /// </summary>
        public static DateTime DATE_FirstSeen_Default { get { return DateTime.Today; } }

        public CIncMsgID(string strMsgID)
        {
            PID = strMsgID;
            PFirstSeen = DateTime.Now;
        }

        public string PID { get; private set; }
        public DateTime PFirstSeen { get; set; }
        public bool PTooBig { get; set; }
        public int PMsgSize { get; set; }

        /// <summary>
        /// The ID without spaces, line breaks and angle brackets; empty when nothing is left.
        /// </summary>
        public static string CleanMsgID(string strMsgID)
        {
            if (string.IsNullOrEmpty(strMsgID))
                return string.Empty;
            return strMsgID.Replace("\r", string.Empty).Replace("\n", string.Empty).Trim().Trim('<', '>').Trim();
        }
    }
}
