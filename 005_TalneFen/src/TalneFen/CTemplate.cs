/*
 * Supplies the subject prefix, Prefix1 and body text of a notification or bounce message. It loads
 * them lazily the first time PSubjectPrefix or PText is read, choosing the file by type number and
 * language and falling back to the built-in text. Load reads "Name=Value" lines up to the first
 * empty line and keeps the rest as the body. Static helpers write the built-in texts to files for
 * the incoming or outgoing set. SectionInText lets callers keep or cut optional blocks such as
 * [WillBeDeleted].
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using GenUtilC;

namespace TalneFen
{
    /// <summary>
    /// Text of a notification or bounce message, one file per type and language in the Templates
    /// subfolder of the config folder. A file starts with "Name=Value" lines (SubjectPrefix, Prefix1),
    /// then an empty line, then the text. Without a file the built-in English text is used.
    /// </summary>
    public class CTemplate
    {
        /// <summary>
        /// The number goes into the file name as two digits, for example Out_SentSucc gives
        /// "Template20_...". Aliases share their number and therefore their file.
        /// </summary>
        public enum TemplateType
        {
            Normal = 0,
            TooBigNotification = 1,
            Intercepted = 2,
            VirusInfected = 3,
            BounceMsg_1_UnknownAddr = 4,
            BounceMsg_2_LeftCompany = 5,
            BounceMsg_3_TooBig = 6,
            Out_SentSucc = 20,
            Out_SentSuccUnsucc = 21,
            Out_SentUnsucc = 22,
            Out_NotSentGeneric = 23,
            Out_SmtpError = 24,
            Out_NotSentTooBig = 25,
            Out_DeletedByAdmin = 26,
            Out_StillQueued = 27,
            Inc_NotReceived_BecauseTooBig = TooBigNotification,
            Inc_Bounce_NotReceived_BecauseTooBig = BounceMsg_3_TooBig,
            Inc_Bounce_NotReceived_BecauseUnknown = BounceMsg_1_UnknownAddr,
            Inc_Bounce_NotReceived_BecauseLeft = BounceMsg_2_LeftCompany,
            Inc_Bounce_NotReceived_Intercepted = Intercepted,
            VirusBlockNoCleanAvail = VirusInfected,
        }

        public const string SUBFOLDER_Templates = "Templates";
        private const string KEY_SubjectPrefix = "SubjectPrefix";
        private const string KEY_Prefix1 = "Prefix1";

        /// <summary>
        /// Sets written by CreateDefaults; the aliases need no entry because they share these
        /// values.
        /// </summary>
        private static readonly TemplateType[] INCOMING = { TemplateType.Normal, TemplateType.TooBigNotification, TemplateType.Intercepted,
            TemplateType.VirusInfected, TemplateType.BounceMsg_1_UnknownAddr, TemplateType.BounceMsg_2_LeftCompany, TemplateType.BounceMsg_3_TooBig };
        private static readonly TemplateType[] OUTGOING = { TemplateType.Out_SentSucc, TemplateType.Out_SentSuccUnsucc, TemplateType.Out_SentUnsucc,
            TemplateType.Out_NotSentGeneric, TemplateType.Out_SmtpError, TemplateType.Out_NotSentTooBig, TemplateType.Out_DeletedByAdmin, TemplateType.Out_StillQueued };

        private CConfig moConfig;
        private TemplateType menuType;
        /// <summary>
        /// Null means not loaded yet. ReadToEnd always returns a string, so Load runs at most once
        /// per instance.
        /// </summary>
        private string mstrText;

        public CTemplate(CConfig oConfig, TemplateType enuType)
        {
            moConfig = oConfig;
            menuType = enuType;
            PErrorMsg = string.Empty;
        }

        public string PErrorMsg { get; private set; }
        /// <summary>
        /// Set only by Load, so it stays null until PSubjectPrefix or PText has been read.
        /// </summary>
        public string PPrefix1 { get; private set; }
        private string mstrSubjectPrefix;
        public string PSubjectPrefix
        {
            get
            {
                if (mstrText == null)
                {
                    Load();
                }
                return mstrSubjectPrefix;
            }
        }
        public string PText
        {
            get
            {
                if (mstrText == null)
                {
                    Load();
                }
                return mstrText;
            }
        }

        /// <summary>
        /// File of this template in the given language; UseTemplate, Default and None mean the
        /// language chosen in the options ([Options] Template LangID).
        /// </summary>
        public string PFileName(CConfig.LangID enuLang = CConfig.LangID.UseTemplate)
        {
            // Any other value, such as UseTemplate, Default or None, is replaced by the INI choice
            // (default "En"), and Default then becomes English.
            if (enuLang != CConfig.LangID.English && enuLang != CConfig.LangID.French && enuLang != CConfig.LangID.German)
            {
                enuLang = CConfig.StringToLangId(new IniReader(moConfig.ConfigIniFile).ReadString("Options", "Template LangID", "En"));
                if (enuLang == CConfig.LangID.Default)
                {
                    enuLang = CConfig.LangID.English;
                }
            }
            // Example: type VirusInfected gives "Template03_" plus the language string plus ".txt"
            // in the Templates subfolder.
            return Path.Combine(Path.Combine(moConfig.PConfigFolder, SUBFOLDER_Templates),
                string.Format("Template{0:00}_{1}.txt", (int)menuType, CConfig.LangIdToString(enuLang)));
        }

        private void Load()
        {
            // Starting from the default text means a missing or unreadable file still yields the
            // built-in text; a read error is kept in PErrorMsg.
            string strContent = DefaultContent(menuType);
            try
            {
                string strFile = PFileName();
                if (File.Exists(strFile))
                {
                    strContent = File.ReadAllText(strFile);
                }
            }
            catch (Exception ex)
            {
                PErrorMsg = ex.Message;
            }
            mstrSubjectPrefix = string.Empty;
            PPrefix1 = string.Empty;
            using (StringReader sr = new StringReader(strContent))
            {
                string strLine;
                // Stops at the first empty line or at the end. A file that starts directly with
                // body text loses its first line, because that line is read as a header. For
                // Normal the default is "\r\n", so the prefix and the text are both empty.
                while (!string.IsNullOrEmpty(strLine = sr.ReadLine()))
                {
                    string strKey = CUtil.Token(ref strLine, "=");
                    if (strKey == KEY_SubjectPrefix) mstrSubjectPrefix = strLine;
                    else if (strKey == KEY_Prefix1) PPrefix1 = strLine;
                }
                // Everything after the header block, including later empty lines, becomes the
                // body.
                mstrText = sr.ReadToEnd();
            }
        }

        /// <summary>
        /// A section is text between "[Name]" and "[/Name]": kept without its markers, or dropped with them.
        /// </summary>
        public static string SectionInText(string strText, string strSectionName, bool fKeep)
        {
            string strStart = "[" + strSectionName + "]";
            string strEnd = "[/" + strSectionName + "]";
            // Matches ignore case and only the first section is handled. Example: "a[X]b[/X]c"
            // gives "abc" when kept and "ac" when dropped. Without an end marker after the start
            // marker, the text is returned unchanged.
            int iStart = strText.IndexOf(strStart, StringComparison.OrdinalIgnoreCase);
            int iEnd = iStart < 0 ? -1 : strText.IndexOf(strEnd, iStart, StringComparison.OrdinalIgnoreCase);
            if (iEnd < 0)
            {
                return strText;
            }
            string strInner = fKeep ? strText.Substring(iStart + strStart.Length, iEnd - iStart - strStart.Length) : string.Empty;
            return strText.Substring(0, iStart) + strInner + strText.Substring(iEnd + strEnd.Length);
        }

        /// <summary>
        /// Writes the incoming set. Existing files are kept unless fOverwrite is set.
        /// </summary>
        public static void MIncomingTemplatesCreateAllDefaults(CConfig oConfig, CConfig.LangID enuLang, bool fOverwrite, Form owner, List<string> lstResults)
        {
            CreateDefaults(oConfig, INCOMING, enuLang, fOverwrite, lstResults);
        }

        public static void MoutgoingTemplatesCreateAllDefaults(CConfig oConfig, COptions oOptions, COutgoing oOutgoing, CConfig.LangID enuLang, bool fOverwrite,
            Form owner, List<string> lstResults, out bool fOptsChanged)
        {
            // fOptsChanged is true when at least one file was written.
            fOptsChanged = CreateDefaults(oConfig, OUTGOING, enuLang, fOverwrite, lstResults) > 0;
        }

        private static int CreateDefaults(CConfig oConfig, TemplateType[] arrTypes, CConfig.LangID enuLang, bool fOverwrite, List<string> lstResults)
        {
            int intWritten = 0;
            foreach (TemplateType enuType in arrTypes)
            {
                // A temporary CTemplate supplies only the file name. A language other than
                // English, French or German falls back to the INI choice.
                string strFile = new CTemplate(oConfig, enuType).PFileName(enuLang);
                try
                {
                    if (fOverwrite || !File.Exists(strFile))
                    {
                        // Creates the Templates folder when it is missing. An error for one file
                        // is recorded and the loop goes on with the rest.
                        Directory.CreateDirectory(Path.GetDirectoryName(strFile));
                        File.WriteAllText(strFile, DefaultContent(enuType));
                        intWritten++;
                        if (lstResults != null) lstResults.Add(string.Format("Template written: {0}", strFile));
                    }
                }
                catch (Exception ex)
                {
                    if (lstResults != null) lstResults.Add(string.Format("Template not written: {0} ({1})", strFile, ex.Message));
                }
            }
            return intWritten;
        }

        /// <summary>
        /// Built-in English texts in the same layout as a file: header lines, an empty line, then
        /// the body. The %Name% placeholders and the [Section] markers are left for callers to fill
        /// in or cut with SectionInText.
        /// </summary>
        private static string DefaultContent(TemplateType enuType)
        {
            switch (enuType)
            {
                case TemplateType.TooBigNotification:
                    return "SubjectPrefix=[Too big] \r\nPrefix1=(subject not available)\r\n\r\nA message of %MessageSize% in the mailbox %Pop3UserName% on %Pop3Server% exceeds the size limit of %SizeLimit% and was not downloaded.\r\n[WillBeDeleted]It will be deleted from the server in %DeletedInDays% days.[/WillBeDeleted]\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.Intercepted:
                    return "SubjectPrefix=[Intercepted] \r\n\r\nA message in the mailbox %Pop3UserName% on %Pop3Server% was intercepted by a content-checking rule: %ErrorMessage%\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.VirusInfected:
                    return "SubjectPrefix=[Virus] \r\n\r\nA virus was found in a message of %MessageSize% in the mailbox %Pop3UserName% on %Pop3Server% and it was blocked.\r\nAttachments: %ListOfAttachments%\r\n[InfectedAttached]The infected message (%FileContainingMessage%) is attached.[/InfectedAttached]\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.BounceMsg_1_UnknownAddr:
                    return "SubjectPrefix=Undeliverable: %MsgSubject%\r\n\r\nYour message \"%MsgSubject%\" could not be delivered to %UnsuccessfulRecipients%: the address is unknown here.\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.BounceMsg_2_LeftCompany:
                    return "SubjectPrefix=Undeliverable: %MsgSubject%\r\n\r\nYour message \"%MsgSubject%\" could not be delivered to %UnsuccessfulRecipients%: the addressee has left the organisation.\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.BounceMsg_3_TooBig:
                    return "SubjectPrefix=Undeliverable: %MsgSubject%\r\n\r\nYour message \"%MsgSubject%\" of %MessageSize% to %UnsuccessfulRecipients% exceeds the size limit of %SizeLimit% and was not delivered.\r\n\r\n%MessageHeaders%\r\n";
                case TemplateType.Out_SentSucc:
                    return "SubjectPrefix=Delivered: \r\n\r\nYour message queued on %Queued% was delivered to: %Recipients%\r\n";
                case TemplateType.Out_SentSuccUnsucc:
                    return "SubjectPrefix=Partly delivered: \r\n\r\nYour message queued on %Queued% was delivered to some recipients only:\r\n%Results%\r\n";
                case TemplateType.Out_SentUnsucc:
                    return "SubjectPrefix=Not delivered: \r\n\r\nYour message queued on %Queued% could not be delivered:\r\n%Results%\r\n";
                case TemplateType.Out_NotSentGeneric:
                    return "SubjectPrefix=Not sent: \r\n\r\nYour message could not be sent: %Error%\r\n";
                case TemplateType.Out_SmtpError:
                    return "SubjectPrefix=Not delivered: \r\n\r\nYour message queued on %Queued% for %Recipients% was not delivered.\r\n%Error%\r\n%Results%\r\n";
                case TemplateType.Out_NotSentTooBig:
                    return "SubjectPrefix=Not sent: \r\n\r\nYour message of %Size% exceeds the size limit of %SizeLimit% and was not sent.\r\n";
                case TemplateType.Out_DeletedByAdmin:
                    return "SubjectPrefix=Deleted: \r\n\r\nYour message queued on %Queued% was removed from the outgoing queue by the administrator (%Error%).\r\n";
                case TemplateType.Out_StillQueued:
                    return "SubjectPrefix=Still queued: \r\n\r\nYour message queued on %Queued% for %Recipients% has not been delivered yet: %Error%\r\n";
                default:
                    return "\r\n";
            }
        }
    }
}
