/*
 * Edits the first recipient of the wizard configuration: the SMTP address, and either the
 * all-messages marker or a keyword list. Load fills the controls from PFirstRecipient when one
 * exists. Save creates the recipient if needed, stores the address as CInetMail.ValidSmtpAddr
 * leaves it, and turns the keyword box into a cleaned list. The check box decides whether the
 * keyword box is enabled, and PageValid refuses a bad address or keywords containing '@'.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using GenUtilC;
using TalneFen;
using ConfigProg.Properties;

namespace ConfigProg.Wizard
{
    /// <summary>
    /// Wizard page of the first recipient: the SMTP address of the mailbox on the internal mail
    /// server to which the first POP3 account's messages go, and which of them: all, or those whose
    /// addressees hold one of the keywords.
    /// </summary>
    public class uctl06Recipient : UserControl, IWizardPage
    {
        private readonly Label lbStep = new Label();
        private readonly Label lbSmtpAddress = new Label();
        private readonly TextBox txtSmtpAddress = new TextBox();
        private readonly CheckBox chkAllMessages = new CheckBox();
        private readonly Label lbRoutingInfo = new Label();
        private readonly TextBox txtRoutingInfo = new TextBox();

        /// <summary>
        /// Kept from Load for Save, so Load must run first.
        /// </summary>
        private WizardHost.CWizConfig moWizConfig;
        private string mstrValidationMessage = string.Empty;

        public uctl06Recipient()
        {
            SuspendLayout();
            BackColor = Color.White;
            Size = new Size(500, 360);
            lbStep.Name = "lbStep";
            lbStep.Text = "First recipient";
            lbStep.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Bold);
            lbStep.SetBounds(10, 8, 480, 22);
            lbSmtpAddress.Text = "SMTP address of the recipient on the internal mail server:";
            lbSmtpAddress.SetBounds(20, 45, 460, 20);
            txtSmtpAddress.Name = "txtSmtpAddress";
            txtSmtpAddress.SetBounds(20, 68, 300, 20);
            chkAllMessages.Name = "chkAllMessages";
            chkAllMessages.Text = "All messages of the POP3 account go to this recipient";
            chkAllMessages.SetBounds(20, 105, 460, 20);
            chkAllMessages.Checked = true;
            // The keyword box is enabled only while all messages is unchecked; setting Checked in
            // Load triggers this too.
            chkAllMessages.CheckedChanged += (s, e) => txtRoutingInfo.Enabled = !chkAllMessages.Checked;
            lbRoutingInfo.Text = "Otherwise only the messages whose addressees hold one of these keywords (separated by ';'):";
            lbRoutingInfo.SetBounds(20, 135, 460, 30);
            txtRoutingInfo.Name = "txtRoutingInfo";
            txtRoutingInfo.SetBounds(20, 168, 300, 20);
            txtRoutingInfo.Enabled = false;
            Controls.AddRange(new Control[] { lbStep, lbSmtpAddress, txtSmtpAddress, chkAllMessages, lbRoutingInfo, txtRoutingInfo });
            // laid out for a 6x13 font, as the other pages, and scaled like them
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ResumeLayout(false);
        }

        #region IWizardPage Members

        public UserControl Content { get { return this; } }

        /// <summary>A recipient already entered (before a restart) is shown again.</summary>
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;
            CRecipient oRecipient = oWizConfig.PFirstRecipient;
            // Without a recipient yet, the controls keep the constructor's state: empty address,
            // all messages checked, keywords disabled.
            if (oRecipient != null)
            {
                txtSmtpAddress.Text = oRecipient.PSmtpAddress;
                // Checked is set before the keyword text because the next line reads it. Any
                // routing value other than CRecipient.ROUTING_AllMessages is treated as a keyword
                // list and shown as it is.
                chkAllMessages.Checked = oRecipient.PRoutingInfo == CRecipient.ROUTING_AllMessages;
                txtRoutingInfo.Text = chkAllMessages.Checked ? string.Empty : oRecipient.PRoutingInfo;
            }
        }

        public void Save()
        {
            if (moWizConfig.PFirstRecipient == null)
                moWizConfig.PFirstRecipient = new CRecipient(moWizConfig.PConfig);
            string strAddress = txtSmtpAddress.Text;
            // strAddress is passed by ref, and whatever the call leaves in it is stored. Its
            // return value is ignored here, while PageValid tests the same call.
            CInetMail.ValidSmtpAddr(ref strAddress);
            moWizConfig.PFirstRecipient.PSmtpAddress = strAddress;
            List<string> listKeywords = new List<string>();
            // Keywords are split on CConfig.SEP_List and trimmed, and empty ones are dropped. If
            // SEP_List is ';', ' sales ; ;support' becomes 'sales;support'. The list is built even
            // when all messages is checked, and then not used.
            foreach (string strKeyword in txtRoutingInfo.Text.Split(CConfig.SEP_List))
            {
                if (strKeyword.Trim().Length > 0)
                    listKeywords.Add(strKeyword.Trim());
            }
            // Unchecked with no keywords left stores an empty string rather than the all-messages
            // marker.
            moWizConfig.PFirstRecipient.PRoutingInfo = chkAllMessages.Checked
                ? CRecipient.ROUTING_AllMessages
                : string.Join(CConfig.SEP_List.ToString(), listKeywords.ToArray());
        }

        public void Cancel() { }

        public bool IsBusy { get { return false; } }

        public int Step { get; set; }

        public string StepLabel { get { return lbStep.Text; } }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>A valid SMTP address, and keywords without '@'.</summary>
        public bool PageValid
        {
            get
            {
                string strAddress = txtSmtpAddress.Text;
                if (!CInetMail.ValidSmtpAddr(ref strAddress))
                {
                    mstrValidationMessage = Resources.RECIP_SmtpAddrNonValid;
                    txtSmtpAddress.Focus();
                    return false;
                }
                // Keywords are tested for '@' only when they are used; the address is checked
                // whatever the check box shows.
                if (!chkAllMessages.Checked && txtRoutingInfo.Text.IndexOf('@') >= 0)
                {
                    mstrValidationMessage = Resources.RECIP_RoutingCritNoAt;
                    txtRoutingInfo.Focus();
                    return false;
                }
                return true;
            }
        }

        public string ValidationMessage { get { return mstrValidationMessage; } }

        #endregion
    }
}
