/*
 * Builds a flat, sorted list of every SMTP address of the recipients. Each address is tagged with
 * whether SMTP login with the recipient's POP3 credentials is asked for and whether it is
 * possible. MRefresh asks each recipient for its routing info, adds its principal address and then
 * its other addresses, skips duplicates ignoring case, sorts the list and, when real-name
 * rewriting is on, merges in the name file. The name file can add addresses that belong to no
 * recipient.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace TalneFen
{
    /// <summary>
    /// One SMTP address of a recipient: its own (principal) address or one of its other addresses.
    /// </summary>
    public class CSmtpAddress
    {
        /// <summary>
        /// SMTP login with the POP3 credentials (routing tag COutgoing.TAG_SMTPLOGIN): OK = not asked for.
        /// </summary>
        public enum SmtpCred
        {
            /// <summary>
            /// P_NoteNumber reuses these values, so 0 means no note.
            /// </summary>
            OK = 0,
            YesHasPassword = 1,
            NoPassword = 2,
            NoAccount = 3,
        }

        public CSmtpAddress(string strSmtpAddress, bool fPrincipal, CRecipient oRecipient, bool fSmtpLoginTag)
        {
            P_strSmtpAddress = strSmtpAddress;
            P_fIsPrincipalSmtpAddress = fPrincipal;
            CPop3Account oAccount = oRecipient == null ? null : oRecipient.PPop3Account;
            // No login tag gives OK. With the tag, a missing recipient or account gives NoAccount,
            // and an account with a null or empty password gives NoPassword. Example: tag set and
            // an empty password gives NoPassword, shown as "No (2)".
            P_SmtpCredStatus = !fSmtpLoginTag ? SmtpCred.OK
                : oAccount == null ? SmtpCred.NoAccount
                : string.IsNullOrEmpty(oAccount.PPop3Password) ? SmtpCred.NoPassword : SmtpCred.YesHasPassword;
            // Set only when login is possible; null otherwise.
            P_SmtpLoginPop3Account = P_SmtpCredStatus == SmtpCred.YesHasPassword ? oAccount : null;
        }

        public string P_strSmtpAddress { get; private set; }
        public bool P_fIsPrincipalSmtpAddress { get; private set; }
        public SmtpCred P_SmtpCredStatus { get; private set; }
        public CPop3Account P_SmtpLoginPop3Account { get; private set; }
        public int P_NoteNumber { get { return (int)P_SmtpCredStatus; } }
        public string P_SmtpCredStatusLabel
        {
            // Example: NoAccount gives "No (3)", and OK gives an empty label.
            get { return P_SmtpCredStatus == SmtpCred.OK ? string.Empty : P_SmtpCredStatus == SmtpCred.YesHasPassword ? "Yes" : string.Format("No ({0})", P_NoteNumber); }
        }
        public string P_NoteText
        {
            get
            {
                switch (P_SmtpCredStatus)
                {
                    case SmtpCred.NoPassword: return "The POP3 account of this recipient has no password.";
                    case SmtpCred.NoAccount: return "This recipient has no POP3 account.";
                    case SmtpCred.YesHasPassword: return "SMTP login with the credentials of the recipient's POP3 account.";
                    default: return string.Empty;
                }
            }
        }
        /// <summary>
        /// Set only by M_RewriteRealNamesDateFromFile.
        /// </summary>
        public bool P_fRewriteRealName { get; set; }
        public string P_strRewriteRealName { get; set; }
    }

    /// <summary>
    /// All SMTP addresses of the recipients, with their SMTP login status and the real names of
    /// COutgoing.P_RewriteRealNameFullFileName (lines "address=Real Name").
    /// </summary>
    public class CSmtpAddresses
    {
        private COutgoing moOutgoing;

        /// <summary>
        /// oRecipients must not be null, because MRefresh reads its PList.
        /// </summary>
        public CSmtpAddresses(CRecipients oRecipients, COutgoing oOutgoing, bool fFullCopy)
        {
            moOutgoing = oOutgoing;
            MRefresh(oRecipients, fFullCopy);
        }

        public List<CSmtpAddress> PList { get; private set; }

        public void MRefresh(CRecipients oRecipients, bool fFullCopy)
        {
            // A new list is built each time, so earlier references keep the old content.
            PList = new List<CSmtpAddress>();
            foreach (CRecipient oRecip in oRecipients.PList)
            {
                bool fAll, fLoginTag;
                List<string> lstRouting, lstOther;
                oRecip.MDispatchRoutingInfo(out fAll, out lstRouting, out lstOther, out fLoginTag);
                // The first occurrence wins: the principal address comes before the other
                // addresses, and recipients are taken in list order. An address claimed twice
                // stays with the first recipient that adds it.
                Add(new CSmtpAddress(oRecip.PSmtpAddress, true, oRecip, fLoginTag));
                lstOther.ForEach(s => Add(new CSmtpAddress(s, false, oRecip, fLoginTag)));
            }
            // Sorting happens before the real names are merged, so addresses added from the name
            // file are appended unsorted at the end.
            PList.Sort((x, y) => string.Compare(x.P_strSmtpAddress, y.P_strSmtpAddress, StringComparison.OrdinalIgnoreCase));
            // The error line and the result are ignored here.
            string strDummy;
            if (moOutgoing != null && moOutgoing.P_fRewriteRealNames)
            {
                M_RewriteRealNamesDateFromFile(out strDummy);
            }
        }

        private void Add(CSmtpAddress oAddr)
        {
            if (!string.IsNullOrEmpty(oAddr.P_strSmtpAddress) && FindItem(oAddr.P_strSmtpAddress) == null)
            {
                PList.Add(oAddr);
            }
        }

        public CSmtpAddress FindItem(string strSmtpAddress)
        {
            string strAddr = (strSmtpAddress ?? string.Empty).Trim().Trim('<', '>');
            return PList.Find(a => string.Equals(a.P_strSmtpAddress, strAddr, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Reads the real names; false when the file cannot be read. strFirstErrorLine is the first
        /// line that is not "address=Real Name" with a valid address (empty when all are).
        /// </summary>
        public bool M_RewriteRealNamesDateFromFile(out string strFirstErrorLine)
        {
            strFirstErrorLine = string.Empty;
            // With no outgoing settings or no file there are no names, and the result is true.
            if (moOutgoing == null || !File.Exists(moOutgoing.P_RewriteRealNameFullFileName))
            {
                return true;
            }
            string[] arrLines;
            try
            {
                arrLines = File.ReadAllLines(moOutgoing.P_RewriteRealNameFullFileName);
            }
            catch (Exception ex)
            {
                strFirstErrorLine = ex.Message;
                return false;
            }
            foreach (string strLine in arrLines)
            {
                if (strLine.Trim().Length == 0) continue;
                int iSep = strLine.IndexOf('=');
                bool fDummy;
                string strAddr = iSep < 0 ? string.Empty : strLine.Substring(0, iSep).Trim();
                // Lines without '=' or rejected by ValidSmtpAddr are skipped; only the first such
                // line is reported.
                if (iSep < 0 || !GenUtilC.CInetMail.ValidSmtpAddr(strAddr, out fDummy))
                {
                    if (strFirstErrorLine.Length == 0) strFirstErrorLine = strLine;
                    continue;
                }
                CSmtpAddress oAddr = FindItem(strAddr);
                if (oAddr == null)
                {
                    // An unknown address gets a new entry with status OK that is not principal.
                    oAddr = new CSmtpAddress(strAddr, false, null, false);
                    PList.Add(oAddr);
                }
                // A later line for the same address overwrites an earlier one. An empty name still
                // turns rewriting on.
                oAddr.P_strRewriteRealName = strLine.Substring(iSep + 1).Trim();
                oAddr.P_fRewriteRealName = true;
            }
            return true;
        }
    }
}
