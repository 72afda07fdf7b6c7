/*
 * Wizard page that takes no input and shows how to set up a Domino mail server, using values from
 * the wizard configuration. Load fills in templated label texts from that configuration. The
 * incoming port always appears in the text. The outgoing port and the address row appear only when
 * the outgoing side is handled. Save and Cancel do nothing, and the page always reports itself
 * valid and not busy.
 */
using TalneFen;
using GenUtilC;
using ConfigProg.Properties;

using System;
using System.Windows.Forms;
using System.Collections.Generic;

namespace ConfigProg.Wizard
{
    public partial class uctl04MailServerDomino : UserControl, IWizardPage
    {
        /// <summary>
        /// Each field is passed by reference together with its label to
        /// WizardHost.ControlTextSaveAndRestore in Load.
        /// </summary>
        private string m_linklabelSeeWeb = string.Empty;
        private string m_lbCurrentServerDocExpl = string.Empty;
        private string m_lbConfigSettingsExpl = string.Empty;

        WizardHost.CWizConfig moWizConfig;

        public uctl04MailServerDomino()
        {
            InitializeComponent();
        }

        public UserControl Content
        {
            get { return this; }
        }

        /// <summary>
        /// The host form must be a WizardHost, because FindForm() is cast to it before the outgoing
        /// listen port is checked.
        /// </summary>
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;
            ((WizardHost)this.FindForm()).CheckAndSetOutgoingListenPort();

            WizardHost.ControlTextSaveAndRestore(linklabelSeeWeb, ref m_linklabelSeeWeb);
            CUtil.LinkLabelAddLink(linklabelSeeWeb, CConfig.URL_Pmg + Resources.GEN_LangFolderURL + @"/dominor5.asp");
            // This call comes before string.Format, so whatever text it leaves on the label is the
            // template that gets formatted.
            WizardHost.ControlTextSaveAndRestore(lbCurrentServerDocExpl, ref m_lbCurrentServerDocExpl);
            // The {0} placeholder receives the incoming port.
            lbCurrentServerDocExpl.Text = string.Format(lbCurrentServerDocExpl.Text,
                oWizConfig.PIncomingPort);
            // When the outgoing side is handled, a second line naming the outgoing listen port is
            // appended below the incoming-port text.
            if (oWizConfig.POutgoing.P_TakeCareOf)
            {
                string strPortOutgoing = Environment.NewLine + string.Format(Resources.WIZ_Domino_Outgoing,
                    oWizConfig.POutgoing.P_intListenOnPort);
                lbCurrentServerDocExpl.Text += strPortOutgoing;
            }

            lbConfigSettings.Visible = oWizConfig.POutgoing.P_TakeCareOf;
            lbConfigSettingsExpl.Visible = oWizConfig.POutgoing.P_TakeCareOf;
            // The text is restored even when the label is hidden, but it is formatted only when
            // the label is visible.
            WizardHost.ControlTextSaveAndRestore(lbConfigSettingsExpl, ref m_lbConfigSettingsExpl);
            if (lbConfigSettingsExpl.Visible)
            {
                // A local internal mail server is given the loopback address. Otherwise the
                // address comes from WizardHost.ThisMachineIpAddr.
                lbConfigSettingsExpl.Text = string.Format(lbConfigSettingsExpl.Text,
                    (oWizConfig.PInternalMailServer.P_IsLocal) ? "127.0.0.1" : WizardHost.ThisMachineIpAddr(Resources.WIZ_IpAddrOfThisMach));
            }
        }

        public void Save()
        {
        }

        public void Cancel()
        {
        }

        public bool IsBusy
        {
            get { return false; }
        }

        public int Step
        {
            get;
            set;
        }

        public string StepLabel
        {
            // Comes from lbStep, whose text is set from resources.
            get { return lbStep.Text; }
        }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>
        /// The page collects nothing, so there is nothing to reject.
        /// </summary>
        public bool PageValid
        {
            get { return true; }
        }

        public string ValidationMessage
        {
            get { return string.Empty; }
        }

        private void linklabelSeeWeb_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            CUtil.LinkLabelOpenLink(e);
        }
    }
}
