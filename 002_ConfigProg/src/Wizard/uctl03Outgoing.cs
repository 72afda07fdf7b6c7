/*
 * Edits the outgoing-mail part of the wizard configuration. Load copies POutgoing into the
 * controls and keeps moWizConfig, which PageValid and Save read later, so Load must come first.
 * MEnable keeps the enabled state in step with the check box and the relay choice whenever either
 * changes. PageValid checks the entries in a fixed order and stops at the first failure, with
 * MRefuse leaving a message and the focus on that field. Save writes the values back only when
 * outgoing mail is handled.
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
    /// Wizard page of the outgoing mail: handled here or not, the port on which the internal mail
    /// server hands it over, and whether it goes directly to the recipients' servers or through an
    /// SMTP relay. Shown only when the licence allows outgoing mail.
    /// </summary>
    public class uctl03Outgoing : UserControl, IWizardPage
    {
        private readonly Label lbStep = new Label();
        private readonly CheckBox chkTakeCareOf = new CheckBox();
        private readonly Label lbListenOnPort = new Label();
        private readonly TextBox txtListenOnPort = new TextBox();
        private readonly GroupBox groupboxSendHow = new GroupBox();
        private readonly RadioButton radioSendDirect = new RadioButton();
        private readonly RadioButton radioSendToRelay = new RadioButton();
        private readonly TextBox txtSendTo = new TextBox();
        private readonly Label lbSendToPort = new Label();
        private readonly TextBox txtSendToPort = new TextBox();

        /// <summary>
        /// Set by Load; Save and PageValid reach the configuration through it, so they must not run
        /// before Load.
        /// </summary>
        private WizardHost.CWizConfig moWizConfig;
        /// <summary>
        /// Text of the last refusal, read through ValidationMessage; PageValid sets it only when a
        /// check fails.
        /// </summary>
        private string mstrValidationMessage = string.Empty;

        public uctl03Outgoing()
        {
            SuspendLayout();
            BackColor = Color.White;
            Size = new Size(500, 360);
            lbStep.Name = "lbStep";
            lbStep.Text = "Outgoing mail";
            lbStep.Font = new Font("Microsoft Sans Serif", 9.75f, FontStyle.Bold);
            lbStep.SetBounds(10, 8, 480, 22);
            chkTakeCareOf.Name = "chkTakeCareOf";
            chkTakeCareOf.Text = Resources.WIZ_OUTGOING_TakeCare;
            chkTakeCareOf.SetBounds(20, 45, 460, 20);
            chkTakeCareOf.CheckedChanged += (s, e) => MEnable();
            lbListenOnPort.Text = "Receive it from the internal mail server on port:";
            lbListenOnPort.SetBounds(40, 78, 280, 20);
            txtListenOnPort.Name = "txtListenOnPort";
            txtListenOnPort.SetBounds(330, 75, 60, 20);
            groupboxSendHow.Text = Resources.WIZ_OUTGOING_SendHow;
            groupboxSendHow.SetBounds(40, 110, 440, 110);
            radioSendDirect.Name = "radioSendDirect";
            radioSendDirect.Text = "Directly to the recipients' mail servers (DNS look-up)";
            radioSendDirect.SetBounds(15, 22, 410, 20);
            radioSendToRelay.Name = "radioSendToRelay";
            radioSendToRelay.Text = "Through this SMTP relay (the provider's mail server):";
            radioSendToRelay.SetBounds(15, 48, 410, 20);
            // Only the check box and the relay button need handlers. Checking the direct button
            // unchecks the relay one in the same group box, which raises this CheckedChanged as
            // well.
            radioSendToRelay.CheckedChanged += (s, e) => MEnable();
            txtSendTo.Name = "txtSendTo";
            txtSendTo.SetBounds(35, 75, 240, 20);
            lbSendToPort.Text = "Port:";
            lbSendToPort.SetBounds(290, 78, 40, 20);
            txtSendToPort.Name = "txtSendToPort";
            txtSendToPort.SetBounds(335, 75, 60, 20);
            groupboxSendHow.Controls.AddRange(new Control[] { radioSendDirect, radioSendToRelay, txtSendTo, lbSendToPort, txtSendToPort });
            Controls.AddRange(new Control[] { lbStep, chkTakeCareOf, lbListenOnPort, txtListenOnPort, groupboxSendHow });
            // laid out for a 6x13 font, as the other pages, and scaled like them
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ResumeLayout(false);
            // Reading Handle creates the text box's window if it does not exist yet, so the call
            // gets a live handle even before the page is shown.
            CUtil.TextboxRestrictToNumbers(txtListenOnPort.Handle);
            CUtil.TextboxRestrictToNumbers(txtSendToPort.Handle);
        }

        private void MEnable()
        {
            // A disabled group box also disables the relay fields inside it, whatever the second
            // line sets.
            txtListenOnPort.Enabled = groupboxSendHow.Enabled = chkTakeCareOf.Checked;
            txtSendTo.Enabled = txtSendToPort.Enabled = radioSendToRelay.Checked;
        }

        #region IWizardPage Members

        public UserControl Content { get { return this; } }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;
            COutgoing oOutgoing = oWizConfig.POutgoing;
            chkTakeCareOf.Checked = oOutgoing.P_TakeCareOf;
            txtListenOnPort.Text = oOutgoing.P_intListenOnPort.ToString();
            radioSendDirect.Checked = oOutgoing.P_SendDirect;
            radioSendToRelay.Checked = !oOutgoing.P_SendDirect;
            txtSendTo.Text = oOutgoing.P_SendDirect ? string.Empty : oOutgoing.P_strSendTo;
            // A stored relay port of zero or less is shown as COutgoing.DEFAULTPORT_SMTP. For
            // example, a stored 0 shows the default, while a stored 587 shows 587.
            txtSendToPort.Text = (oOutgoing.P_intSendToPort > 0 ? oOutgoing.P_intSendToPort : COutgoing.DEFAULTPORT_SMTP).ToString();
            // Setting Checked above raises CheckedChanged only when the value changes; this call
            // covers the case where nothing changed.
            MEnable();
        }

        public void Save()
        {
            COutgoing oOutgoing = moWizConfig.POutgoing;
            oOutgoing.P_TakeCareOf = chkTakeCareOf.Checked;
            // With outgoing mail off, only the flag is written; the port and relay values already
            // in POutgoing stay as they were.
            if (!chkTakeCareOf.Checked)
                return;
            oOutgoing.P_intListenOnPort = CUtil.ZeroForInvalid(txtListenOnPort.Text);
            if (radioSendDirect.Checked)
            {
                oOutgoing.P_SendDirect = true;
            }
            else
            {
                // The relay host is stored trimmed, matching the trimmed test in PageValid.
                oOutgoing.P_strSendTo = txtSendTo.Text.Trim();
                oOutgoing.P_intSendToPort = CUtil.ZeroForInvalid(txtSendToPort.Text);
            }
        }

        public void Cancel() { }

        public bool IsBusy { get { return false; } }

        public int Step { get; set; }

        public string StepLabel { get { return lbStep.Text; } }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>
        /// With outgoing mail handled: a listen port that the internal mail server on this machine
        /// does not use, and with a relay its name and port.
        /// </summary>
        public bool PageValid
        {
            get
            {
                if (!chkTakeCareOf.Checked)
                    return true;
                int intListenOnPort = CUtil.ZeroForInvalid(txtListenOnPort.Text);
                // A parsed result of zero or less is refused. This is the same parse that Save
                // uses, so a port that passes here is the one that gets stored.
                if (intListenOnPort <= 0)
                    return MRefuse(Resources.OUTGOING_NeedListenTcpPort, txtListenOnPort);
                // The two ports can only clash when the internal mail server runs on this machine.
                // With a local server and an incoming port of 2525, a listen port of 2525 is
                // refused, while a remote server may use the same number.
                if (moWizConfig.PInternalMailServer.P_IsLocal && intListenOnPort == moWizConfig.PIncomingPort)
                    return MRefuse(Resources.WIZ_PortConflict, txtListenOnPort);
                // The relay host and port are checked only when the relay is chosen; with direct
                // sending their contents don't matter.
                if (radioSendToRelay.Checked && txtSendTo.Text.Trim().Length == 0)
                    return MRefuse(Resources.OUTGOING_NeedSmtpRelay, txtSendTo);
                if (radioSendToRelay.Checked && CUtil.ZeroForInvalid(txtSendToPort.Text) <= 0)
                    return MRefuse(Resources.OUTGOING_NeedSmtpRelayTcpPort, txtSendToPort);
                return true;
            }
        }

        public string ValidationMessage { get { return mstrValidationMessage; } }

        #endregion

        /// <summary>
        /// Stores the message, moves the focus to the field to correct, and returns false, so each
        /// check can return its result in one statement.
        /// </summary>
        private bool MRefuse(string strMessage, Control ctlFocus)
        {
            mstrValidationMessage = strMessage;
            ctlFocus.Focus();
            return false;
        }
    }
}
