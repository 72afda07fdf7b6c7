/*
 * Decides which recipient addresses a downloaded message is delivered to. CalcExchDestination
 * compares each To and Cc address with the account's routing criteria and sorts the addressees
 * into routed, unknown in domain and left the organisation. When none of the three applies, it
 * falls back to the account's recipients for unroutable messages, then drops the recipients that
 * the dejaVu callbacks report as already served. All results are returned through ref parameters.
 * BounceMsgGetDestination picks the address a bounce goes to.
 */
using System;
using System.Collections.Generic;

using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// Routes a downloaded message to the recipients of its POP3 account by the addressees of its
    /// To and Cc headers and the recipients' routing criteria (CPop3Account.ParrRoutingCrit).
    /// </summary>
    public static class CRoutingLogic
    {
        /// <summary>
        /// Cap on the To and Cc addresses examined per message; the count before the cap is still
        /// reported in intTooManyDestCnt.
        /// </summary>
        public const int INCMSG_MaxAddresses = 2000;

        /// <summary>
        /// lstRouteTo: internal addresses the message goes to (intAllowanceLevel 1), or the recipients
        /// for unroutable messages (fCntNonRouted). lstUnknownInDomain: addressees in a domain of the
        /// account's recipients that match no recipient; lstLeftCompany: addressees on the
        /// left-the-organisation list (both null when empty). strRStratTo: one letter a addressee,
        /// r = address, k = keyword, u = unknown in domain, v = left, a = recipient for all messages.
        /// Recipients that already got the message (dejaVuGet) are left out and listed in strDescMsgIDonly.
        /// </summary>
        public static void CalcExchDestination(int intTaskNumber, COptions oOptions, CRecipients oRecipients, CPop3Account oPop3Account,
            CPop3Accounts oPop3Accounts, C_Pop3AccountRebex oPop3, bool fHdrOnly, string strSubject, int intMsgSize,
            ref string strNewToHdrForLog, ref string strRStratTo, ref List<string> lstUnknownInDomain, ref List<string> lstLeftCompany,
            ref int intAllowanceLevel, ref bool fDontDelete, ref List<string> lstRouteTo, string strMsgID, ref string strDescMsgIDonly,
            ref bool fTooManyDest, ref int intTooManyDestCnt, ref bool fCntNonRouted,
            Func<string, string, int, bool> dejaVuGet, Action<int, string, string, int> dejaVuAdd)
        {
            if (oPop3Account.ParrRoutingCrit == null)
            {
                // Built on first use and kept on the account, so later messages reuse the same
                // list.
                oPop3Account.M_MakeRoutingAtomList(oRecipients);
            }
            List<KeyValuePair<string, CRecipient>> lstCrit = oPop3Account.ParrRoutingCrit;
            List<string> lstLeft = oPop3Account.PLeftCompany ?? new List<string>();
            List<string> lstDomains = new List<string>();
            lstCrit.ForEach(c => { string d = Domain(c.Key); if (d.Length > 0 && !lstDomains.Contains(d)) lstDomains.Add(d); });

            List<string> lstAddressees = new List<string>();
            // To addresses come first, then Cc. An address in both is examined twice and adds two
            // letters to strRStratTo, but its recipient is added only once.
            for (int i = 0; i < oPop3.get_PIncToCount(fHdrOnly); i++) lstAddressees.Add(oPop3.get_PIncTo(fHdrOnly, i, C_Pop3AccountRebex.MailAddressField.Address));
            for (int i = 0; i < oPop3.get_PIncCcCount(fHdrOnly); i++) lstAddressees.Add(oPop3.get_PIncCc(fHdrOnly, i, C_Pop3AccountRebex.MailAddressField.Address));
            // Example: 2500 addressees set fTooManyDest and intTooManyDestCnt to 2500, and only
            // the first 2000 are matched.
            fTooManyDest = lstAddressees.Count > INCMSG_MaxAddresses;
            intTooManyDestCnt = lstAddressees.Count;
            if (fTooManyDest)
            {
                lstAddressees.RemoveRange(INCMSG_MaxAddresses, lstAddressees.Count - INCMSG_MaxAddresses);
            }

            List<CRecipient> lstRecips = new List<CRecipient>();
            List<string> lstUnknown = new List<string>();
            List<string> lstLeftFound = new List<string>();
            strRStratTo = string.Empty;
            // Recipients for all messages are taken before any addressee is examined, with one 'a'
            // added per such criterion.
            foreach (KeyValuePair<string, CRecipient> crit in lstCrit.FindAll(c => c.Key == CRecipient.ROUTING_AllMessages))
            {
                AddOnce(lstRecips, crit.Value);
                strRStratTo += "a";
            }
            foreach (string strAddressee in lstAddressees)
            {
                // Addresses are lowercased while criteria keys and the left list are compared as
                // stored, so only lowercase entries can match.
                string strAddr = (strAddressee ?? string.Empty).Trim().ToLowerInvariant();
                if (strAddr.Length == 0) continue;
                // The left-the-organisation check comes first, so such an addressee is never
                // routed, even when a criterion names it exactly.
                if (lstLeft.Contains(strAddr))
                {
                    lstLeftFound.Add(strAddr);
                    strRStratTo += "v";
                    continue;
                }
                List<KeyValuePair<string, CRecipient>> lstExact = lstCrit.FindAll(c => c.Key == strAddr);
                List<KeyValuePair<string, CRecipient>> lstKeyword = lstCrit.FindAll(c => c.Key.IndexOf('@') < 0 && c.Key != CRecipient.ROUTING_AllMessages && strAddr.Contains(c.Key));
                if (lstExact.Count > 0 || lstKeyword.Count > 0)
                {
                    lstExact.ForEach(c => AddOnce(lstRecips, c.Value));
                    lstKeyword.ForEach(c => AddOnce(lstRecips, c.Value));
                    // One letter per matched addressee: 'r' whenever an exact match exists, even
                    // if keywords matched as well.
                    strRStratTo += lstExact.Count > 0 ? "r" : "k";
                }
                else if (lstDomains.Contains(Domain(strAddr)))
                {
                    lstUnknown.Add(strAddr);
                    strRStratTo += "u";
                }
            }

            lstRouteTo = new List<string>();
            fCntNonRouted = false;
            foreach (CRecipient oRecip in lstRecips)
            {
                // Only ever set here, never cleared, so the caller's value stands unless a matched
                // recipient asks to keep the message. This is decided before the dejaVu filter
                // removes anyone.
                fDontDelete |= oRecip.PDontDelete;
                // Several recipients can share an SMTP address; each address is listed once, with
                // case ignored.
                if (!lstRouteTo.Exists(s => string.Equals(s, oRecip.PSmtpAddress, StringComparison.OrdinalIgnoreCase)))
                {
                    lstRouteTo.Add(oRecip.PSmtpAddress);
                }
            }
            // The fallback applies only when nothing was routed and no addressee is unknown or has
            // left; any recipient for all messages counts as routed.
            if (lstRouteTo.Count == 0 && lstLeftFound.Count == 0 && lstUnknown.Count == 0)
            {
                lstRouteTo = oPop3Account.MGetUnroutableDest(oRecipients);
                fCntNonRouted = lstRouteTo.Count > 0;
            }

            strDescMsgIDonly = string.Empty;
            // Walking backwards keeps the indexes of entries not yet visited valid after RemoveAt.
            // With both callbacks null, no address is removed or recorded.
            for (int i = lstRouteTo.Count - 1; i >= 0; i--)
            {
                if (dejaVuGet != null && dejaVuGet(lstRouteTo[i], strMsgID, intMsgSize))
                {
                    strDescMsgIDonly += (strDescMsgIDonly.Length > 0 ? ", " : string.Empty) + lstRouteTo[i];
                    lstRouteTo.RemoveAt(i);
                }
                else if (dejaVuAdd != null)
                {
                    dejaVuAdd(intTaskNumber, lstRouteTo[i], strMsgID, intMsgSize);
                }
            }

            // The level is also 0 when every destination was removed as already served.
            intAllowanceLevel = lstRouteTo.Count > 0 ? 1 : 0;
            strNewToHdrForLog = string.Join(", ", lstRouteTo.ToArray());
            // Empty results are returned as null rather than as empty lists.
            lstUnknownInDomain = lstUnknown.Count > 0 ? lstUnknown : null;
            lstLeftCompany = lstLeftFound.Count > 0 ? lstLeftFound : null;
        }

        /// <summary>
        /// Where a bounce goes: the Return-Path of the message, else its From address.
        /// </summary>
        public static string BounceMsgGetDestination(C_Pop3AccountRebex oPop3, bool fHdrOnly)
        {
            string strReturnPath = (oPop3.get_PIncMsgHeaderValue(fHdrOnly, "Return-Path") ?? string.Empty).Trim().Trim('<', '>').Trim();
            if (strReturnPath.Length > 0)
            {
                return strReturnPath;
            }
            return oPop3.get_PIncFrom(fHdrOnly, 0, C_Pop3AccountRebex.MailAddressField.Address);
        }

        private static string Domain(string strAddress)
        {
            // The split is at the last '@'; an address without '@' gives an empty domain.
            int iAt = strAddress.LastIndexOf('@');
            return iAt < 0 ? string.Empty : strAddress.Substring(iAt + 1).ToLowerInvariant();
        }

        private static void AddOnce(List<CRecipient> lst, CRecipient oRecip)
        {
            // Uses List.Contains, so duplicates are judged by CRecipient's equality.
            if (!lst.Contains(oRecip)) lst.Add(oRecip);
        }
    }
}
