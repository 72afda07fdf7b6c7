/*
 * Displays, for an Exchange internal mail server, the settings the administrator must make on it,
 * built from the wizard configuration each time Load runs. The incoming text names the server, the
 * incoming port and the receive connector of the server type. The outgoing text names the smart
 * host and port for a Send Connector and is shown only when outgoing mail is handled here. Nothing
 * is edited, so Save does nothing and the page is always valid.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.Wizard
{
    /// <summary>
    /// Wizard page for an Exchange 2010 or later internal mail server: tells the Exchange server's
    /// name and port to which incoming mail goes, and, with outgoing mail handled here, where
    /// Exchange must send its outgoing mail. Information only.
    /// </summary>
    public class uctl04MailSrvExchange20XX : UserControl, IWizardPage
    {
        private readonly Label lbStep = new Label();
        private readonly Label lbIncoming = new Label();
        private readonly Label lbForwardToHost = new Label();

        public uctl04MailSrvExchange20XX()
        {
            SuspendLayout();
            BackColor = Color.White;
            Size = new Size(500, 360);
            lbStep.Name = "lbStep";
            lbStep.Text = "Settings on the Exchange server";
            lbStep.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Bold);
            lbStep.SetBounds(10, 8, 480, 22);
            lbIncoming.Name = "lbIncoming";
            lbIncoming.SetBounds(20, 45, 460, 80);
            lbForwardToHost.Name = "lbForwardToHost";
            lbForwardToHost.SetBounds(20, 135, 460, 80);
            Controls.AddRange(new Control[] { lbStep, lbIncoming, lbForwardToHost });
            // laid out for a 6x13 font, as the other pages, and scaled like them
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ResumeLayout(false);
        }

        #region IWizardPage Members

        public UserControl Content { get { return this; } }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // FindForm must return the WizardHost, so the page has to be placed on the host form
            // before Load is called; otherwise the cast or the call fails.
            WizardHost oHost = (WizardHost)FindForm();
            // The host's check runs before P_intListenOnPort is read into the text below.
            oHost.CheckAndSetOutgoingListenPort();

            CInternalMailServer oServer = oWizConfig.PInternalMailServer;
            lbIncoming.Text = string.Format("Incoming mail is delivered to the Exchange server {0}, port {1}: its {2} on that port must accept anonymous mail from this machine for all your SMTP addresses.",
                oServer.P_strSendIncomingTo, oWizConfig.PIncomingPort, oServer.PMailServerType.PReceiveConnName);
            // The visibility is set on every Load, so it follows a change made on the outgoing
            // page when the user comes back.
            lbForwardToHost.Visible = oWizConfig.POutgoing.P_TakeCareOf;
            lbForwardToHost.Text = string.Format("For outgoing mail, create a Send Connector on the Exchange server for the address space * that sends through the smart host {0}, port {1}.",
                oServer.P_IsLocal ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(Properties.Resources.WIZ_ThisMachine),
                oWizConfig.POutgoing.P_intListenOnPort);
        }

        public void Save() { }

        public void Cancel() { }

        public bool IsBusy { get { return false; } }

        public int Step { get; set; }

        public string StepLabel { get { return lbStep.Text; } }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        public bool PageValid { get { return true; } }

        public string ValidationMessage { get { return string.Empty; } }

        #endregion
    }
}
