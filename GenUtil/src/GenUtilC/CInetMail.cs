using System;
using System.Globalization;
using System.Net;
using System.Text.RegularExpressions;

namespace GenUtilC
{
    /// <summary>
    /// Internet mail helpers: SMTP addresses, reply codes, RFC 822 dates and addresses.
    /// </summary>
    public static class CInetMail
    {
        // local-part "@" domain; the local part may be a dot-atom or a quoted string
        private static readonly Regex RxSmtpAddr = new Regex(
            @"^(?:[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+(?:\.[A-Za-z0-9!#$%&'*+/=?^_`{|}~-]+)*|""(?:[^""\\\r\n]|\\.)*"")@"
            + @"(?:(?:[A-Za-z0-9](?:[A-Za-z0-9-]{0,61}[A-Za-z0-9])?\.)*[A-Za-z0-9](?:[A-Za-z0-9-]{0,61}[A-Za-z0-9])?|\[[0-9.:A-Fa-f]+\])$");

        private static readonly Regex RxIp = new Regex(@"\b(?:(?:25[0-5]|2[0-4]\d|1?\d?\d)\.){3}(?:25[0-5]|2[0-4]\d|1?\d?\d)\b");

        /// <summary>
        /// Reply code of an SMTP answer ("451 try later" gives 451); 0 when the text starts with no
        /// three-digit code. fTemporaryError is set for a 4xx reply.
        /// </summary>
        public static int GetReplyCode(string strServerResponse, out bool fTemporaryError)
        {
            fTemporaryError = false;
            string s = (strServerResponse ?? string.Empty).TrimStart();
            if (s.Length < 3 || !char.IsDigit(s[0]) || !char.IsDigit(s[1]) || !char.IsDigit(s[2])
                || (s.Length > 3 && char.IsDigit(s[3])))
                return 0;
            int intCode = int.Parse(s.Substring(0, 3), CultureInfo.InvariantCulture);
            if (intCode < 200 || intCode > 599) return 0;
            fTemporaryError = intCode >= 400 && intCode < 500;
            return intCode;
        }

        /// <summary>
        /// Checks an SMTP path ("a@b.c" or "&lt;a@b.c&gt;"). The empty reverse path "&lt;&gt;" or "" sets
        /// fNullAddress and is not valid as an address.
        /// </summary>
        public static bool ValidSmtpAddr(string strAddress, out bool fNullAddress)
        {
            string s = RemoveBrackets((strAddress ?? string.Empty).Trim());
            fNullAddress = s.Length == 0;
            return !fNullAddress && s.Length <= 254 && RxSmtpAddr.IsMatch(s);
        }

        /// <summary>Checks an address and writes back its plain form (blanks and brackets taken off).</summary>
        public static bool ValidSmtpAddr(ref string strAddress)
        {
            if (!ValidSmtpAddr(strAddress, out _)) return false;
            strAddress = RemoveBrackets(strAddress.Trim());
            return true;
        }

        /// <summary>Host name check; fFqdn requires a dotted name. strError tells what is wrong.</summary>
        public static bool ValidDnsName(string strName, bool fFqdn, out string strError)
        {
            strError = string.Empty;
            string s = (strName ?? string.Empty).Trim().TrimEnd('.');
            if (s.Length == 0) strError = "The name is empty.";
            else if (s.Length > 253) strError = "The name is longer than 253 characters.";
            else if (IPAddress.TryParse(s, out _)) return true;
            else if (fFqdn && !s.Contains(".")) strError = "The name must contain a domain, e.g. pop.example.com.";
            else
            {
                foreach (string strLabel in s.Split('.'))
                {
                    if (!Regex.IsMatch(strLabel, @"^[A-Za-z0-9](?:[A-Za-z0-9-]{0,61}[A-Za-z0-9])?$"))
                    {
                        strError = string.Format("'{0}' is not a valid part of a host name.", strLabel);
                        break;
                    }
                }
            }
            return strError.Length == 0;
        }

        /// <summary>"&lt;address&gt;" (an address already in brackets stays as it is).</summary>
        public static string PutSmtpAddressInBrackets(string strAddress)
        {
            string s = (strAddress ?? string.Empty).Trim();
            return s.StartsWith("<") && s.EndsWith(">") ? s : "<" + s + ">";
        }

