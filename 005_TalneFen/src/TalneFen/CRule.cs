/*
 * Holds one content rule and tests a downloaded message against it. MMatches first checks that the
 * rule is enabled and applies to the account. It then collects the texts named by PWhere from the
 * message and wraps each keyword in '*' before comparing, ignoring case, and returns at the first
 * hit. The remaining properties describe what happens on a match. PAtLeastOneAction tells whether
 * any action is set, and the display helpers turn the function and the delivery choice into text
 * and colour.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// One content-checking rule: where to look (PWhere), which keywords (';'-separated, case
    /// ignored, '*' and '?' as wildcards inside a keyword), and what to do with a message that matches.
    /// </summary>
    public class CRule
    {
        /// <summary>
        /// Pass and RULE_FUNCTION_CONTENT_CHECK are second names for PassThrough and Block; they
        /// share the values, so comparisons and casts cannot tell them apart.
        /// </summary>
        public enum RuleFunction
        {
            Block = 0,
            PassThrough = 1,
            Pass = PassThrough,
            RULE_FUNCTION_CONTENT_CHECK = Block,
        }

        /// <summary>
        /// JustAsIs and PlainAltText likewise share the values of Full and Plain.
        /// </summary>
        public enum WhatToSend
        {
            Full = 0,
            Plain = 1,
            Notify = 2,
            HtmlAltText = 3,
            JustAsIs = Full,
            PlainAltText = Plain,
        }

        public enum Where
        {
            Subject = 0,
            From = 1,
            ToCc = 2,
            Headers = 3,
            Body = 4,
            AttachmentName = 5,
        }

        public CRule()
        {
            // Strings start empty rather than null, so MMatches can split PstrKeywords without a
            // null check. The enums start at 0, which is Block, Full and Subject.
            PstrDisplayname = string.Empty;
            PstrKeywords = string.Empty;
            PstrBounceMsg = string.Empty;
            PstrBounceMsgSubjectPrefix = string.Empty;
            PfEnabled = true;
        }

        public string PstrDisplayname { get; set; }
        /// <summary>
        /// Read-only second name for PstrDisplayname.
        /// </summary>
        public string PstrDisplayName { get { return PstrDisplayname; } }
        public bool PfEnabled { get; set; }
        public RuleFunction PFunction { get; set; }
        /// <summary>
        /// Any value other than PassThrough, Block included, shows as a content check in light
        /// coral.
        /// </summary>
        public string PstrFunction { get { return PFunction == RuleFunction.PassThrough ? "Pass through" : "Content check"; } }
        public Color PDisplayColor { get { return PFunction == RuleFunction.PassThrough ? Color.LightGreen : Color.LightCoral; } }
        /// <summary>
        /// Account the rule is limited to; null = all accounts.
        /// </summary>
        public CPop3Account PPop3Account { get; set; }
        public Where PWhere { get; set; }
        public string PstrKeywords { get; set; }

        public bool PfDontDownload { get; set; }
        public bool PfSetErrorFlag { get; set; }
        public bool PfForwardToRecips { get; set; }
        public WhatToSend PWhatToSendRecips { get; set; }
        public CRecipient PDest1 { get; set; }
        public WhatToSend PWhatToSendDest1 { get; set; }
        public CRecipient PDest2 { get; set; }
        public WhatToSend PWhatToSendDest2 { get; set; }
        public bool PfSendBounceMsg { get; set; }
        public string PstrBounceMsg { get; set; }
        public string PstrBounceMsgSubjectPrefix { get; set; }
        public bool PAtLeastOneAction
        {
            // Only the flags and destinations count; a WhatToSend choice alone is not an action.
            get { return PfDontDownload || PfSetErrorFlag || PfForwardToRecips || PDest1 != null || PDest2 != null || PfSendBounceMsg; }
        }

        public static string WhatToSendToString(WhatToSend enuWhat)
        {
            switch (enuWhat)
            {
                case WhatToSend.Plain: return "Plain text";
                case WhatToSend.Notify: return "Notification only";
                case WhatToSend.HtmlAltText: return "HTML text";
                // Full, its alias and any value outside the enum all fall to the default text.
                default: return "Message as it is";
            }
        }

        public static List<string> GetListOfAttachments(C_Pop3AccountRebex oPop3)
        {
            List<string> lst = new List<string>();
            for (int i = 0; i < oPop3.PIncAttachmentCount; i++)
            {
                // Filenames are returned in the message's attachment index order.
                lst.Add(oPop3.get_PIncAttachmentData(i, C_Pop3AccountRebex.MailAttachmenField.Filename));
            }
            return lst;
        }

        /// <summary>
        /// True when the rule is enabled, applies to the account and a keyword is found; strReason
        /// tells what was found where. Body and attachments cannot be checked on headers only.
        /// </summary>
        public bool MMatches(bool fOnlyHeaders, string strSubject, C_Pop3AccountRebex oPop3, CPop3Account oPop3Account, out string strReason)
        {
            strReason = string.Empty;
            // The account restriction compares with !=, so a rule limited to one account object
            // never matches another account.
            if (!PfEnabled || (PPop3Account != null && PPop3Account != oPop3Account)) return false;
            List<string> lstTexts = new List<string>();
            switch (PWhere)
            {
                case Where.Subject:
                    lstTexts.Add(strSubject);
                    break;
                case Where.From:
                    lstTexts.Add(oPop3.get_PIncFrom(fOnlyHeaders, 0, C_Pop3AccountRebex.MailAddressField.Complete));
                    break;
                case Where.ToCc:
                    for (int i = 0; i < oPop3.get_PIncToCount(fOnlyHeaders); i++) lstTexts.Add(oPop3.get_PIncTo(fOnlyHeaders, i, C_Pop3AccountRebex.MailAddressField.Complete));
                    for (int i = 0; i < oPop3.get_PIncCcCount(fOnlyHeaders); i++) lstTexts.Add(oPop3.get_PIncCc(fOnlyHeaders, i, C_Pop3AccountRebex.MailAddressField.Complete));
                    break;
                case Where.Headers:
                    lstTexts.Add(oPop3.get_PIncMsgHeaderText(fOnlyHeaders));
                    break;
                case Where.Body:
                    // Without the full message, body and attachment rules report no match and
                    // leave strReason empty.
                    if (fOnlyHeaders) return false;
                    // Both the plain and the HTML body are searched; a null one is skipped in the
                    // loop below.
                    lstTexts.Add(oPop3.PIncBodyText);
                    lstTexts.Add(oPop3.PIncHtmlText);
                    break;
                case Where.AttachmentName:
                    if (fOnlyHeaders) return false;
                    lstTexts.AddRange(GetListOfAttachments(oPop3));
                    break;
            }
            // Keywords are tried in order and the first match wins; an empty keyword string never
            // matches.
            foreach (string strKeyword in PstrKeywords.Split(new[] { CConfig.SEP_List }, StringSplitOptions.RemoveEmptyEntries))
            {
                // The keyword is wrapped in '*' so it may match anywhere in the text. Example: "
                // Invoice*pdf" becomes "*invoice*pdf*", which matches "Your invoice.pdf". The text
                // is lowercased too, so case is ignored.
                string strPattern = "*" + strKeyword.Trim().ToLowerInvariant() + "*";
                foreach (string strText in lstTexts)
                {
                    if (strText != null && GenUtilC.CUtil.StringLike(strText.ToLowerInvariant(), strPattern))
                    {
                        // The reason shows the keyword trimmed but in its original case, with the
                        // PWhere name, e.g. "'Invoice' found in Subject".
                        strReason = string.Format("'{0}' found in {1}", strKeyword.Trim(), PWhere);
                        return true;
                    }
                }
            }
            return false;
        }
    }
}
