/*
 * Keeps the content-checking rules in a list that is read from and written back to an XML file in
 * the config folder, together with INI-backed settings for spam checking, virus checking and the
 * SMTP rejection replies. The constructor stores the config, POP3 accounts and recipients, and
 * MRefresh reads the INI values and builds new CSpamAssassin and CVirusCheck objects. The rule
 * list stays empty until M_FromXML or M_UpdFileDataAndCheck fills it. Rules hold references to
 * account and recipient objects that are looked up by key or address at load time and saved back
 * as those keys. When an account or recipient is removed, MSetPop3AccountRefToNull or
 * MSetRecipientRefsToNull must clear those references so that the next MToXml writes an empty
 * value. M_ContentCheck walks PList in order and stops at the first rule that matches.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

using GenUtilC;
using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// The content-checking rules (PmgRules.xml in the config folder, checked in list order, only
    /// when licensed), the SpamAssassin and virus-check settings, and the replies by which the
    /// internal mail server rejects spam ([Anti-spam] in the main INI file).
    /// </summary>
    public class CRules
    {
        /// <summary>
        /// PFileName combines this name with PConfigFolder on every access.
        /// </summary>
        public const string XMLFILE_Rules = "PmgRules.xml";
        /// <summary>
        /// Only MToXml writes this root name; M_FromXML does not check the name of the document
        /// element.
        /// </summary>
        private const string XML_Root = "Content_Rules_Root";
        private const string XML_Rule = "Rule";
        /// <summary>
        /// Section that MRefresh reads and M_ToFileMailSrvAntiSpam writes.
        /// </summary>
        private const string SECTION_AntiSpam = "Anti-spam";

        /// <summary>
        /// SpamAssassin settings ([SpamAssassin] in the main INI file).
        /// </summary>
        public class CSpamAssassin
        {
            /// <summary>
            /// Stored in the INI file as its integer value and cast back on read without a range
            /// check.
            /// </summary>
            public enum SPAMASS_Fwd
            {
                Recipients = 0,
                Discard = 1,
                Other = 2,
            }

            private const string SECTION = "SpamAssassin";
            private CConfig moConfig;

            /// <summary>
            /// Reads every setting once, at construction. The defaults are: disabled, 250 kB, high
            /// level not handled apart, level "10" and both forwards set to Recipients.
            /// </summary>
            public CSpamAssassin(CConfig oConfig, CRecipients oRecipients)
            {
                moConfig = oConfig;
                IniReader oIni = new IniReader(oConfig.ConfigIniFile);
                PfEnabled = oIni.ReadBoolean(SECTION, "Enabled", false);
                PSizeLimit_kB = oIni.ReadInteger(SECTION, "Size limit kB", 250);
                PHiSpamFwdSpecial = oIni.ReadBoolean(SECTION, "High level spam apart", false);
                // Kept and written back as a string, not a number.
                PHiSpamLevel = oIni.ReadString(SECTION, "High spam level", "10");
                PSpamFwd = (SPAMASS_Fwd)oIni.ReadInteger(SECTION, "Spam forward", (int)SPAMASS_Fwd.Recipients);
                PHiSpamFwd = (SPAMASS_Fwd)oIni.ReadInteger(SECTION, "High level spam forward", (int)SPAMASS_Fwd.Recipients);
                // An empty address, or one that matches no recipient, gives null. M_ToFile then
                // writes an empty string, so an address that does not resolve is lost at the next
                // save.
                PSpamFwdToRecip = FindRecipient(oRecipients, oIni.ReadString(SECTION, "Spam forward to", string.Empty));
                PHiSpamFwdToRecip = FindRecipient(oRecipients, oIni.ReadString(SECTION, "High level spam forward to", string.Empty));
            }

            public bool PfEnabled { get; set; }
            public int PSizeLimit_kB { get; set; }
            public bool PHiSpamFwdSpecial { get; set; }
            public string PHiSpamLevel { get; set; }
            public SPAMASS_Fwd PSpamFwd { get; set; }
            public SPAMASS_Fwd PHiSpamFwd { get; set; }
            public CRecipient PSpamFwdToRecip { get; set; }
            public CRecipient PHiSpamFwdToRecip { get; set; }

            /// <summary>
            /// True when SpamAssassin is on and the message is within the size limit (fOverSizeLimit otherwise).
            /// </summary>
            public bool M_SpamCheckThisMessage(int intMsgSize, CPop3Account oPop3Account, out bool fOverSizeLimit)
            {
                // The byte count is divided by 1024 with integer division, which truncates. With
                // the limit at 250: 256,000 bytes gives 250, which is not over; 257,024 bytes
                // gives 251, which is over. A limit of zero or less means no limit. When the check
                // is disabled, fOverSizeLimit is false.
                fOverSizeLimit = PfEnabled && PSizeLimit_kB > 0 && intMsgSize / 1024 > PSizeLimit_kB;
                return PfEnabled && !fOverSizeLimit;
            }

            /// <summary>
            /// Returns true only if every Write succeeds. The &amp;= operator still evaluates each
            /// Write after a failure, so later keys are written anyway.
            /// </summary>
            public bool M_ToFile()
            {
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);
                bool fOk = true;
                fOk &= oIni.Write(SECTION, "Enabled", PfEnabled);
                fOk &= oIni.Write(SECTION, "Size limit kB", PSizeLimit_kB);
                fOk &= oIni.Write(SECTION, "High level spam apart", PHiSpamFwdSpecial);
                fOk &= oIni.Write(SECTION, "High spam level", PHiSpamLevel ?? string.Empty);
                fOk &= oIni.Write(SECTION, "Spam forward", (int)PSpamFwd);
                fOk &= oIni.Write(SECTION, "High level spam forward", (int)PHiSpamFwd);
                fOk &= oIni.Write(SECTION, "Spam forward to", PSpamFwdToRecip == null ? string.Empty : PSpamFwdToRecip.PSmtpAddress);
                fOk &= oIni.Write(SECTION, "High level spam forward to", PHiSpamFwdToRecip == null ? string.Empty : PHiSpamFwdToRecip.PSmtpAddress);
                return fOk;
            }
        }

        private CConfig moConfig;
        /// <summary>
        /// Licence flag set by MRefresh. While it is false, M_ContentCheck returns no hit without
        /// looking at any rule.
        /// </summary>
        private bool mfAllowRules;
        private CPop3Accounts moPop3Accounts;
        private CRecipients moRecipients;

        /// <summary>
        /// PList is created before MRefresh runs, but no rules are loaded here.
        /// </summary>
        public CRules(CConfig oConfig, bool fAllowRules, CPop3Accounts oPop3Accounts, CRecipients oRecipients)
        {
            moConfig = oConfig;
            moPop3Accounts = oPop3Accounts;
            moRecipients = oRecipients;
            PList = new List<CRule>();
            MRefresh(fAllowRules);
        }

        /// <summary>
        /// Re-reads the INI settings; M_FromXML then reloads the rules.
        /// </summary>
        public void MRefresh(bool fAllowRules)
        {
            // Both settings objects are replaced by new ones, so a reference taken earlier keeps
            // the old values.
            mfAllowRules = fAllowRules;
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            // A missing key gives 0 or an empty string.
            P_RejectedAsSpamSmtpErr = oIni.ReadInteger(SECTION_AntiSpam, "Rejected as spam SMTP error", 0);
            P_RejectedAsSpamSmtpResponse = oIni.ReadString(SECTION_AntiSpam, "Rejected as spam SMTP response", string.Empty);
            P_RejectedAsSpamSmtpErr2 = oIni.ReadInteger(SECTION_AntiSpam, "Rejected as spam SMTP error 2", 0);
            P_RejectedAsSpamSmtpResponse2 = oIni.ReadString(SECTION_AntiSpam, "Rejected as spam SMTP response 2", string.Empty);
            PSpamAssassin = new CSpamAssassin(moConfig, moRecipients);
            PVirusCheck = new CVirusCheck(moConfig, moRecipients);
        }

        public List<CRule> PList { get; private set; }
        public CSpamAssassin PSpamAssassin { get; private set; }
        public CVirusCheck PVirusCheck { get; private set; }
        public string PSaveErrMsg { get; private set; }
        public string PFileName { get { return Path.Combine(moConfig.PConfigFolder, XMLFILE_Rules); } }
        public string P_LabelLeftOrgList { get { return "Left the organisation"; } }
        /// <summary>
        /// Only enabled rules count here.
        /// </summary>
        public bool PWeHaveAttCheck { get { return PList.Exists(r => r.PfEnabled && r.PWhere == CRule.Where.AttachmentName); } }
        /// <summary>
        /// Disabled rules count here as well.
        /// </summary>
        public bool P_fWeHavePop3AccountSelectiveRules { get { return PList.Exists(r => r.PPop3Account != null); } }
        public int P_RejectedAsSpamSmtpErr { get; set; }
        public int P_RejectedAsSpamSmtpErr2 { get; set; }
        public string P_RejectedAsSpamSmtpResponse { get; set; }
        public string P_RejectedAsSpamSmtpResponse2 { get; set; }

        /// <summary>
        /// Unlike CSpamAssassin.M_ToFile, the results of Write are ignored and nothing is returned.
        /// </summary>
        public void M_ToFileMailSrvAntiSpam()
        {
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            oIni.Write(SECTION_AntiSpam, "Rejected as spam SMTP error", P_RejectedAsSpamSmtpErr);
            oIni.Write(SECTION_AntiSpam, "Rejected as spam SMTP response", P_RejectedAsSpamSmtpResponse ?? string.Empty);
            oIni.Write(SECTION_AntiSpam, "Rejected as spam SMTP error 2", P_RejectedAsSpamSmtpErr2);
            oIni.Write(SECTION_AntiSpam, "Rejected as spam SMTP response 2", P_RejectedAsSpamSmtpResponse2 ?? string.Empty);
        }

        /// <summary>
        /// First enabled rule that matches, in list order; never a hit while rules are not licensed.
        /// On headers only, a rule that needs the downloaded message (not a pass-through, not
        /// "don't download") is no hit yet: the check of the whole message finds it.
        /// </summary>
        public bool M_ContentCheck(bool fOnlyHeaders, string strSubject, C_Pop3AccountRebex oPop3, CPop3Account oPop3Account, out CRule oActiveRule, out string strReason)
        {
            // Both outs are set before the licence test, so a caller always receives defined
            // values.
            strReason = string.Empty;
            oActiveRule = null;
            if (!mfAllowRules) return false;
            foreach (CRule oRule in PList)
            {
                // Each call overwrites strReason, so when nothing matches it holds whatever the
                // last MMatches set.
                if (oRule.MMatches(fOnlyHeaders, strSubject, oPop3, oPop3Account, out strReason))
                {
                    // A header match that needs the body ends the scan with no hit, so later rules
                    // are not tried in this pass. The full check then starts again at the first
                    // rule.
                    if (fOnlyHeaders && oRule.PFunction != CRule.RuleFunction.PassThrough && !oRule.PfDontDownload) return false;
                    oActiveRule = oRule;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Runs the full-message check (fOnlyHeaders false) in the same list order as
        /// M_ContentCheck.
        /// </summary>
        public bool M_ContentCheckWithPriority(string strSubject, C_Pop3AccountRebex oPop3, CPop3Account oPop3Account, out CRule oActiveRule, out string strReason)
        {
            return M_ContentCheck(false, strSubject, oPop3, oPop3Account, out oActiveRule, out strReason);
        }

        /// <summary>
        /// Reloads the rules from their file before a test.
        /// </summary>
        public void M_UpdFileDataAndCheck(out string strPendingRulesInitMessage)
        {
            strPendingRulesInitMessage = string.Empty;
            // Any load error ends up in strPendingRulesInitMessage.
            M_FromXML(ref strPendingRulesInitMessage, false);
        }

        /// <summary>
        /// Compares by reference, so only this exact account object is detached.
        /// </summary>
        public void MSetPop3AccountRefToNull(CPop3Account oPop3Account)
        {
            PList.ForEach(r => { if (r.PPop3Account == oPop3Account) r.PPop3Account = null; });
        }

        public void MSetRecipientRefsToNull(CRecipient oRecipient)
        {
            // Each destination is checked on its own; if both point to the same recipient, both
            // are cleared.
            PList.ForEach(r => { if (r.PDest1 == oRecipient) r.PDest1 = null; if (r.PDest2 == oRecipient) r.PDest2 = null; });
        }

        /// <summary>
        /// Loads the rules; a missing file is an empty list. strErrMsg is empty without error.
        /// </summary>
        public void M_FromXML(ref string strErrMsg, bool fSaveNeededAfterRead)
        {
            // Builds into a local list, so a file that fails to parse leaves the previous PList
            // untouched.
            strErrMsg = string.Empty;
            List<CRule> lst = new List<CRule>();
            try
            {
                // A missing file leaves lst empty, and the Clear below then empties the existing
                // rules.
                if (File.Exists(PFileName))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.Load(PFileName);
                    // GetElementsByTagName finds Rule elements at any depth, not only as direct
                    // children of the root.
                    foreach (XmlElement el in xmlDoc.DocumentElement.GetElementsByTagName(XML_Rule))
                    {
                        CRule o = new CRule();
                        o.PstrDisplayname = el.GetAttribute("Name");
                        o.PfEnabled = CConfig.StringToBool(el.GetAttribute("Enabled"));
                        // 0 is the fallback value passed for a missing or invalid number. Enum
                        // values are cast without a range check.
                        o.PFunction = (CRule.RuleFunction)CConfig.StringToInt(el.GetAttribute("Function"), 0);
                        o.PWhere = (CRule.Where)CConfig.StringToInt(el.GetAttribute("Where"), 0);
                        o.PstrKeywords = el.GetAttribute("Keywords");
                        string strAccount = el.GetAttribute("Account");
                        // The account is matched by key, ignoring case. An empty key, no account
                        // list or no match gives null, and the key is then dropped at the next
                        // save.
                        o.PPop3Account = strAccount.Length == 0 || moPop3Accounts == null ? null
                            : moPop3Accounts.PList.Find(a => string.Equals(a.PstrKey, strAccount, StringComparison.OrdinalIgnoreCase));
                        o.PfDontDownload = CConfig.StringToBool(el.GetAttribute("DontDownload"));
                        o.PfSetErrorFlag = CConfig.StringToBool(el.GetAttribute("SetErrorFlag"));
                        o.PfForwardToRecips = CConfig.StringToBool(el.GetAttribute("ForwardToRecipients"));
                        o.PWhatToSendRecips = (CRule.WhatToSend)CConfig.StringToInt(el.GetAttribute("WhatToRecipients"), 0);
                        o.PDest1 = FindRecipient(moRecipients, el.GetAttribute("Dest1"));
                        o.PWhatToSendDest1 = (CRule.WhatToSend)CConfig.StringToInt(el.GetAttribute("WhatToDest1"), 0);
                        o.PDest2 = FindRecipient(moRecipients, el.GetAttribute("Dest2"));
                        o.PWhatToSendDest2 = (CRule.WhatToSend)CConfig.StringToInt(el.GetAttribute("WhatToDest2"), 0);
                        o.PfSendBounceMsg = CConfig.StringToBool(el.GetAttribute("SendBounce"));
                        o.PstrBounceMsgSubjectPrefix = el.GetAttribute("BounceSubjectPrefix");
                        // The bounce text is the element's inner text, mirroring MToXml.
                        o.PstrBounceMsg = el.InnerText;
                        lst.Add(o);
                    }
                }
            }
            catch (Exception ex)
            {
                // Returns before the list is touched, so the old rules stay in use.
                strErrMsg = string.Format("{0}: {1}", PFileName, ex.Message);
                return;
            }
            // Clear followed by AddRange keeps the same list object, so references to PList held
            // elsewhere see the new rules.
            PList.Clear();
            PList.AddRange(lst);
        }

        /// <summary>
        /// Rewrites the whole file from PList. On failure it returns false and puts the exception
        /// message in PSaveErrMsg.
        /// </summary>
        public bool MToXml()
        {
            PSaveErrMsg = string.Empty;
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", null));
                XmlElement root = xmlDoc.CreateElement(XML_Root);
                xmlDoc.AppendChild(root);
                foreach (CRule o in PList)
                {
                    XmlElement el = xmlDoc.CreateElement(XML_Rule);
                    el.SetAttribute("Name", o.PstrDisplayname);
                    el.SetAttribute("Enabled", CConfig.BoolToString(o.PfEnabled));
                    el.SetAttribute("Function", ((int)o.PFunction).ToString());
                    el.SetAttribute("Where", ((int)o.PWhere).ToString());
                    el.SetAttribute("Keywords", o.PstrKeywords);
                    // Links are saved as the account key and the recipient's SMTP address, which
                    // are the values M_FromXML looks up again.
                    el.SetAttribute("Account", o.PPop3Account == null ? string.Empty : o.PPop3Account.PstrKey);
                    el.SetAttribute("DontDownload", CConfig.BoolToString(o.PfDontDownload));
                    el.SetAttribute("SetErrorFlag", CConfig.BoolToString(o.PfSetErrorFlag));
                    el.SetAttribute("ForwardToRecipients", CConfig.BoolToString(o.PfForwardToRecips));
                    el.SetAttribute("WhatToRecipients", ((int)o.PWhatToSendRecips).ToString());
                    el.SetAttribute("Dest1", o.PDest1 == null ? string.Empty : o.PDest1.PSmtpAddress);
                    el.SetAttribute("WhatToDest1", ((int)o.PWhatToSendDest1).ToString());
                    el.SetAttribute("Dest2", o.PDest2 == null ? string.Empty : o.PDest2.PSmtpAddress);
                    el.SetAttribute("WhatToDest2", ((int)o.PWhatToSendDest2).ToString());
                    el.SetAttribute("SendBounce", CConfig.BoolToString(o.PfSendBounceMsg));
                    el.SetAttribute("BounceSubjectPrefix", o.PstrBounceMsgSubjectPrefix);
                    el.InnerText = o.PstrBounceMsg;
                    root.AppendChild(el);
                }
                // UTF8Encoding(false) writes no byte-order mark; the declaration above still names
                // utf-8.
                using (XmlTextWriter writer = new XmlTextWriter(PFileName, new UTF8Encoding(false)))
                {
                    writer.Formatting = Formatting.Indented;
                    xmlDoc.Save(writer);
                }
                return true;
            }
            catch (Exception ex)
            {
                PSaveErrMsg = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Shared by CSpamAssassin and M_FromXML. It returns the first recipient whose address
        /// matches ignoring case, or null when the list is null, the address is empty or nothing
        /// matches.
        /// </summary>
        private static CRecipient FindRecipient(CRecipients oRecipients, string strSmtpAddress)
        {
            return oRecipients == null || string.IsNullOrEmpty(strSmtpAddress) ? null
                : oRecipients.PList.Find(r => string.Equals(r.PSmtpAddress, strSmtpAddress, StringComparison.OrdinalIgnoreCase));
        }
    }
}
