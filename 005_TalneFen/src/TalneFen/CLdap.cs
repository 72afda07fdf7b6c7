using System;
using System.Collections.Generic;
using System.DirectoryServices;

namespace TalneFen
{
    /// <summary>
    /// Directory of the internal mail server, searched over LDAP for the SMTP addresses of its
    /// mailboxes. PSmtpAddresses stays null until a search has run; PErrMessage is null without error.
    /// </summary>
    public abstract class CLdap
    {
        public List<string> PSmtpAddresses { get; protected set; }
        public List<string> PErrMessage { get; protected set; }

        /// <summary>
        /// Searches below strPath for entries matching "(&amp;strBaseFilter strCriterion)" and collects
        /// the values of strProperty that give an SMTP address (after the prefix, if one is given).
        /// </summary>
        protected void Search(string strPath, AuthenticationTypes enuAuth, string strBaseFilter, string strCriterion, string strProperty, string strPrefix)
        {
            PErrMessage = null;
            List<string> lstAddresses = new List<string>();
            try
            {
                using (DirectoryEntry oRoot = new DirectoryEntry(strPath, null, null, enuAuth))
                using (DirectorySearcher oSearcher = new DirectorySearcher(oRoot, "(&" + strBaseFilter + (strCriterion ?? string.Empty) + ")", new[] { strProperty }))
                {
                    oSearcher.PageSize = 500;
                    using (SearchResultCollection results = oSearcher.FindAll())
                    {
                        foreach (SearchResult result in results)
                        {
                            if (!result.Properties.Contains(strProperty)) continue;
                            foreach (object oValue in result.Properties[strProperty])
                            {
                                string strValue = oValue as string;
                                if (strValue == null) continue;
                                if (!string.IsNullOrEmpty(strPrefix))
                                {
                                    if (!strValue.StartsWith(strPrefix, StringComparison.OrdinalIgnoreCase)) continue;
                                    strValue = strValue.Substring(strPrefix.Length);
                                }
                                if (!lstAddresses.Exists(a => string.Equals(a, strValue, StringComparison.OrdinalIgnoreCase)))
                                {
                                    lstAddresses.Add(strValue);
                                }
                            }
                        }
                    }
                }
                PSmtpAddresses = lstAddresses;
            }
            catch (Exception ex)
            {
                PErrMessage = new List<string> { string.Format("Directory search at {0} failed: {1}", strPath, ex.Message) };
                PSmtpAddresses = lstAddresses;
            }
        }

        protected static string Escape(string strValue)
        {
            return (strValue ?? string.Empty).Replace("\\", "\\5c").Replace("*", "\\2a").Replace("(", "\\28").Replace(")", "\\29");
        }
    }

    /// <summary>
    /// Active Directory of the machine's domain (Exchange): the smtp: entries of proxyAddresses.
    /// </summary>
    public class CLdapAdsi : CLdap
    {
        private const string PREFIX_Smtp = "smtp:";

        /// <summary>
        /// Domain the machine belongs to; empty outside a domain.
        /// </summary>
        public static string GetCurrentAdDomain()
        {
            try
            {
                return System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name;
            }
            catch (Exception)
            {
                return Environment.GetEnvironmentVariable("USERDNSDOMAIN") ?? string.Empty;
            }
        }

        public static string AddressCrit(string strSmtpAddress)
        {
            return "(proxyAddresses=" + PREFIX_Smtp + Escape(strSmtpAddress.Trim()) + ")";
        }

        public void M_ConnectAndSearch(string strCriterion)
        {
            string strDomain = GetCurrentAdDomain();
            if (string.IsNullOrEmpty(strDomain))
            {
                PSmtpAddresses = null;
                PErrMessage = new List<string> { "This machine is not in an Active Directory domain." };
                return;
            }
            Search("LDAP://" + strDomain, AuthenticationTypes.Secure, "(proxyAddresses=" + PREFIX_Smtp + "*)", strCriterion, "proxyAddresses", PREFIX_Smtp);
        }
    }

    /// <summary>
    /// Domino directory, read anonymously over LDAP: the mail attribute of the person documents.
    /// </summary>
    public class CLdapDomino : CLdap
    {
        public void M_ConnectAndSearch(string strHost, int intPort, string strCriterion)
        {
            string strServer = string.Format("LDAP://{0}:{1}", strHost, intPort);
            // The search starts at the directory's first naming context; Domino may announce none, then at the root.
            string strBase = string.Empty;
            try
            {
                using (DirectoryEntry oRoot = new DirectoryEntry(strServer, null, null, AuthenticationTypes.Anonymous))
                using (DirectorySearcher oRootDse = new DirectorySearcher(oRoot, "(objectClass=*)", new[] { "namingContexts" }, SearchScope.Base))
                {
                    SearchResult result = oRootDse.FindOne();
                    if (result != null && result.Properties.Contains("namingContexts") && result.Properties["namingContexts"].Count > 0)
                    {
                        strBase = "/" + result.Properties["namingContexts"][0];
                    }
                }
            }
            catch (Exception)
            {
                // no root DSE: the search below reports the connection error
            }
            Search(strServer + strBase, AuthenticationTypes.Anonymous, "(mail=*)", strCriterion, "mail", null);
        }
    }
}
