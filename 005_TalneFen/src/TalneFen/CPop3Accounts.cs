/*
 * Loads, holds and saves the POP3 account list and the options that apply to all accounts. The
 * constructor reads only the INI options through MRefresh. The list stays empty until MFromFile
 * parses the tab-separated file through CCsvFile.Read, whose callback builds one CPop3Account per
 * line from fixed column indexes. M_Pop3AccountsToFile writes the same columns in the same order
 * through CCsvFile.Write, so a saved file reads back column for column. M_OptionsToFile writes the
 * options back to the INI section that MRefresh reads.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

using GenUtilC;
using RenroLin;

namespace TalneFen
{
    /// <summary>
    /// The POP3 accounts: one tab-separated line per account in PmgPop3Accounts.csv in the config
    /// folder, and the account-wide options in the section [POP3] of the main INI file.
    /// </summary>
    public class CPop3Accounts
    {
        /// <summary>
        /// The file lives in the config folder; PFileName joins the two.
        /// </summary>
        public const string CSVFILE_Pop3Accounts = "PmgPop3Accounts.csv";
        private const string SECTION = "POP3";

        /// <summary>
        /// Supplies the config folder and the INI path, and receives PfNotAllPop3Accounts after
        /// each successful load.
        /// </summary>
        private CConfig moConfig;

        public CPop3Accounts(CConfig oConfig)
        {
            moConfig = oConfig;
            // The list object is created once here and later only cleared and refilled, so a
            // reference to PList that is held elsewhere stays valid across reloads.
            PList = new List<CPop3Account>();
            MRefresh();
        }

        public List<CPop3Account> PList { get; private set; }
        public bool PListEmpty { get { return PList.Count == 0; } }
        /// <summary>
        /// Message from the last M_Pop3AccountsToFile; it is empty after a successful save.
        /// </summary>
        public string PSaveCSVErrMsg { get; private set; }
        public string PFileName { get { return Path.Combine(moConfig.PConfigFolder, CSVFILE_Pop3Accounts); } }

        /// <summary>
        /// These options are filled by MRefresh and saved by M_OptionsToFile; the INI keys and
        /// defaults are given in those two methods.
        /// </summary>
        public int PintNbPop3Tasks { get; set; }
        public string PstrBounceMsgSender { get; set; }
        public string PstrTempFolder { get; set; }
        public List<string> PlistDeleteHeaders { get; set; }
        public bool PCapaLoginDelayRespect { get; set; }
        public bool PfUseResentToHeader { get; set; }
        public string PPrefixUnknownInDomain { get; set; }
        public string PPrefixUnroutable { get; set; }
        public string PPrefixLeftCompany { get; set; }

        /// <summary>
        /// Re-reads the account-wide options; MFromFile then reloads the list.
        /// </summary>
        public void MRefresh()
        {
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            // The defaults apply when a key is absent: one parallel task, an empty sender and temp
            // folder, LOGIN-DELAY respected and the Resent-To header used.
            PintNbPop3Tasks = oIni.ReadInteger(SECTION, "Parallel tasks", 1);
            PstrBounceMsgSender = oIni.ReadString(SECTION, "Bounce message sender", string.Empty);
            PstrTempFolder = oIni.ReadString(SECTION, "Temp folder", string.Empty);
            string strHeaders = oIni.ReadString(SECTION, "Delete headers", string.Empty);
            // An empty value gives null rather than an empty list. A value made only of separators
            // gives an empty list, because RemoveEmptyEntries drops every piece.
            PlistDeleteHeaders = strHeaders.Length == 0 ? null : new List<string>(strHeaders.Split(new[] { CConfig.SEP_List }, StringSplitOptions.RemoveEmptyEntries));
            PCapaLoginDelayRespect = oIni.ReadBoolean(SECTION, "Respect LOGIN-DELAY", true);
            PfUseResentToHeader = oIni.ReadBoolean(SECTION, "Use Resent-To header", true);
            PPrefixUnknownInDomain = oIni.ReadString(SECTION, "Prefix unknown in domain", "Unknown address");
            PPrefixUnroutable = oIni.ReadString(SECTION, "Prefix unroutable", "Unroutable");
            PPrefixLeftCompany = oIni.ReadString(SECTION, "Prefix left company", "Left the organisation");
        }

        public bool M_OptionsToFile()
        {
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            bool fOk = true;
            // &= does not short-circuit, so every key is written even after an earlier write
            // fails, and the result is false if any single write failed.
            fOk &= oIni.Write(SECTION, "Parallel tasks", PintNbPop3Tasks);
            fOk &= oIni.Write(SECTION, "Bounce message sender", PstrBounceMsgSender ?? string.Empty);
            fOk &= oIni.Write(SECTION, "Temp folder", PstrTempFolder ?? string.Empty);
            // A null list is written as an empty string, which MRefresh reads back as null.
            fOk &= oIni.Write(SECTION, "Delete headers", PlistDeleteHeaders == null ? string.Empty : string.Join(CConfig.SEP_List.ToString(), PlistDeleteHeaders.ToArray()));
            fOk &= oIni.Write(SECTION, "Respect LOGIN-DELAY", PCapaLoginDelayRespect);
            fOk &= oIni.Write(SECTION, "Use Resent-To header", PfUseResentToHeader);
            fOk &= oIni.Write(SECTION, "Prefix unknown in domain", PPrefixUnknownInDomain ?? string.Empty);
            fOk &= oIni.Write(SECTION, "Prefix unroutable", PPrefixUnroutable ?? string.Empty);
            fOk &= oIni.Write(SECTION, "Prefix left company", PPrefixLeftCompany ?? string.Empty);
            return fOk;
        }

        // Fields of a line; the first four must be there.
        private const int FIELDS_Mandatory = 4;

        /// <summary>
        /// Loads the list from the file (fFromFile false keeps the list). A missing file is an empty list.
        /// </summary>
        public CConfig.FILEACCESSRESULT MFromFile(bool fFromFile, ref string strErrMsg)
        {
            // With fFromFile false nothing is read, and neither the list nor strErrMsg changes.
            if (!fFromFile)
            {
                return CConfig.FILEACCESSRESULT.OK;
            }
            // Lines are collected in a separate list, so a read that ends in an error leaves the
            // current PList untouched.
            List<CPop3Account> lst = new List<CPop3Account>();
            bool fAllRead;
            CConfig.FILEACCESSRESULT enuRet = CCsvFile.Read(moConfig, PFileName, FIELDS_Mandatory, "POP3 accounts", ref strErrMsg, out fAllRead, f =>
            {
                CPop3Account o = new CPop3Account();
                o.PPop3Server = f[0];
                // A port that does not parse falls back to 110, the standard POP3 port.
                o.PintPop3Port = CConfig.StringToInt(f[1], 110);
                o.PPop3UserName = f[2];
                o.PPop3Password = f[3];
                // Columns from index 4 on are optional. A missing column reads as empty, so
                // numbers become 0 and the SSL option becomes the enum value 0.
                o.PSslOption = (C_SmtpClient.SSLOption)CCsvFile.Int(f, 4);
                o.PstrComment = CCsvFile.Str(f, 5);
                o.PfDisable = CCsvFile.Bool(f, 6);
                o.PNoWarn = CCsvFile.Bool(f, 7);
                // TOP is taken as supported when the line stops before column 8; only a column
                // that is present is parsed. Example: a line with just the four mandatory fields
                // gives PfTopSupported true but PfDisable false.
                o.PfTopSupported = f.Length <= 8 || CCsvFile.Bool(f, 8);
                o.PIsBritishTelecom = CCsvFile.Bool(f, 9);
                o.PintIncomingSizeLimit_kB = CCsvFile.Int(f, 10);
                o.PintDaysBeforeDeleteMsg = CCsvFile.Int(f, 11);
                o.PSave2Folder = CCsvFile.Bool(f, 12);
                o.PSave2FolderPath2Save2 = CCsvFile.Str(f, 13);
                o.PSubFolder = CCsvFile.Str(f, 14);
                o.PDelAfterHours = CCsvFile.Int(f, 15);
                string strVcheck = CCsvFile.Str(f, 16);
                // An empty column 16 leaves PVcheck null, so all three states survive a save and
                // reload; M_Pop3AccountsToFile writes null back as empty.
                o.PVcheck = strVcheck.Length == 0 ? (bool?)null : CConfig.StringToBool(strVcheck);
                o.PVcheckAlwaysDelete = CCsvFile.Bool(f, 17);
                o.PSpamAssassinParms = CCsvFile.Str(f, 18);
                o.PstrEnvelopeInfoHeader = CCsvFile.Str(f, 19);
                o.PfEnvelopeHeaderKW = CCsvFile.Bool(f, 20);
                o.PfEnvelopeHeaderExclusive = CCsvFile.Bool(f, 21);
                o.PfUnknownInDomainSendBounceMsg = CCsvFile.Bool(f, 22);
                o.PfUnknownInDomainSendBounceMsgOnly = CCsvFile.Bool(f, 23);
                o.PfLeftCompanyBounce = CCsvFile.Bool(f, 24);
                o.PfLeftCompanyBounceOnly = CCsvFile.Bool(f, 25);
                o.PfTooBigSendBounceMsg = CCsvFile.Bool(f, 26);
                lst.Add(o);
            });
            if (enuRet == CConfig.FILEACCESSRESULT.OK)
            {
                // Clear and AddRange replace the contents in place; on any result other than OK
                // the old accounts stay.
                PList.Clear();
                PList.AddRange(lst);
                // Set only after a successful read: true when at least one line was skipped for
                // having too few fields.
                moConfig.PfNotAllPop3Accounts = !fAllRead;
            }
            return enuRet;
        }

        public bool M_Pop3AccountsToFile(CRecipients oRecipients)
        {
            // The columns are built in the same order in which MFromFile reads them, 27 per
            // account; a change on one side needs the same change on the other.
            List<string[]> lstLines = PList.ConvertAll(o => new[] {
                o.PPop3Server, o.PintPop3Port.ToString(), o.PPop3UserName, o.PPop3Password, ((int)o.PSslOption).ToString(), o.PstrComment,
                CConfig.BoolToString(o.PfDisable), CConfig.BoolToString(o.PNoWarn), CConfig.BoolToString(o.PfTopSupported),
                CConfig.BoolToString(o.PIsBritishTelecom), o.PintIncomingSizeLimit_kB.ToString(), o.PintDaysBeforeDeleteMsg.ToString(),
                CConfig.BoolToString(o.PSave2Folder), o.PSave2FolderPath2Save2, o.PSubFolder, o.PDelAfterHours.ToString(),
                o.PVcheck.HasValue ? CConfig.BoolToString(o.PVcheck.Value) : string.Empty, CConfig.BoolToString(o.PVcheckAlwaysDelete),
                o.PSpamAssassinParms, o.PstrEnvelopeInfoHeader, CConfig.BoolToString(o.PfEnvelopeHeaderKW), CConfig.BoolToString(o.PfEnvelopeHeaderExclusive),
                CConfig.BoolToString(o.PfUnknownInDomainSendBounceMsg), CConfig.BoolToString(o.PfUnknownInDomainSendBounceMsgOnly),
                CConfig.BoolToString(o.PfLeftCompanyBounce), CConfig.BoolToString(o.PfLeftCompanyBounceOnly), CConfig.BoolToString(o.PfTooBigSendBounceMsg) });
            string strMsg;
            // Write prefixes this header with "# ", so Read skips it on the next load.
            bool fOk = CCsvFile.Write(PFileName, "POP3 accounts: server, port, user name, password, SSL option, comment, flags and limits (tab-separated)", lstLines, out strMsg);
            // Set on success too, where Write leaves it empty, so a message from an earlier failed
            // save does not linger.
            PSaveCSVErrMsg = strMsg;
            return fOk;
        }

        /// <summary>
        /// Accounts whose unroutable messages no recipient takes leave them on the server.
        /// </summary>
        public void MSetLeaveUnroutableOnServerStatus(CRecipients oRecipients)
        {
            // Recomputed for every account on each call, so the flag reflects the recipients
            // passed in at that moment.
            PList.ForEach(o => o.PfLeaveUnroutableOnServer = o.MGetUnroutableDest(oRecipients).Count == 0);
        }

        /// <summary>
        /// Called when the configuration program ends: the file is not held open between reads.
        /// </summary>
        public void MTerminate()
        {
        }
    }

    /// <summary>
    /// The account and recipient files: UTF-8 text, one entry a line, fields separated by
    /// CConfig.SEP_CSVFILE (tab); empty lines and lines starting with '#' are skipped.
    /// </summary>
    internal static class CCsvFile
    {
        /// <summary>
        /// Format arguments: the 1-based line number in the file, then the line with its tabs shown
        /// as " | ".
        /// </summary>
        public const string MSG_BadLine = "Line {0} has too few fields and is skipped: {1}";

        /// <summary>
        /// Reads the file line by line; a line with fewer than intMandatory fields is skipped and
        /// reported (in strErrMsg; a message box when not running as a service), fAllRead false.
        /// </summary>
        public static CConfig.FILEACCESSRESULT Read(CConfig oConfig, string strFile, int intMandatory, string strTitle, ref string strErrMsg,
            out bool fAllRead, Action<string[]> addLine)
        {
            // Reset before the existence check, so a missing file reports OK with fAllRead true
            // and an empty message.
            fAllRead = true;
            strErrMsg = string.Empty;
            if (!File.Exists(strFile))
            {
                return CConfig.FILEACCESSRESULT.OK;
            }
            // Message boxes appear only in an interactive session that is not running as a
            // service; strErrMsg collects every bad line either way.
            bool fWarnings = !oConfig.PfRunningAsService && Environment.UserInteractive;
            try
            {
                using (StreamReader sr = new StreamReader(CConfig.GetFileStreamReadCsv(strFile), Encoding.UTF8))
                {
                    string strLine;
                    int intLineNb = 0;
                    while ((strLine = sr.ReadLine()) != null)
                    {
                        // The counter also counts blank and comment lines, so the reported number
                        // matches the line's position in the file.
                        intLineNb++;
                        // Only a '#' in the first column marks a comment; a line with spaces
                        // before its '#' is parsed as data.
                        if (strLine.Trim().Length == 0 || strLine.StartsWith("#"))
                        {
                            continue;
                        }
                        // Split on a single char keeps empty pieces, so an empty field between two
                        // tabs keeps its column position.
                        string[] arrFields = strLine.Split(CConfig.SEP_CSVFILE);
                        if (arrFields.Length < intMandatory)
                        {
                            fAllRead = false;
                            strErrMsg += string.Format(MSG_BadLine, intLineNb, strLine.Replace(CConfig.SEP_CSVFILE.ToString(), " | ")) + Environment.NewLine;
                            if (fWarnings)
                            {
                                // BadLineWarning returns whether to go on showing boxes, so the
                                // user can silence further ones for this file while strErrMsg
                                // keeps collecting.
                                fWarnings = CConfig.BadLineWarning(fWarnings, strLine, intLineNb, strTitle, MSG_BadLine + " Show further warnings?");
                            }
                            continue;
                        }
                        addLine(arrFields);
                    }
                }
                return CConfig.FILEACCESSRESULT.OK;
            }
            catch (Exception ex)
            {
                string strMsg;
                // Lines already handed to addLine are not undone here; MFromFile drops them unless
                // the result is OK.
                CConfig.FILEACCESSRESULT enuRet = CConfig.HandleCsvReadException(ex, out strMsg);
                strErrMsg = strMsg;
                return enuRet;
            }
        }

        public static bool Write(string strFile, string strHeader, List<string[]> lstLines, out string strErrMsg)
        {
            strErrMsg = string.Empty;
            try
            {
                // Written as UTF-8 without a byte order mark; Read decodes the file as UTF-8.
                using (StreamWriter sw = new StreamWriter(CConfig.GetFileStreamWriteCsv(strFile), new UTF8Encoding(false)))
                {
                    sw.WriteLine("# " + strHeader);
                    foreach (string[] arrFields in lstLines)
                    {
                        sw.WriteLine(string.Join(CConfig.SEP_CSVFILE.ToString(),
                            Array.ConvertAll(arrFields, s => (s ?? string.Empty).Replace(CConfig.SEP_CSVFILE, ' ').Replace('\r', ' ').Replace('\n', ' '))));
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                CConfig.HandleCsvWriteException(ex, out strErrMsg);
                return false;
            }
        }

        /// <summary>
        /// An index past the end of the line gives an empty string, so lines with fewer columns
        /// still load, with defaults for the rest.
        /// </summary>
        public static string Str(string[] f, int i) { return i < f.Length ? f[i] : string.Empty; }
        /// <summary>
        /// Passes 0 to StringToInt as the fallback, which is what a missing column gets.
        /// </summary>
        public static int Int(string[] f, int i) { return CConfig.StringToInt(Str(f, i), 0); }
        public static bool Bool(string[] f, int i) { return CConfig.StringToBool(Str(f, i)); }
    }
}
