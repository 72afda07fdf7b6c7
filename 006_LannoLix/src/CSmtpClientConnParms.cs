using System;
using System.IO;
using TalneFen;

namespace LannoLix
{
    public class CSmtpClientConnParms
    {
        const string HEADER_PRIORITY_Default = @"X-Priority:";
        public const string OUTQFILE_Prefix = @"Pmg";
        const string OUTQFILE_Ext = @"tmp";

        #region [ Public Fields ] ////////////////////////////////////////////
        /// <summary>
        /// Indicate if we should raise error events. May be true if debug=true.
        /// </summary>
        public bool P_fRaiseDebugEvent { get; set; }
        /// <summary>
        /// Indicate if we should log when debug raised.
        /// </summary>
        public bool PDebug { get; set; }
        /// <summary>
        ///  If true the named file will be used.
        /// </summary>
        public bool P_fSaveToDisk { get; set; }
        /// <summary>
        /// if true EHLO message will be sent.
        /// </summary>
        public bool P_fSupportEsmtp { get; set; }
        /// <summary>
        /// if true system will report on success or failure
        /// for delivery - DSN.
        /// </summary>
        public bool P_fSupportDSN { get; set; }
        /// <summary>
        /// Max permisible message size in bytes.
        /// </summary>
        public int P_intMaxSize { get; set; }
        /// <summary>
        /// Standard availability parameter.
        /// </summary>
        public bool P_fAvailable { get; set; }
        /// <summary>
        /// Reserved - But passed in to server (to be refected to client???).
        /// </summary>
        public bool P_fLogSmtpDialog { get; set; }
        /// <summary>
        /// Reserved - But passed in to server (to be refected to client???).
        /// Client path for tracing...
        /// </summary>
        public string P_strTraceFile { get; set; }
        /// <summary>
        /// Reserved - But passed in to server (to be refected to client???).
        /// </summary>
        public bool P_fSpecialTrace { get; set; }
        /// <summary>
        /// Header X-Priority
        /// </summary>
        public string P_HeaderPriority {
            get
            {
                return this.mstrHeaderPriority;
            }
            set
            {
                // Null or empty is ignored and keeps the previous value, so the header name is
                // never blank.
                if (!String.IsNullOrEmpty(value))
                {
                    this.mstrHeaderPriority = value;
                    // A trailing colon is enforced. Setting "X-Priority" stores "X-Priority:".
                    if (!this.mstrHeaderPriority.EndsWith(':'.ToString()))
                    {
                        // Append colon to value
                        this.mstrHeaderPriority += ':';
                    }
                }
            }
        }
        private string mstrHeaderPriority = HEADER_PRIORITY_Default;

        public string P_strLicKeyID { get; set; }
        public bool P_fSpecialBadResponse { get; set; }

        public COutgoing POutgoing { get; private set; }
        #endregion

        #region [ Ctor ] /////////////////////////////////////////////////////
        /// <summary>
        /// Create CSmtpClientConnParms.
        /// </summary>
        public CSmtpClientConnParms(COutgoing oOutgoing)
        {
            // Defaults: available, ESMTP on, DSN off, no size limit (0).
            P_fAvailable = true;
            P_fSupportEsmtp = true;
            P_fSpecialBadResponse = false;
            POutgoing = oOutgoing;
        }
        #endregion

        #region [ Public Methods ] ///////////////////////////////////////////
        /// <summary>
        /// Creates the content of the Ehlo reply according to the settings of the server.
        /// Ths includes capabilities like DSN and SIZE;
        /// The string gets terminated by \r\n.
        /// </summary>
        public string EHLO_Reply()
        {
            // Room for at most three lines: greeting, DSN and SIZE.
            string[] strReplyText = new string[3];
            strReplyText[0] = "BELBEDOR.MailGate" + "\r\n";
            int inxN = 0;
            if (this.P_fSupportDSN)
            {
                inxN++;
                strReplyText[inxN] = "DSN" + "\r\n";
            }
            // SIZE is always advertised, so inxN ends at 1 without DSN and at 2 with it.
            inxN++;


            // A limit of 0 advertises SIZE with no number.
            strReplyText[inxN] = this.P_intMaxSize == 0 ?
                "SIZE" + "\r\n" : string.Format("SIZE {0}\r\n", this.P_intMaxSize);

            string strRep = string.Empty;
            // Every line but the last takes "250-" and the last takes "250 ", as multi-line SMTP
            // replies require. With DSN on and a 1000 limit the reply is "250-BELBEDOR.MailGate",
            // "250-DSN", "250 SIZE 1000".
            for (int i = 0; i <= inxN; i++)
            {
                if (i == inxN)
                    strRep += "250 ";
                else
                    strRep += "250-";
                strRep += strReplyText[i];
            }
            return strRep;
        }

        /// <summary>
        /// Builds a random, not yet existing file name for a queued message.
        /// </summary>
        /// <param name="strOutQFolder"></param>
        public static string MFileNameForNewOblavikMsg(string strOutQFolder)
        {
            string strQFN = string.Empty;
            // Up to three random names are tried. If all three already exist, the last one is
            // returned anyway, so the caller can get an existing file's name.
            for (int i = 0; i < 3; i++)
            {
                // Shape: folder\Pmg + eight upper-case random characters + ".tmp".
                strQFN = Path.Combine(strOutQFolder, OUTQFILE_Prefix + Path.GetFileNameWithoutExtension(Path.GetRandomFileName()).ToUpper() + @"." + OUTQFILE_Ext);
                if (!File.Exists(strQFN)) break;
            }
            return strQFN;
        }
        #endregion
    }
}
