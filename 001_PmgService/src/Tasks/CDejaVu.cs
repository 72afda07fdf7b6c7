using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace Pmg.Service.Tasks
{
    public class CDejaVu
    {
        public CDejaVu(int intPop3TaskNumber, int intMsgSize)
        {
            // Every new entry starts uncommitted and belongs to the adding task until that task
            // commits or rolls back.
            PInTransaction = true;
            PMsgSize = intMsgSize;
            PPop3TaskNumber = intPop3TaskNumber;
        }

        public int PMsgSize { get; private set; }

        public bool PInTransaction { get; set; }

        public int PPop3TaskNumber { get; set; }

    }

    /** 
     * VARIOUS NOTES
     * 
     * Class implements a collection of CDejaVu, intented to prevent switches from delivering same email more
     * than once in case where they got stuck just before they could delete it from the mailbox. In fact when
     * the switch sees a message in the POP3 account it first downloads the headers. If Message-ID is the same
     * as a previous one, and the message to be downloaded has same size (+/-600 bytes), we assume it's a repetition of
     * the same message.
     * 
     * This collection is held in memory, so it will never survive a service restart.
     * 
     **/ 
    public class CDejaVus
    {


        /**
         * Adds an item for the given SMTP address and Message-ID, unless one is already there
         * */
        public void MAdd(int intPop3TaskNumber, string strSmtpAddress, string strMsgID, int intMsgSize)
        {
            CDejaVu CDV;
            string strKey;
 
            CDV = new CDejaVu(intPop3TaskNumber, intMsgSize);
            strKey = MakeKey(strSmtpAddress, strMsgID);

            // An existing entry is kept as is, so a later add for the same key neither refreshes
            // its size nor changes its task number.
            if (!mDejaVus.ContainsKey(strKey))
            {
                mDejaVus.TryAdd(MakeKey(strSmtpAddress, strMsgID), CDV);
            }

        }

        /**
         * Checks whether a message with the same Message-ID and about the same size was already seen
         * */
        public bool MGet(string strSmtpAddress, string strMsgID, int intMsgSize)
        {
            string strKey;
            // A null or empty Message-ID never matches, so messages without one are never treated
            // as repeats.
            if (!String.IsNullOrEmpty(strMsgID))
            {
                strKey = MakeKey(strSmtpAddress, strMsgID);
                // A repeat needs the same key and a size within 599 bytes either way: a stored
                // 10000 matches 9401 to 10599, but 10600 does not.
                return (mDejaVus.ContainsKey(strKey) && (Math.Abs(mDejaVus[strKey].PMsgSize - intMsgSize) < 600));
            }
            return false;
        }

        public void MCommit(int intPop3TaskNumber)
        {
            foreach (var CDV in mDejaVus)
            {
                // Committing marks the task's entries as final so a later rollback of the same
                // task no longer removes them.
                if (CDV.Value.PInTransaction && CDV.Value.PPop3TaskNumber == intPop3TaskNumber)
                {
                    CDV.Value.PInTransaction = false;
                }
            }
        }

        public void MRollback(int intPop3TaskNumber)
        {
            CDejaVu oCDV;

            foreach (var strKey in mDejaVus.Keys)
            {
                // Only uncommitted entries of this task are removed; committed ones stay and keep
                // blocking repeats.
                if (mDejaVus[strKey].PInTransaction && mDejaVus[strKey].PPop3TaskNumber == intPop3TaskNumber)
                {
                    mDejaVus.TryRemove(strKey, out oCDV);
                }
            }
        }


        private string MakeKey(string strSmtpAddr, string strMsgID)
        {
            // Only the address is lowercased; the Message-ID stays case-sensitive, so "ABC" and
            // "abc" give different keys.
            return strSmtpAddr.ToLower() + "|||" + strMsgID;
        }


        // Dictionary<key:(Smtp Address lowercase + "|||" + Message ID), value:CDejaVu>
        ConcurrentDictionary<string, CDejaVu> mDejaVus = new ConcurrentDictionary<string, CDejaVu>();

    }
}
