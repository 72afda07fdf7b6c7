/*
 * Keeps the service's running data per POP3 account in a dictionary keyed by lower-cased server
 * and username, where each entry is created on its first lookup. MMsgIDsToFile writes every
 * entry's message IDs to XML through a .new file that then replaces the .xml file. MMsgIDsFromFile
 * reads that file back into entries through the same lookup, skipping accounts that are no longer
 * configured. MDoPop3AccountMsgIDsToDelete clears the IDs of the accounts named in a request file
 * and then rewrites the XML. The dictionary is guarded by its own lock, and writes of the whole
 * file are serialised by mlockMsgIDsFile.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using RenroLin;
using TalneFen;

namespace Pmg.Service.Tasks
{
    /// <summary>
    /// The service's running data beside its configuration: the message IDs seen per POP3 account
    /// (kept in Pmg_MsgIDs.xml in the configuration folder), the bounce limiter, the outgoing
    /// queue state and the status-bar countdown. Built once; a configuration refresh keeps it.
    /// </summary>
    public class CServiceData
    {
        /// <summary>
        /// Selects the extension in XMLCompleteFileName: Old gives ".old", New gives ".new", and
        /// Reg gives ".xml".
        /// </summary>
        public enum XMLExt { Old, New, Reg }

        public const string FILE_MsgIDs = "Pmg_MsgIDs";
        /// <summary>
        /// A request to forget the message IDs: one line "server TAB username" per account, or "*"
        /// for all accounts. Read and deleted on the next idle tick.
        /// </summary>
        public const string FILE_MsgIDsToDelete = "Pmg_MsgIDsToDelete.txt";
        private const string XML_Root = "MessageIDs";

        private Dictionary<string, CPop3AccountTemp> mPop3AccountTemps = new Dictionary<string, CPop3AccountTemp>();
        private object mlockMsgIDsFile = new object();

        public CServiceData(COutgoing oOutgoing, out string strErrMsg)
        {
            PBounceMsgs = new CBounceMsgs();
            POutgoingTemp = new COutgoingTemp(oOutgoing, out strErrMsg);
            PStatusbarCountdown = string.Empty;
        }

        public CBounceMsgs PBounceMsgs { get; private set; }
        public COutgoingTemp POutgoingTemp { get; private set; }
        public string PStatusbarCountdown { get; set; }

        public static string XMLCompleteFileName(string strFolder, string strFileRoot, XMLExt ext)
        {
            // Worked example: folder "cfg", root FILE_MsgIDs and XMLExt.New give
            // "cfg/Pmg_MsgIDs.new" (the separator depends on the platform).
            string strExt = ext == XMLExt.Old ? ".old" : (ext == XMLExt.New ? ".new" : ".xml");
            return Path.Combine(strFolder, strFileRoot + strExt);
        }

        public static string MSslOptionForLog(C_SmtpClient.SSLOption enuSslOption)
        {
            string strSsl = CConfig.SslOptionDisplay(enuSslOption);
            // An empty display text gives an empty string, so the log line gets no dangling ", ".
            return string.IsNullOrEmpty(strSsl) ? string.Empty : ", " + strSsl;
        }

        private static string Pop3AccountKey(string strServer, string strUsername)
        {
            // A null part becomes empty, and both parts are lower-cased, so "Mail.Host" with "Bob"
            // and "mail.host" with "BOB" share the key "mail.host\tbob".
            return (strServer ?? string.Empty).ToLowerInvariant() + "\t" + (strUsername ?? string.Empty).ToLowerInvariant();
        }

        /// <summary>
        /// The running data of the account, made on first use.
        /// </summary>
        public CPop3AccountTemp MGetPop3AccountEntry(CPop3Account oPop3Account)
        {
            return MGetPop3AccountEntry(oPop3Account.PPop3Server, oPop3Account.PPop3UserName);
        }

        private CPop3AccountTemp MGetPop3AccountEntry(string strServer, string strUsername)
        {
            string strKey = Pop3AccountKey(strServer, strUsername);
            // The lookup and the Add happen under one lock, so two callers cannot both add the
            // same key; Dictionary.Add would throw on the duplicate.
            lock (mPop3AccountTemps)
            {
                CPop3AccountTemp oTemp;
                if (!mPop3AccountTemps.TryGetValue(strKey, out oTemp))
                {
                    oTemp = new CPop3AccountTemp(strServer, strUsername);
                    mPop3AccountTemps.Add(strKey, oTemp);
                }
                return oTemp;
            }
        }

        /// <summary>
        /// Writes the message IDs of all accounts: first to the .new file, which then replaces the
        /// .xml file.
        /// </summary>
        public bool MMsgIDsToFile(CConfig oConfig, out string strMsg, out int intMsgIDsCount)
        {
            strMsg = string.Empty;
            intMsgIDsCount = 0;
            // Serialises whole-file writes so that two callers never write the same .new file at
            // once.
            lock (mlockMsgIDsFile)
            {
                try
                {
                    XmlDocument xmlMsgIDs = new XmlDocument();
                    xmlMsgIDs.AppendChild(xmlMsgIDs.CreateXmlDeclaration("1.0", "utf-8", null));
                    XmlNode rootNode = xmlMsgIDs.AppendChild(xmlMsgIDs.CreateElement(XML_Root));
                    List<CPop3AccountTemp> listTemps;
                    // The values are copied under the dictionary lock, so building the XML does
                    // not hold that lock, and an entry added meanwhile cannot disturb the
                    // enumeration.
                    lock (mPop3AccountTemps)
                        listTemps = new List<CPop3AccountTemp>(mPop3AccountTemps.Values);
                    foreach (CPop3AccountTemp oTemp in listTemps)
                        oTemp.MsgIDsToXml(ref xmlMsgIDs, ref rootNode, ref intMsgIDsCount);

                    string strFileNew = XMLCompleteFileName(oConfig.PConfigFolder, FILE_MsgIDs, XMLExt.New);
                    string strFile = XMLCompleteFileName(oConfig.PConfigFolder, FILE_MsgIDs, XMLExt.Reg);
                    // If the save fails, the .xml file is left as it was. The delete comes before
                    // the move because File.Move throws when the target exists.
                    xmlMsgIDs.Save(strFileNew);
                    if (File.Exists(strFile))
                        File.Delete(strFile);
                    File.Move(strFileNew, strFile);
                    return true;
                }
                catch (Exception ex)
                {
                    strMsg = ex.Message;
                    return false;
                }
            }
        }

        /// <summary>
        /// Reads back what MMsgIDsToFile wrote, for the accounts that are configured.
        /// </summary>
        public void MMsgIDsFromFile(CConfig oConfig, CPop3Accounts oPop3Accounts, out string strLogMsgIdSource, out string strErrMsg)
        {
            strErrMsg = string.Empty;
            string strFile = XMLCompleteFileName(oConfig.PConfigFolder, FILE_MsgIDs, XMLExt.Reg);
            if (!File.Exists(strFile))
            {
                strLogMsgIdSource = string.Format("No message IDs stored yet ({0}).", strFile);
                return;
            }
            int intCount = 0;
            try
            {
                XmlDocument xmlMsgIDs = new XmlDocument();
                xmlMsgIDs.Load(strFile);
                // Expects MessageID elements inside POP3Account elements that carry Server and
                // Username attributes. A missing attribute gives null, which the key treats as
                // empty.
                foreach (XmlNode accountNode in xmlMsgIDs.SelectNodes("/" + XML_Root + "/POP3Account"))
                {
                    string strServer = accountNode.Attributes["Server"]?.Value;
                    string strUsername = accountNode.Attributes["Username"]?.Value;
                    // Entries for accounts that are not configured are never created, so their IDs
                    // are dropped at the next write.
                    if (!oPop3Accounts.PList.Exists(acc => Pop3AccountKey(acc.PPop3Server, acc.PPop3UserName) == Pop3AccountKey(strServer, strUsername)))
                        continue;
                    CPop3AccountTemp oTemp = MGetPop3AccountEntry(strServer, strUsername);
                    foreach (XmlNode msgIdNode in accountNode.SelectNodes("MessageID"))
                    {
                        CIncMsgID oMsgID = new CIncMsgID(msgIdNode.InnerText);
                        // A missing or unreadable FirstSeen date falls back to today, so the
                        // message does not expire at once.
                        oMsgID.PFirstSeen = CConfig.InternationalDateRead(msgIdNode.Attributes["FirstSeen"]?.Value ?? string.Empty, true, CIncMsgID.DATE_FirstSeen_Default);
                        string strTooBig = msgIdNode.Attributes["TooBig"]?.Value;
                        int intSize;
                        // The TooBig attribute carries the size, and only a value that parses as
                        // an integer marks the ID as too big.
                        if (strTooBig != null && int.TryParse(strTooBig, out intSize))
                        {
                            oMsgID.PTooBig = true;
                            oMsgID.PMsgSize = intSize;
                        }
                        // Only IDs the entry reports as added are counted in the log text.
                        if (oTemp.MAddMsgIdToCollection(oMsgID.PID, oMsgID))
                            intCount++;
                    }
                }
                strLogMsgIdSource = string.Format("{0} message IDs read from {1}.", intCount, strFile);
            }
            catch (Exception ex)
            {
                // IDs read before the failure stay in their entries, and the caller gets the
                // exception message.
                strLogMsgIdSource = string.Format("Message IDs could not be read from {0}.", strFile);
                strErrMsg = ex.Message;
            }
        }

        /// <summary>
        /// Carries out a request file FILE_MsgIDsToDelete. Null: no request; true: the IDs were
        /// cleared; false: the request failed (strErr).
        /// </summary>
        public bool? MDoPop3AccountMsgIDsToDelete(CConfig oConfig, CPop3Accounts oPop3Accounts, out string strErr)
        {
            strErr = string.Empty;
            string strFile = Path.Combine(oConfig.PConfigFolder, FILE_MsgIDsToDelete);
            if (!File.Exists(strFile))
                return null;
            try
            {
                // The file is deleted right after reading, so the request is carried out only
                // once, even when a later step fails.
                string[] arrLines = File.ReadAllLines(strFile);
                File.Delete(strFile);
                foreach (CPop3Account oPop3Account in oPop3Accounts.PList)
                {
                    string strKey = Pop3AccountKey(oPop3Account.PPop3Server, oPop3Account.PPop3UserName);
                    // A line matches on "*" or when its tab-separated server and username form the
                    // account's key. For example, "Mail.Host\tBob" matches server mail.host with
                    // user bob. A line without a tab matches only an account whose username is
                    // empty.
                    if (Array.Exists(arrLines, line => line.Trim() == "*" || Pop3AccountKey(line.Split('\t')[0].Trim(), line.Contains("\t") ? line.Split('\t')[1].Trim() : string.Empty) == strKey))
                        MGetPop3AccountEntry(oPop3Account).MClearMsgIDs();
                }
                string strMsg;
                int intCount;
                // Rewrites the file so the cleared IDs stay cleared after a restart. A failed
                // write returns false with its message.
                if (!MMsgIDsToFile(oConfig, out strMsg, out intCount))
                {
                    strErr = strMsg;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                strErr = ex.Message;
                return false;
            }
        }
    }
}
