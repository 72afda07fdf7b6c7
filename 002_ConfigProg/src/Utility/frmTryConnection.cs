/*
 * Runs one connection or sending try and shows its progress in a dialog. Each public method stores
 * the try as a delegate in mTry and then blocks in ShowDialog. The Shown event starts a background
 * thread that runs mTry. Every line, including each protocol line sent or received, goes through
 * Step, which posts it to the UI thread. When the try ends, whether it worked, failed or threw,
 * the Close button is enabled, and FormClosing refuses to close until then. PfSuccess tells the
 * caller afterwards whether the try worked.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ConfigProg.Properties;
using GenUtilC;
using Pmg.Service;
using RenroLin;
using TalneFen;

namespace ConfigProg.Utility
{
    /// <summary>
    /// Tries a connection to a server with the settings a page holds and lists each step: the
    /// commands sent, the server's replies and the result. The try runs on a worker thread while
    /// the dialog is shown; Close stays off until it ends.
    /// </summary>
    public class frmTryConnection : Form
    {
        /// <summary>
        /// Passed in seconds to connect and send. The POP3 wait turns it into milliseconds: 30 ×
        /// 1000 = 30000.
        /// </summary>
        private const int TIMEOUT_secs = 30;

        private ListBox lstSteps;
        private Button cmdClose;
        private Form mfrmOwner;
        /// <summary>
        /// Set by one public method just before ShowDialog, and run once by the worker thread
        /// started in frmTryConnection_Shown.
        /// </summary>
        private ThreadStart mTry;

        /// <summary>
        /// frmOwner becomes the owner of the modal dialog and the source of its icon. It may be
        /// null, which frmTryConnection_Shown checks.
        /// </summary>
        public frmTryConnection(Form frmOwner)
        {
            InitializeComponent();
            mfrmOwner = frmOwner;
            Text = Resources.TRYCONN_Title;
            cmdClose.Text = Resources.GEN_Close;
        }

        private void InitializeComponent()
        {
            this.lstSteps = new ListBox();
            this.cmdClose = new Button();
            this.SuspendLayout();
            this.lstSteps.Location = new Point(12, 12);
            this.lstSteps.Size = new Size(536, 290);
            this.lstSteps.HorizontalScrollbar = true;
            this.lstSteps.Name = "lstSteps";
            this.cmdClose.Location = new Point(458, 312);
            this.cmdClose.Size = new Size(90, 28);
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.Enabled = false;
            this.cmdClose.DialogResult = DialogResult.Cancel;
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.CancelButton = this.cmdClose;
            this.ClientSize = new Size(560, 352);
            this.Controls.Add(this.lstSteps);
            this.Controls.Add(this.cmdClose);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Name = "frmTryConnection";
            this.Shown += new EventHandler(this.frmTryConnection_Shown);
            this.FormClosing += new FormClosingEventHandler(this.frmTryConnection_FormClosing);
            this.ResumeLayout(false);
        }

        /// <summary>True once the try has ended and the connection worked.</summary>
        public bool PfSuccess { get; private set; }

        /// <summary>
        /// Connects to an SMTP server (SSL and login as given), shows its greeting, its ESMTP
        /// reply and the size it accepts, and disconnects. fSendDirect and strDomain are false and
        /// empty at every caller: the try always goes to the server named.
        /// </summary>
        public void MCheckStmpConnection(string strHelo, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, bool fAuth,
            string strUser, string strPwd, COptions oOptions, bool fSendDirect, string strDomain)
        {
            // The delegate captures the parameters and runs later on the worker thread. ShowDialog
            // below returns only once the user closes the dialog.
            mTry = delegate
            {
                C_SmtpClient oSmtpClient = new C_SmtpClient();
                // When oOptions is null, neither relaxed SSL setting is turned on.
                oSmtpClient.PSslAllowAllSuites = oOptions != null && oOptions.PAllowAllSslCipherSuites;
                oSmtpClient.PSslAllowAllVersions = oOptions != null && oOptions.PAllowAllSslVersions;
                // Each protocol line is listed as it happens: sent lines are marked "> " and
                // received lines "< ".
                oSmtpClient.EDataSent += delegate(string strData) { Step("> " + strData); };
                oSmtpClient.EDataReceived += delegate(string strData) { Step("< " + strData); };
                CRebexSync oSync = new CRebexSync(oSmtpClient);

                Step(string.Format("{0} {1} {2}:{3} {4}", Resources.TRYCONN_Connecting, Resources.TRYCONN_Smtp, strServer, intPort, CConfig.SslOptionDisplay(enumSsl)));
                if (oSmtpClient.PSslAllowAllSuites) Step(Resources.TRYCONN_Warning + " " + Resources.TRYCONN_SslAllCipherSuitesEnabled);
                if (oSmtpClient.PSslAllowAllVersions) Step(Resources.TRYCONN_Warning + " " + Resources.TRYCONN_SslAllVersionsEnabled);

                string strLoginMethod, strErrMsg;
                // An empty HELO name falls back to the machine's fully qualified name. fAuth
                // chooses automatic login or none.
                if (!oSync.M_Connect(string.IsNullOrEmpty(strHelo) ? CInetMail.GetFQDN() : strHelo, strServer, intPort, enumSsl,
                        strUser, strPwd, fAuth ? C_SmtpClient.LannetraSmtpAuthentication.Auto : C_SmtpClient.LannetraSmtpAuthentication.None,
                        TIMEOUT_secs, out strLoginMethod, out strErrMsg))
                {
                    Step(Resources.TRYCONN_ConnNOK);
                    Step(Resources.TRYCONN_Error + " " + strErrMsg);
                    return;
                }
                // The next three lines are shown only when there is something to show: connection
                // info, a size greater than 0, and a login method.
                if (!string.IsNullOrEmpty(oSmtpClient.PSmtpSSLConnectionInfo)) Step(oSmtpClient.PSmtpSSLConnectionInfo);
                if (oSmtpClient.PintMaxMessageSize > 0) Step(Resources.TRYCONN_Smtp_MaxMsgSize + " " + CUtil.ShowSize(oSmtpClient.PintMaxMessageSize));
                if (!string.IsNullOrEmpty(strLoginMethod)) Step(Resources.GEN_RequiresLogin + ": " + strLoginMethod);
                // Set before disconnecting, so a failing disconnect still counts as success and
                // only adds a line.
                PfSuccess = true;
                Step(Resources.TRYCONN_ConnOK);
                if (!oSync.M_Disconnect(out strErrMsg)) Step(Resources.TRYCONN_DisconnectErr + " " + strErrMsg);
            };
            ShowDialog(mfrmOwner);
        }

        /// <summary>
        /// Connects to a POP3 server, logs in, shows the number of messages waiting and disconnects.
        /// </summary>
        public void MCheckPop3Connection(string strServer, C_SmtpClient.SSLOption enumSsl, int intPort, string strUser, string strPwd,
            COptions oOptions, bool f)
        {
            mTry = delegate
            {
                C_Pop3AccountRebex oPop3 = new C_Pop3AccountRebex();
                // Only the end of the connection is reported through EPop3ConnectDone. That event
                // sets PfSuccess and the message, then signals evDone.
                ManualResetEvent evDone = new ManualResetEvent(false);
                string strErrMsg = string.Empty;
                oPop3.EPop3DataSent += delegate(string strData) { Step("> " + strData); };
                oPop3.EPop3DataReceived += delegate(string strData) { Step("< " + strData); };
                oPop3.EPop3ConnectDone += delegate(bool fConnected, string strMsg) { PfSuccess = fConnected; strErrMsg = strMsg; evDone.Set(); };
                Step(string.Format("{0} POP3 {1}:{2} {3}", Resources.TRYCONN_Connecting, strServer, intPort, CConfig.SslOptionDisplay(enumSsl)));
                // Fails in any of three cases, checked in order: the call returns false, no done
                // event arrives within the timeout, or the event reports no connection.
                // Short-circuiting means the wait happens only when the call started.
                if (!oPop3.M_Pop3Connect(strServer, intPort, 0, strUser, strPwd, enumSsl, ref strErrMsg) || !evDone.WaitOne(TIMEOUT_secs * 1000) || !PfSuccess)
                {
                    Step(Resources.TRYCONN_ConnNOK);
                    Step(Resources.TRYCONN_Error + " " + strErrMsg);
                    return;
                }
                Step(Resources.TRYCONN_POP3_MsgCount + " " + oPop3.PPop3MsgCount);
                Step(Resources.TRYCONN_ConnOK);
                if (!oPop3.M_Pop3Disconnect(ref strErrMsg)) Step(Resources.TRYCONN_DisconnectErr + " " + strErrMsg);
            };
            ShowDialog(mfrmOwner);
        }

        /// <summary>Sends a short test message to strTo, from strTo.</summary>
        public void MSendTestMessage(COptions oOptions, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, string strUser,
            string strPwd, C_SmtpClient.LannetraSmtpAuthentication enumSmtpAuth, string strTo)
        {
            Send(oOptions, strServer, intPort, enumSsl, strUser, strPwd, enumSmtpAuth, strTo, null);
        }

        /// <summary>Sends the message of a file to strTo.</summary>
        public void MSendFile(COptions oOptions, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, string strUser,
            string strPwd, C_SmtpClient.LannetraSmtpAuthentication enumSmtpAuth, string strTo, string strFile)
        {
            Send(oOptions, strServer, intPort, enumSsl, strUser, strPwd, enumSmtpAuth, strTo, strFile);
        }

        private void Send(COptions oOptions, string strServer, int intPort, C_SmtpClient.SSLOption enumSsl, string strUser,
            string strPwd, C_SmtpClient.LannetraSmtpAuthentication enumSmtpAuth, string strTo, string strFile)
        {
            // The title is set on the caller's thread, before the dialog is shown.
            Text = Resources.TRYCONN_TestMessage_Title;
            mTry = delegate
            {
                string strTempFile = null;
                // With no file given, a test message is written to a temp file. Both From and To
                // are strTo, the date uses the "R" (RFC 1123) format, the lines end in CRLF, and a
                // blank line separates the headers from the body.
                if (strFile == null)
                {
                    strFile = strTempFile = System.IO.Path.GetTempFileName();
                    System.IO.File.WriteAllText(strFile, string.Format("From: <{0}>\r\nTo: <{0}>\r\nSubject: {1}\r\nDate: {2}\r\n\r\n{3}\r\n",
                        strTo, Resources.TRYCONN_TestMessage_Subject, DateTime.Now.ToString("R"), Resources.TRYCONN_TestMessage_Body));
                }
                C_SmtpClient oSmtpClient = new C_SmtpClient();
                oSmtpClient.EDataSent += delegate(string strData) { Step("> " + strData); };
                oSmtpClient.EDataReceived += delegate(string strData) { Step("< " + strData); };
                CRebexSync oSync = new CRebexSync(oSmtpClient);
                Step(string.Format("{0} {1}:{2}", Resources.TRYCONN_TestMessage_Connecting, strServer, intPort));
                string strLoginMethod, strErrMsg;
                bool fSent = false;
                short intDsn = 0;
                // Success needs three things: the connection, a send call that returns true, and
                // fSent set to true.
                if (oSync.M_Connect(CInetMail.GetFQDN(), strServer, intPort, enumSsl, strUser, strPwd, enumSmtpAuth, TIMEOUT_secs, out strLoginMethod, out strErrMsg)
                    && oSync.M_Send(strFile, strTo, new[] { strTo }, TIMEOUT_secs, ref intDsn, out strErrMsg, out fSent) && fSent)
                {
                    PfSuccess = true;
                    Step(Resources.TRYCONN_TestMessage_GoodNews);
                }
                else
                {
                    // strErrMsg holds the message from whichever of connect or send failed.
                    Step(Resources.TRYCONN_TestMessage_Error);
                    Step(Resources.TRYCONN_Error + " " + strErrMsg);
                }
                // Disconnects only while still connected; a disconnect error is not shown.
                if (oSmtpClient.P_IsConnected) oSync.M_Disconnect(out strErrMsg);
                // Only the temp file made above is deleted, never a file the caller passed in.
                if (strTempFile != null) System.IO.File.Delete(strTempFile);
            };
            ShowDialog(mfrmOwner);
        }

        private void frmTryConnection_Shown(object sender, EventArgs e)
        {
            if (mfrmOwner != null) Icon = mfrmOwner.Icon;
            // Running the try on a thread keeps the dialog responsive, so steps appear as they
            // happen. IsBackground means the thread does not keep the process alive. Any exception
            // becomes a step line, and then Close is enabled on the UI thread.
            new Thread(delegate()
            {
                try { mTry(); }
                catch (Exception ex) { Step(Resources.TRYCONN_Error + " " + CUtil.RemoveAllCrLf(ex.Message)); }
                BeginInvoke((MethodInvoker)delegate { cmdClose.Enabled = true; cmdClose.Focus(); });
            }) { IsBackground = true }.Start();
        }

        /// <summary>Adds a line to the list, from any thread.</summary>
        private void Step(string strLine)
        {
            // BeginInvoke posts the work to the UI thread without waiting, so the worker never
            // blocks on the window. Lines keep the order they were posted in.
            BeginInvoke((MethodInvoker)delegate
            {
                // Multi-line replies become one list line each. Trailing whitespace is removed,
                // the text is split at '\n' and each '\r' is dropped. For example "250-A\r\n250
                // B\r\n" gives "250-A" and "250 B". A null line shows as one blank line.
                foreach (string strPart in (strLine ?? string.Empty).TrimEnd().Split('\n'))
                    lstSteps.Items.Add(strPart.TrimEnd('\r'));
                // Scrolls so that the newest line stays in view.
                lstSteps.TopIndex = lstSteps.Items.Count - 1;
            });
        }

        private void frmTryConnection_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The worker still posts its steps here: the window stays until the try has ended.
            e.Cancel = !cmdClose.Enabled;
        }
    }
}