        /// <summary>The address without its angle brackets.</summary>
        public static string RemoveBrackets(string strAddress)
        {
            string s = (strAddress ?? string.Empty).Trim();
            if (s.StartsWith("<")) s = s.Substring(1);
            if (s.EndsWith(">")) s = s.Substring(0, s.Length - 1);
            return s.Trim();
        }

        /// <summary>Date as in mail headers: "Tue, 15 Dec 2026 12:34:56 +0100".</summary>
        public static string DateRFC822(DateTime dat)
        {
            DateTimeOffset dto = dat.Kind == DateTimeKind.Utc ? new DateTimeOffset(dat) : new DateTimeOffset(dat.ToLocalTime());
            string strZone = dto.ToString("zzz", CultureInfo.InvariantCulture).Replace(":", string.Empty);
            return dto.ToString("ddd, d MMM yyyy HH:mm:ss ", CultureInfo.InvariantCulture) + strZone;
        }

        /// <summary>Fully qualified DNS name of this host.</summary>
        public static string GetFQDN()
        {
            try
            {
                string strHost = Dns.GetHostName();
                string strFqdn = Dns.GetHostEntry(strHost).HostName;
                return string.IsNullOrEmpty(strFqdn) ? strHost : strFqdn;
            }
            catch (Exception)
            {
                return Environment.MachineName;
            }
        }

        /// <summary>
        /// If the local part holds strUniqueTag, everything from the tag up to the '@' is taken out
        /// of strAddress ("jim__7f3@x.com" gives "jim@x.com") and true is returned.
        /// </summary>
        public static bool CheckMakeUniqueTag(string strUniqueTag, ref string strAddress)
        {
            if (string.IsNullOrEmpty(strUniqueTag) || string.IsNullOrEmpty(strAddress)) return false;
            string s = RemoveBrackets(strAddress);
            int intAt = s.LastIndexOf('@');
            int intTag = intAt > 0 ? s.IndexOf(strUniqueTag, 0, intAt, StringComparison.OrdinalIgnoreCase) : -1;
            if (intTag <= 0) return false;
            strAddress = s.Substring(0, intTag) + s.Substring(intAt);
            return true;
        }

        /// <summary>First IPv4 address in a Received: header value, or "".</summary>
        public static string GetIpFromReceivedHeader(string strReceived)
        {
            Match m = RxIp.Match(strReceived ?? string.Empty);
            return m.Success ? m.Value : string.Empty;
        }

        /// <summary>"phrase &lt;mailbox&gt;", the phrase quoted where it holds special characters.</summary>
        public static string MakeRfc822Address(string strMailbox, string strPhrase)
        {
            if (string.IsNullOrEmpty(strPhrase)) return PutSmtpAddressInBrackets(strMailbox);
            string strQuoted = Regex.IsMatch(strPhrase, @"^[A-Za-z0-9!#$%&'*+/=?^_`{|}~ -]+$")
                ? strPhrase
                : "\"" + strPhrase.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
            return strQuoted + " " + PutSmtpAddressInBrackets(strMailbox);
        }

        /// <summary>
        /// Splits "phrase &lt;mailbox&gt;", "mailbox (phrase)" or "mailbox" into its parts; strAddress is
        /// left trimmed. False when no valid mailbox is found.
        /// </summary>
        public static bool ParseRFC822Address(ref string strAddress, out string strMailbox, out string strPhrase)
        {
            strAddress = (strAddress ?? string.Empty).Trim();
            strMailbox = string.Empty;
            strPhrase = string.Empty;
            int intLt = strAddress.LastIndexOf('<');
            int intGt = strAddress.LastIndexOf('>');
            if (intLt >= 0 && intGt > intLt)
            {
                strMailbox = strAddress.Substring(intLt + 1, intGt - intLt - 1).Trim();
                strPhrase = strAddress.Substring(0, intLt).Trim().Trim('"').Replace("\\\"", "\"");
            }
            else
            {
                Match m = Regex.Match(strAddress, @"^(\S+)\s*(?:\((.*)\))?$");
                if (!m.Success) return false;
                strMailbox = m.Groups[1].Value;
                strPhrase = m.Groups[2].Value.Trim();
            }
            return ValidSmtpAddr(strMailbox, out _);
        }
    }
}
