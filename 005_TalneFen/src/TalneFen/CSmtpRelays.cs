/*
 * Keeps the outgoing SMTP relay settings per sender domain in an XML file in the config folder.
 * MFromFile loads the list, M_GetRelay picks the relay matching the domain of a sender address,
 * and MToFile writes the whole list back. The display properties of CSmtpRelay turn the login mode
 * into table text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// SMTP relay used for the outgoing mail of one sender domain.
    /// </summary>
    public class CSmtpRelay
    {
        /// <summary>
        /// Stored as its integer value. Yes and POP3Connection alias True and Sender, so they are
        /// saved as 1 and 2.
        /// </summary>
        public enum DoLogin
        {
            False = 0,
            True = 1,
            /// <summary>
            /// With the credentials of the sender's POP3 account.
            /// </summary>
            Sender = 2,
            Yes = True,
            POP3Connection = Sender,
        }

        public CSmtpRelay()
        {
            P_Domain = string.Empty;
            P_Server = string.Empty;
            P_Login = string.Empty;
            P_Pwd = string.Empty;
            // The same default is used when the Port attribute is missing on load.
            P_Port = COutgoing.DEFAULTPORT_SMTP;
        }

        public string P_Domain { get; set; }
        public string P_Server { get; set; }
        public int P_Port { get; set; }
        public C_SmtpClient.SSLOption P_enumSslOption { get; set; }
        public DoLogin P_DoLogin { get; set; }
        public string P_Login { get; set; }
        public string P_Pwd { get; set; }

        public string P_SslToString { get { return CConfig.SslOptionDisplay(P_enumSslOption); } }
        /// <summary>
        /// Any value other than True or Sender is shown as "No".
        /// </summary>
        public string P_DoLoginColumn { get { return P_DoLogin == DoLogin.True ? "Yes" : P_DoLogin == DoLogin.Sender ? "Sender's credentials" : "No"; } }
        /// <summary>
        /// The login name is shown only for fixed credentials, and is blank for Sender even when
        /// P_Login is set.
        /// </summary>
        public string P_LoginColumn { get { return P_DoLogin == DoLogin.True ? P_Login : string.Empty; } }
    }

    /// <summary>
    /// The SMTP relays per sender domain, in PmgSmtpRelays.xml in the config folder.
    /// </summary>
    public class CSmtpRelays
    {
        public const string XMLFILE_SmtpRelays = "PmgSmtpRelays.xml";
        private CConfig moConfig;

        public CSmtpRelays(CConfig oConfig)
        {
            moConfig = oConfig;
            PList = new List<CSmtpRelay>();
        }

        /// <summary>
        /// MFromFile replaces this list object, so references taken before a load do not see the
        /// new relays.
        /// </summary>
        public List<CSmtpRelay> PList { get; set; }
        public string PFileName { get { return Path.Combine(moConfig.PConfigFolder, XMLFILE_SmtpRelays); } }

        /// <summary>
        /// Relay for the domain of the sender address; null when none is set up for it.
        /// </summary>
        public CSmtpRelay M_GetRelay(string strSenderAddress)
        {
            string strAddr = COblavikSmtpMsg.MCleanAddr(strSenderAddress ?? string.Empty).Trim('<', '>');
            int iAt = strAddr.LastIndexOf('@');
            if (iAt < 0)
            {
                return null;
            }
            string strDomain = strAddr.Substring(iAt + 1);
            return PList.Find(r => string.Equals(r.P_Domain, strDomain, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A missing file is an empty list.
        /// </summary>
        public bool MFromFile(out string strErrMsg)
        {
            strErrMsg = string.Empty;
            // The list is replaced before reading. On an exception it keeps the relays added
            // before the failure, and it is empty if the file did not parse.
            PList = new List<CSmtpRelay>();
            try
            {
                if (!File.Exists(PFileName))
                {
                    return true;
                }
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(PFileName);
                // Relay elements are found at any depth; the root name is not checked.
                foreach (XmlElement el in xmlDoc.DocumentElement.GetElementsByTagName("Relay"))
                {
                    CSmtpRelay o = new CSmtpRelay();
                    o.P_Domain = el.GetAttribute("Domain");
                    o.P_Server = el.GetAttribute("Server");
                    o.P_Port = CConfig.StringToInt(el.GetAttribute("Port"), COutgoing.DEFAULTPORT_SMTP);
                    o.P_enumSslOption = (C_SmtpClient.SSLOption)CConfig.StringToInt(el.GetAttribute("SSL"), 0);
                    o.P_DoLogin = (CSmtpRelay.DoLogin)CConfig.StringToInt(el.GetAttribute("DoLogin"), 0);
                    o.P_Login = el.GetAttribute("Login");
                    o.P_Pwd = el.GetAttribute("Password");
                    PList.Add(o);
                }
                return true;
            }
            catch (Exception ex)
            {
                strErrMsg = string.Format("SMTP relays ({0}): {1}", PFileName, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// strErrMsg is appended to, not replaced, and is left unchanged on success.
        /// </summary>
        public bool MToFile(ref string strErrMsg)
        {
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.AppendChild(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", null));
                XmlElement root = xmlDoc.CreateElement("Smtp_Relays_Root");
                xmlDoc.AppendChild(root);
                foreach (CSmtpRelay o in PList)
                {
                    XmlElement el = xmlDoc.CreateElement("Relay");
                    el.SetAttribute("Domain", o.P_Domain);
                    el.SetAttribute("Server", o.P_Server);
                    el.SetAttribute("Port", o.P_Port.ToString());
                    el.SetAttribute("SSL", ((int)o.P_enumSslOption).ToString());
                    el.SetAttribute("DoLogin", ((int)o.P_DoLogin).ToString());
                    el.SetAttribute("Login", o.P_Login);
                    el.SetAttribute("Password", o.P_Pwd);
                    root.AppendChild(el);
                }
                // UTF8Encoding(false) writes no byte-order mark.
                using (XmlTextWriter writer = new XmlTextWriter(PFileName, new UTF8Encoding(false)))
                {
                    writer.Formatting = Formatting.Indented;
                    xmlDoc.Save(writer);
                }
                return true;
            }
            catch (Exception ex)
            {
                strErrMsg += string.Format("SMTP relays ({0}): {1}", PFileName, ex.Message);
                return false;
            }
        }
    }
}
