/*
 * A user control for choosing how a POP3 or SMTP connection uses SSL/TLS: a drop-down list picks
 * the mode and a check box adds the "valid certificates only" flag, and PSelectedOption combines
 * them into one flag value. Callers should set PProtocol and PCurrentPort before assigning
 * PSelectedOption, because the setter compares the port with the default for the chosen mode.
 * Changes to either control go through RaiseSettingsChanged. That method raises SettingsChanged,
 * and if the port was still at its old default it also raises Change_Port with the new default.
 * The mfInitPhase flag blocks these events while values are assigned from code.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using TalneFen;
using RenroLin;
using GenUtilB;
using System.Resources;
using GenUtilC;

namespace ConfigProg
{
    public partial class uctlSSL : UserControl
    {
        /// <summary>
        /// Serialization class for ComboBox Items
        /// </summary>
        private class CSslListItem
        {
            public string PstrLabel { get; set; }
            /// <summary>
            /// The bare mode, without the certificate flag, which the check box carries instead.
            /// </summary>
            public C_SmtpClient.SSLOption PenuSslOption { get; set; }

            public CSslListItem(string strLabel, C_SmtpClient.SSLOption enuSslOption)
            {
                this.PstrLabel = strLabel;
                this.PenuSslOption = enuSslOption;
            }
        }

        /// <summary>
        /// Change_Port is declared as a plain EventHandler, so subscribers must cast the arguments
        /// to this type to read NewPort.
        /// </summary>
        public class EventArgsPortChange : EventArgs
        {
            private int m_Data;

            public EventArgsPortChange(int _myData)
            {
                this.m_Data = _myData;
            }

            public int NewPort
            {
                get { return this.m_Data; }
            }

        }

        private EventHandler mevSettingsChanged;
        private EventHandler mevPortChanged;

        /// <summary>
        /// Set while properties are assigned from code, so the SelectedIndexChanged and
        /// CheckedChanged events this triggers do not raise SettingsChanged or move the port.
        /// </summary>
        private bool mfInitPhase;
        /// <summary>
        /// Remembers whether the port matched the default for the previous selection; the port is
        /// moved automatically only when this is true.
        /// </summary>
        private bool mfCurrentPortIsDefaultPort;

        public event EventHandler SettingsChanged
        {
            add { mevSettingsChanged += value; }
            remove { mevSettingsChanged -= value; }
        }
        public event EventHandler Change_Port
        {
            add { mevPortChanged += value; }
            remove { mevPortChanged -= value; }
        }

        public uctlSSL()
        {
            this.InitializeComponent();

            this.cmbSslOption.Items.Clear();
            this.cmbSslOption.Items.Add(new CSslListItem(Properties.Resources.UCTLSSL_DontUse, C_SmtpClient.SSLOption.SSL_Option_None));
            this.cmbSslOption.Items.Add(new CSslListItem(Properties.Resources.UCTLSSL_UseSSL, C_SmtpClient.SSLOption.SSL_Option_Implicit));
            this.cmbSslOption.Items.Add(new CSslListItem(Properties.Resources.UCTLSSL_UseTLS, C_SmtpClient.SSLOption.SSL_Option_ExplicitIfServerAvailable));
            // Makes the list show each item's PstrLabel text rather than the object's type name.
            this.cmbSslOption.DisplayMember = "PstrLabel";
            this.groupboxSSL.BackColor = this.BackColor;
        }

        public CConfig.EnumProtocol PProtocol { get; set; }
        public int PCurrentPort { get; set; }

        public C_SmtpClient.SSLOption PSelectedOption
        {
            get
            {
                if (this.cmbSslOption.SelectedItem == null)
                {
                    //No item selected, so return SSL_Option_None to avoid error
                    return C_SmtpClient.SSLOption.SSL_Option_None;
                }
                C_SmtpClient.SSLOption enuSslOption = ((CSslListItem)(this.cmbSslOption.SelectedItem)).PenuSslOption;
                // The flag is added only for a secure mode: Implicit with the box checked gives
                // Implicit | SSL_AcceptOnlyValidCertificates, while None stays None even if the
                // box is checked.
                if (chkRequireValidCertif.Checked == true && enuSslOption != C_SmtpClient.SSLOption.SSL_Option_None)
                {
                    enuSslOption |= C_SmtpClient.SSLOption.SSL_AcceptOnlyValidCertificates;
                }
                return enuSslOption;
            }
            set
            {
                mfInitPhase = true;
                // The validity flag is carried by the checkbox. SslOptionWithoutCertifValidation
                // strips it so the value can match the bare options held by the list items.
                chkRequireValidCertif.Checked = (value & C_SmtpClient.SSLOption.SSL_AcceptOnlyValidCertificates) == C_SmtpClient.SSLOption.SSL_AcceptOnlyValidCertificates;
                C_SmtpClient.SSLOption enuSslOptionSelected = CConfig.SslOptionWithoutCertifValidation(value);
                // If no item equals the stripped value, the previous selection and the check box's
                // Enabled state are left unchanged.
                foreach (CSslListItem objItem in this.cmbSslOption.Items)
                {
                    if (objItem.PenuSslOption == enuSslOptionSelected)
                    {
                        this.cmbSslOption.SelectedItem = objItem;
                        this.chkRequireValidCertif.Enabled = enuSslOptionSelected != C_SmtpClient.SSLOption.SSL_Option_None;
                        break;
                    }
                }
                // Recorded now so a later change of mode can tell whether the user had kept the
                // default port.
                mfCurrentPortIsDefaultPort = PCurrentPort == PDefaultPortForSelectedOption;
                mfInitPhase = false;
            }
        }

        public bool PfNotSelected
        {
            get { return this.cmbSslOption.SelectedItem == null; }
            set
            {
                mfInitPhase = true;
                // With no selection, PSelectedOption reads as SSL_Option_None.
                this.cmbSslOption.SelectedItem = null;
                this.chkRequireValidCertif.Enabled = false;
                mfInitPhase = false;
            }
        }

        public int PDefaultPortForSelectedOption
        {
            get
            {
                return DefaultPortForSelectedOption();
            }
        }


        /// <summary>
        /// cmbSslOption_SelectionChangeCommitted (EventHandler)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void cmbSslOption_SelectionChangeCommitted(object sender, EventArgs e)
        {
            // Runs only for changes the user commits; selections made from code set Enabled in the
            // PSelectedOption setter instead.
            this.chkRequireValidCertif.Enabled = ((CSslListItem)this.cmbSslOption.SelectedItem).PenuSslOption != C_SmtpClient.SSLOption.SSL_Option_None;
        }


        private void RaiseSettingsChanged(object sender, EventArgs e)
        {
            if (mfInitPhase == true) { return; }

            //if SettingsChanged event is subscribed, call it
            if (mevSettingsChanged != null)
            {
                mevSettingsChanged(sender, e);
            }

            int intPortForSelectedOption = DefaultPortForSelectedOption();
            // Moves the port only if it was at the previous mode's default, differs from the new
            // default, and someone handles Change_Port, so a port the user typed is kept.
            if (mfCurrentPortIsDefaultPort == true && PCurrentPort != intPortForSelectedOption && mevPortChanged != null)
            {
                mevPortChanged(sender,new EventArgsPortChange(intPortForSelectedOption));
                // Updated before the recheck below, so the flag stays true and the next mode
                // change can move the port again.
                PCurrentPort = intPortForSelectedOption;
                MessageBox.Show(this.ParentForm,string.Format(ConfigProg.Properties.Resources.UCTLSSL_PortChanged, PProtocol == CConfig.EnumProtocol.Pop3 ? "POP3" : "SMTP", intPortForSelectedOption), this.ParentForm.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            // If no Change_Port handler exists, the port is not moved, and this turns false
            // whenever the new default differs.
            mfCurrentPortIsDefaultPort = PCurrentPort == PDefaultPortForSelectedOption;
        }

        private int DefaultPortForSelectedOption()
        {
            // Uses the bare mode from the list item, so the certificate check box never affects
            // the default port.
            return CConfig.DefaultPort(((CSslListItem)(this.cmbSslOption.SelectedItem)).PenuSslOption, PProtocol);
        }

        /// <summary>
        /// Called when painting the group box
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            GroupBox grpBox = (GroupBox)sender;
            // Draws the group box frame and caption with black against the control's own
            // background.
            CUtil.DrawGroupBox(this.BackColor, grpBox, e.Graphics, Color.Black, Color.Black);
        }


    }
}
