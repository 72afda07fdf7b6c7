/*
 * Holds the settings of the internal mail server. MRefresh reads them from the INI section
 * "Internal mail server" of CConfig.ConfigIniFile, and M_ToFile writes them back. The server type
 * drives two further things: the display names in CMailServerType, and the directory object that
 * the P_ServerType setter puts in PLdap. P_intSendIncomingToPort turns a stored port of 0 into the
 * default port for the chosen SSL option.
 */
using System;
using System.Collections.Generic;

using GenUtilC;
using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// The internal mail server to which downloaded mail is delivered over SMTP, and its directory.
    /// Stored in the section [Internal mail server] of the main INI file.
    /// </summary>
    public class CInternalMailServer
    {
        /// <summary>
        /// The stored numbers are 0 to 13. The names after imap are aliases of those values:
        /// DefaultValue is Other, and ex2010withProxy is Exchange2010. The range checks in this
        /// file rely on Exchange2003–Exchange2019 being 1–6 and Lotus–domino962 being 7–10.
        /// </summary>
        public enum SmtpServerType
        {
            Other = 0,
            Exchange2003 = 1,
            Exchange2007 = 2,
            Exchange2010 = 3,
            Exchange2013 = 4,
            Exchange2016 = 5,
            Exchange2019 = 6,
            Lotus = 7,
            notes5 = 8,
            notes6 = 9,
            domino962 = 10,
            imailServer = 11,
            gmail = 12,
            imap = 13,
            DefaultValue = Other,
            exchange14 = Exchange2010,
            exchange15 = Exchange2013,
            exchange19 = Exchange2019,
            ex2010withProxy = Exchange2010,
            ex2013orLater = Exchange2013,
            notes = notes6,
            UsesLocalhost = imailServer,
        }

        /// <summary>
        /// One entry of the server-type list.
        /// </summary>
        public class CMailServerType
        {
            /// <summary>
            /// Wraps one server type so that it can be shown in a list through ToString.
            /// </summary>
            public CMailServerType(SmtpServerType enuType)
            {
                PType = enuType;
            }
            public SmtpServerType PType { get; private set; }
            public string PName
            {
                get
                {
                    // Aliases share their value with a named member and get that member's text.
                    // Any value without a case, such as Other, gets the generic name.
                    switch (PType)
                    {
                        case SmtpServerType.Exchange2003: return "Microsoft Exchange 2003";
                        case SmtpServerType.Exchange2007: return "Microsoft Exchange 2007";
                        case SmtpServerType.Exchange2010: return "Microsoft Exchange 2010";
                        case SmtpServerType.Exchange2013: return "Microsoft Exchange 2013";
                        case SmtpServerType.Exchange2016: return "Microsoft Exchange 2016";
                        case SmtpServerType.Exchange2019: return "Microsoft Exchange 2019";
                        case SmtpServerType.Lotus: return "Lotus Domino";
                        case SmtpServerType.notes5: return "Lotus Notes/Domino 5";
                        case SmtpServerType.notes6: return "Lotus Notes/Domino 6 or later";
                        case SmtpServerType.domino962: return "HCL Domino 9.0.1 or later";
                        case SmtpServerType.imailServer: return "iMail Server";
                        case SmtpServerType.gmail: return "Gmail";
                        case SmtpServerType.imap: return "IMAP mail server";
                        default: return "Other SMTP mail server";
                    }
                }
            }
            public string PReceiveConnName
            {
                get
                {
                    // Exchange 2007 to 2019 (values 2–6) call it a receive connector, Exchange
                    // 2003 a virtual server, and every other type a listener.
                    return PType >= SmtpServerType.Exchange2007 && PType <= SmtpServerType.Exchange2019 ? "Receive Connector"
                        : PType == SmtpServerType.Exchange2003 ? "SMTP Virtual Server" : "SMTP listener";
                }
            }
            public override string ToString()
            {
                return PName;
            }
            /// <summary>
            /// For first-time setup only a short list of seven types is offered. Otherwise all enum
            /// values are used, and these include the aliases as repeats of existing values.
            /// </summary>
            public static List<CMailServerType> PList(bool fInitialConfiguration)
            {
                SmtpServerType[] arrTypes = fInitialConfiguration
                    ? new[] { SmtpServerType.Exchange2010, SmtpServerType.Exchange2013, SmtpServerType.Exchange2019, SmtpServerType.domino962,
                              SmtpServerType.gmail, SmtpServerType.imap, SmtpServerType.Other }
                    : (SmtpServerType[])Enum.GetValues(typeof(SmtpServerType));
                List<CMailServerType> lst = new List<CMailServerType>();
                foreach (SmtpServerType enuType in arrTypes)
                {
                    // Drops repeated values, so each number appears once. With Enum.GetValues this
                    // gives the types in ascending numeric order, starting with Other.
                    if (!lst.Exists(t => t.PType == enuType))
                    {
                        lst.Add(new CMailServerType(enuType));
                    }
                }
                return lst;
            }
        }

        /// <summary>
        /// Section and key names in the main INI file; changing one would stop existing files from
        /// being read.
        /// </summary>
        private const string SECTION = "Internal mail server";
        private const string INIPARM_ServerType = "Server type";
        private const string INIPARM_SendIncomingTo = "Send incoming to";
        private const string INIPARM_Port = "Port";
        private const string INIPARM_UseSSL = "Use SSL";
        private const string INIPARM_SmtpAuth = "SMTP authentication";
        private const string INIPARM_SmtpLogin = "SMTP login";
        private const string INIPARM_SmtpPwd = "SMTP password";
        private const string INIPARM_IsLocal = "Is local";
        private const string INIPARM_LdapServer = "Directory server";
        private const string INIPARM_LdapPort = "Directory port";

        private CConfig moConfig;
        private SmtpServerType menuServerType;

        /// <summary>
        /// Without a configuration: an object to ask which directory goes with a server type.
        /// </summary>
        public CInternalMailServer()
        {
            // Only sets the type, which also sets PLdap; no INI file is involved.
            P_ServerType = SmtpServerType.DefaultValue;
        }

        public CInternalMailServer(CConfig oConfig)
        {
            moConfig = oConfig;
            // Loads the stored values at once, so a new object always reflects the file.
            MRefresh();
        }

        public CConfig PConfig { get { return moConfig; } }

        public void MRefresh()
        {
            // Missing keys take the defaults given here: type Other, no host, port 0, SSL option
            // 0, no authentication and LDAP port 389.
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            // The stored integer is cast without a range check. A number outside 1–10 leaves PLdap
            // null through the setter.
            P_ServerType = (SmtpServerType)oIni.ReadInteger(SECTION, INIPARM_ServerType, (int)SmtpServerType.DefaultValue);
            P_strSendIncomingTo = oIni.ReadString(SECTION, INIPARM_SendIncomingTo, string.Empty);
            P_intSendIncomingToPortForConfig = oIni.ReadInteger(SECTION, INIPARM_Port, 0);
            P_enumUseSSL = (C_SmtpClient.SSLOption)oIni.ReadInteger(SECTION, INIPARM_UseSSL, 0);
            P_enumSmtpAuth = (C_SmtpClient.LannetraSmtpAuthentication)oIni.ReadInteger(SECTION, INIPARM_SmtpAuth, (int)C_SmtpClient.LannetraSmtpAuthentication.None);
            P_strSmtpLogin = oIni.ReadString(SECTION, INIPARM_SmtpLogin, string.Empty);
            P_strSmtpPwd = oIni.ReadString(SECTION, INIPARM_SmtpPwd, string.Empty);
            P_IsLocal = oIni.ReadBoolean(SECTION, INIPARM_IsLocal, false);
            P_strLdapSrvIpAddr = oIni.ReadString(SECTION, INIPARM_LdapServer, string.Empty);
            P_intLdapSrvPort = oIni.ReadInteger(SECTION, INIPARM_LdapPort, 389);
        }

        public bool M_ToFile()
        {
            // Null strings are written as empty strings. Reading empty strings back yields the
            // same values, except that a null host reloads as an empty one.
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            bool fOk = true;
            // Each write is attempted even after an earlier one fails. The result is false when
            // any single write failed.
            fOk &= oIni.Write(SECTION, INIPARM_ServerType, (int)P_ServerType);
            fOk &= oIni.Write(SECTION, INIPARM_SendIncomingTo, P_strSendIncomingTo ?? string.Empty);
            fOk &= oIni.Write(SECTION, INIPARM_Port, P_intSendIncomingToPortForConfig);
            fOk &= oIni.Write(SECTION, INIPARM_UseSSL, (int)P_enumUseSSL);
            fOk &= oIni.Write(SECTION, INIPARM_SmtpAuth, (int)P_enumSmtpAuth);
            fOk &= oIni.Write(SECTION, INIPARM_SmtpLogin, P_strSmtpLogin ?? string.Empty);
            fOk &= oIni.Write(SECTION, INIPARM_SmtpPwd, P_strSmtpPwd ?? string.Empty);
            fOk &= oIni.Write(SECTION, INIPARM_IsLocal, P_IsLocal);
            fOk &= oIni.Write(SECTION, INIPARM_LdapServer, P_strLdapSrvIpAddr ?? string.Empty);
            fOk &= oIni.Write(SECTION, INIPARM_LdapPort, P_intLdapSrvPort);
            return fOk;
        }

        /// <summary>
        /// Setting the type also chooses the directory: Active Directory for Exchange, the Domino
        /// directory over LDAP for Domino/Notes, none otherwise.
        /// </summary>
        public SmtpServerType P_ServerType
        {
            get { return menuServerType; }
            set
            {
                menuServerType = value;
                // Exchange types (1–6) get a new CLdapAdsi, Domino and Notes types (7–10) a new
                // CLdapDomino, and all others get none. For example, gmail (12) sets PLdap to
                // null. Assigning the same type again still replaces the object.
                if (value >= SmtpServerType.Exchange2003 && value <= SmtpServerType.Exchange2019)
                {
                    PLdap = new CLdapAdsi();
                }
                else if (value >= SmtpServerType.Lotus && value <= SmtpServerType.domino962)
                {
                    PLdap = new CLdapDomino();
                }
                else
                {
                    PLdap = null;
                }
            }
        }
        /// <summary>
        /// Builds a new wrapper on each call from the current type.
        /// </summary>
        public CMailServerType PMailServerType { get { return new CMailServerType(P_ServerType); } }
        public CLdap PLdap { get; private set; }

        public string P_strSendIncomingTo { get; set; }
        /// <summary>
        /// Stored port; 0 = the default port of the SSL option.
        /// </summary>
        public int P_intSendIncomingToPortForConfig { get; set; }
        public int P_intSendIncomingToPort
        {
            get
            {
                // Any stored value of 0 or below falls back to CConfig.DefaultPort for the current
                // SSL option and SMTP. Because of that, changing P_enumUseSSL also changes the
                // result when no port is stored.
                return P_intSendIncomingToPortForConfig > 0 ? P_intSendIncomingToPortForConfig : CConfig.DefaultPort(P_enumUseSSL, CConfig.EnumProtocol.SMTP);
            }
        }
        public C_SmtpClient.SSLOption P_enumUseSSL { get; set; }
        public C_SmtpClient.LannetraSmtpAuthentication P_enumSmtpAuth { get; set; }
        public string P_strSmtpLogin { get; set; }
        public string P_strSmtpPwd { get; set; }
        public bool P_IsLocal { get; set; }
        /// <summary>
        /// True when no host to send incoming mail to is set, whether null or empty.
        /// </summary>
        public bool P_IsNotConfigured { get { return string.IsNullOrEmpty(P_strSendIncomingTo); } }
        public string P_strLdapSrvIpAddr { get; set; }
        public int P_intLdapSrvPort { get; set; }

        /// <summary>
        /// Size limit in bytes announced by the server (SIZE); 0 = none. Set at run time, not stored.
        /// </summary>
        public int PintMaxMsgSize { get; set; }

        /// <summary>
        /// Fixed priority header values: 1 marks high priority and 5 low.
        /// </summary>
        public string P_DefaultPriHeaderName { get { return "X-Priority"; } }
        public string P_DefaultPriHiValue { get { return "1"; } }
        public string P_DefaultPriLoValue { get { return "5"; } }
    }
}
