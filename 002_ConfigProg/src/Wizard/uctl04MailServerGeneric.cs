/*
 * A wizard page that shows its step label and, when the outgoing configuration says P_TakeCareOf,
 * a label telling where to forward mail. Load fills that label's text with a host address and
 * listen port. Save and Cancel do nothing, and the page reports itself never busy and always
 * valid.
 */
using System.Windows.Forms;
using System.Collections.Generic;
using TalneFen;

namespace ConfigProg.Wizard
{
    public class uctl04MailServerGeneric : UserControl, IWizardPage
    {
        private System.ComponentModel.IContainer components;
        private Label lbStep;
        private Label lbForwardToHost;
        private Label lbIncoming;

        /// <summary>
        /// Starts empty and is passed by ref to WizardHost.ControlTextSaveAndRestore with the label
        /// before each formatting.
        /// </summary>
        private string m_lbForwardToHost = string.Empty;
        public uctl04MailServerGeneric()
        {
            InitializeComponent();
        }


        #region IWizardPage

        public UserControl Content { get { return this; } }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // The cast fails unless the page sits inside a WizardHost form.
            WizardHost oHost = (WizardHost)FindForm();

            // Runs before the port is read below, so the label shows the value left by this call.
            oHost.CheckAndSetOutgoingListenPort();

            lbForwardToHost.Visible = oWizConfig.POutgoing.P_TakeCareOf;
            if (lbForwardToHost.Visible)
            {
                WizardHost.ControlTextSaveAndRestore(lbForwardToHost, ref m_lbForwardToHost);
                lbForwardToHost.Text = string.Format(lbForwardToHost.Text,
                    oWizConfig.PInternalMailServer.P_IsLocal  ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(Properties.Resources.WIZ_ThisMachine),
                    oWizConfig.POutgoing.P_intListenOnPort);
            }
        }

        public void Save() { }
        public void Cancel() { }

        public bool IsBusy  { get { return false; } }

        public int Step { get; set; }
        public string StepLabel { get { return lbStep.Text; } }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }


        public bool PageValid { get { return true; } }

        public string ValidationMessage  { get { return string.Empty; } }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl04MailServerGeneric));
            lbStep = new Label();
            lbForwardToHost = new Label();
            lbIncoming = new Label();
            SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(lbStep, "lbStep");
            lbStep.Name = "lbStep";
            // 
            // lbForwardToHost
            // 
            resources.ApplyResources(lbForwardToHost, "lbForwardToHost");
            lbForwardToHost.Name = "lbForwardToHost";
            // 
            // lbIncoming
            // 
            resources.ApplyResources(lbIncoming, "lbIncoming");
            lbIncoming.Name = "lbIncoming";
            // 
            // uctl04MailServerGeneric
            // 
            resources.ApplyResources(this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = System.Drawing.Color.White;
            Controls.Add(lbIncoming);
            Controls.Add(lbForwardToHost);
            Controls.Add(lbStep);
            Name = "uctl04MailServerGeneric";
            ResumeLayout(false);
        }
    }
}
