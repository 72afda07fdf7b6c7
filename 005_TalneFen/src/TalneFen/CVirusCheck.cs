/*
 * Checks a message for viruses by copying it into a folder watched by an on-access scanner and
 * judging it by what happens to that copy. It also loads and saves the check's settings. The
 * constructor reads the settings from the main INI file and looks up the forward target among the
 * recipients; M_ToFile writes the same keys back to that file. M_DoVCheck blocks the calling
 * thread for the wait time and then reports through its ref arguments. It sets the two flags only
 * to true and never clears them, so the caller starts them false, but it always sets the header
 * text.
 */
using System;
using System.IO;
using System.Threading;

using GenUtilC;

namespace TalneFen
{
    /// <summary>
    /// Virus check by an on-access scanner that watches a folder: the message file is copied into
    /// PstrVCheckInFolder; a copy that the scanner removes or locks within PintWaitSeconds is
    /// infected. Settings in the section [Virus check] of the main INI file.
    /// </summary>
    public class CVirusCheck
    {
        public enum DoIt
        {
            Never = 0,
            AccActiv = 1,
            Always = 2,
            /// <summary>
            /// An alias of Never with the same value 0, so both names read and write the same INI
            /// number.
            /// </summary>
            No = Never,
        }

        private const string SECTION = "Virus check";
        private CConfig moConfig;

        public CVirusCheck(CConfig oConfig, CRecipients oRecipients)
        {
            moConfig = oConfig;
            IniReader oIni = new IniReader(oConfig.ConfigIniFile);
            PDoVCheck = (DoIt)oIni.ReadInteger(SECTION, "Check", (int)DoIt.Never);
            PstrVCheckInFolder = oIni.ReadString(SECTION, "Folder", string.Empty);
            PintSizeLimit_kB = oIni.ReadInteger(SECTION, "Size limit kB", 0);
            PintWaitSeconds = oIni.ReadInteger(SECTION, "Wait seconds", 5);
            PfIntendedNotify = oIni.ReadBoolean(SECTION, "Notify intended recipients", true);
            PfSetErrFlag = oIni.ReadBoolean(SECTION, "Set error flag", true);
            string strFwdTo = oIni.ReadString(SECTION, "Forward infected to", string.Empty);
            // The address is matched against the recipients' SMTP addresses, ignoring case. With
            // no recipient list or an empty setting the target stays null.
            PFwdInfectedTo = oRecipients == null || strFwdTo.Length == 0 ? null
                : oRecipients.PList.Find(r => string.Equals(r.PSmtpAddress, strFwdTo, StringComparison.OrdinalIgnoreCase));
            PFwdInfectedWhat = (CRule.WhatToSend)oIni.ReadInteger(SECTION, "Forward infected what", (int)CRule.WhatToSend.Notify);
        }

        public DoIt PDoVCheck { get; set; }
        public string PstrVCheckInFolder { get; set; }
        public int PintSizeLimit_kB { get; set; }
        public int PintWaitSeconds { get; set; }
        public bool PfIntendedNotify { get; set; }
        public bool PfSetErrFlag { get; set; }
        public CRecipient PFwdInfectedTo { get; set; }
        public CRule.WhatToSend PFwdInfectedWhat { get; set; }

        public bool M_ToFile()
        {
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);
            bool fOk = true;
            // &= does not short-circuit, so every key is still written after a failed write, and
            // the result is false if any write failed.
            fOk &= oIni.Write(SECTION, "Check", (int)PDoVCheck);
            fOk &= oIni.Write(SECTION, "Folder", PstrVCheckInFolder ?? string.Empty);
            fOk &= oIni.Write(SECTION, "Size limit kB", PintSizeLimit_kB);
            fOk &= oIni.Write(SECTION, "Wait seconds", PintWaitSeconds);
            fOk &= oIni.Write(SECTION, "Notify intended recipients", PfIntendedNotify);
            fOk &= oIni.Write(SECTION, "Set error flag", PfSetErrFlag);
            // Only the SMTP address is stored, so the target comes back on the next load only if
            // the constructor finds that address among the recipients again.
            fOk &= oIni.Write(SECTION, "Forward infected to", PFwdInfectedTo == null ? string.Empty : PFwdInfectedTo.PSmtpAddress);
            fOk &= oIni.Write(SECTION, "Forward infected what", (int)PFwdInfectedWhat);
            return fOk;
        }

        /// <summary>
        /// Writes, reads back and deletes a test file in the folder.
        /// </summary>
        public static bool M_CheckRwPermsInFolder(CConfig oConfig, string strFolder, string strTestFileName, out string strErr)
        {
            strErr = string.Empty;
            string strFile = Path.Combine(strFolder, strTestFileName);
            try
            {
                // Each step of the round trip can throw, and any failure returns false with the
                // folder and the reason in strErr.
                File.WriteAllText(strFile, "BELBEDOR MailGate permission check");
                File.ReadAllText(strFile);
                File.Delete(strFile);
                return true;
            }
            catch (Exception ex)
            {
                strErr = string.Format("No read/write access to {0}: {1}", strFolder, ex.Message);
                return false;
            }
        }

        public bool MChekRwPermsInFolder(CConfig oConfig, out string strErr)
        {
            return M_CheckRwPermsInFolder(oConfig, PstrVCheckInFolder, "pmgpermcheck.tmp", out strErr);
        }

        /// <summary>
        /// True = clean. The checked copy stays in the folder (strVcheckedFile) until the caller deletes it.
        /// </summary>
        public bool M_DoVCheck(ref string strTempFile, ref bool fFileSwallowed, ref bool fAccessDenied, ref string strVcheckedFile, ref string strVCheckHeader)
        {
            // The copy keeps the temp file's name with an .eml extension, so "abc.tmp" becomes
            // "abc.eml" in the folder. An earlier copy with that name is overwritten.
            strVcheckedFile = Path.Combine(PstrVCheckInFolder, Path.GetFileNameWithoutExtension(strTempFile) + ".eml");
            try
            {
                File.Copy(strTempFile, strVcheckedFile, true);
            }
            catch (Exception ex)
            {
                // A failed copy returns false like an infected file. The header text "not checked"
                // tells the two apart.
                fAccessDenied = true;
                strVCheckHeader = "not checked: " + ex.Message;
                return false;
            }
            // Negative settings become 0, and 5 seconds gives a 5000 ms sleep.
            Thread.Sleep(Math.Max(0, PintWaitSeconds) * 1000);
            if (!File.Exists(strVcheckedFile))
            {
                fFileSwallowed = true;
                strVCheckHeader = "infected (removed by the virus scanner)";
                return false;
            }
            try
            {
                // FileShare.None asks for sole access, so this open fails while the scanner holds
                // or blocks the file. The stream is closed again at once.
                using (FileStream fs = File.Open(strVcheckedFile, FileMode.Open, FileAccess.Read, FileShare.None))
                {
                }
            }
            catch (Exception)
            {
                fAccessDenied = true;
                strVCheckHeader = "infected (access denied by the virus scanner)";
                return false;
            }
            strVCheckHeader = string.Format("checked {0}, clean", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            return true;
        }
    }
}
