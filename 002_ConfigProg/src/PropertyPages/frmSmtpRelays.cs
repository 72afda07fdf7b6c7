/*
 * Shows a grid of SMTP relays taken from the caller's CSmtpRelays and lets the user add, edit and
 * delete them, one relay at a time, in the controls below the grid. The grid is bound to a
 * BindingList built over the sorted PList. Selecting a row copies that relay into the edit
 * controls through FillControls. Any edit marks the form dirty, which locks the grid and the New
 * button until Save (cmdUpdate_Click) or Cancel runs. On close, the binding list is copied back
 * into PList only if Save or Delete happened, and DialogResult tells the caller whether that
 * happened.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using RenroLin;
using GenUtilC;
using ConfigProg.Utility;

namespace ConfigProg.PropertyPages
{
    public partial class frmSmtpRelays : Form
    {
        // for orderings 
        private static Comparison<CSmtpRelay> comparisonXY = 
            delegate(CSmtpRelay x, CSmtpRelay y)
            {
                // Orders relays by P_Domain using string.CompareTo, which is culture-sensitive, so
                // the grid shows domains in alphabetical order.
                return x.P_Domain.CompareTo(y.P_Domain);
            };
            
        /// <summary>
        /// The caller's collection. Its PList is sorted in place when displayed and is replaced at
        /// close only after a Save or Delete.
        /// </summary>
        private CSmtpRelays     moSmtpRelays;
        private COptions        moOptions;
        private CRecipients     moRecipients;
        /// <summary>
        /// EHLO name passed on to the connection test and to the credential-check parameters.
        /// </summary>
        private string          mstrEHLO;
        /// <summary>
        /// Relay being edited, or null while a new relay is being entered; Save creates a new
        /// CSmtpRelay when this is null.
        /// </summary>
        private CSmtpRelay      moCurrSmtpRelay;    // current CSmtpRelay with controls.
        private bool            mfDirty;            // need to save data before closing form?
        /// <summary>
        /// Set by Save and Delete; decides whether PList is replaced on close and whether the
        /// dialog returns OK.
        /// </summary>
        private bool            mfDataSourceModified; // need close to save data
        /// <summary>
        /// Keeps SelectionChanged from acting while the data source is attached during Shown.
        /// </summary>
        private bool            mfLoading = true;   // Shown has not completed yet.
        /// <summary>
        /// Lets FormClosing prompt for unsaved edits when the Close button, not only the window's
        /// close box, ends the dialog.
        /// </summary>
        private bool            mfCloseClicked;
        /// <summary>
        /// While true, SetDirtyState does nothing, so text and checkbox changes made by code do not
        /// count as user edits.
        /// </summary>
        private bool            mfFillControlInProgress;
        /// <summary>
        /// True while a grid selection loads a relay, so the sender-credentials checkbox handler
        /// does not pop up the credential check.
        /// </summary>
        private bool            mfLoadingRelay;

        public frmSmtpRelays
        (
            CSmtpRelays oSmtpRelays, 
            COptions oOptions, 
            CRecipients oRecipients,	       
            string strEHLO,
            CConfig oConfig 
        )
        {
            // Must run first: every control used below is created there.
            InitializeComponent();
            
            moSmtpRelays = oSmtpRelays;
            moOptions = oOptions;
            moRecipients = oRecipients;
            mstrEHLO = strEHLO;
            
            // localize non-property labels 
            chkLogin.Text               = Properties.Resources.GEN_RequiresLogin;
            cmdAdd.Text                 = Properties.Resources.GEN_New_M;
            cmdClose.Text               = Properties.Resources.GEN_Close;
            cmdDelete.Text              = Properties.Resources.GEN_Delete;
            cmdTryConnection.Text       = Properties.Resources.GEN_TryConnection;
            cmdUpdate.Text              = Properties.Resources.GEN_Save;
            COL_DoLogin.HeaderText      = Properties.Resources.GEN_RequiresLogin;
            COL_UserName.HeaderText     = Properties.Resources.GEN_Username;
            lbUsername.Text             = Properties.Resources.GEN_Username;
            lbPassword.Text             = Properties.Resources.GEN_Password;
            GenUtilB.C_Util.SetCueText (txtUsername,              Properties.Resources.GEN_Username);
            GenUtilB.C_Util.SetCueText (uctlPassword.txtPassword, Properties.Resources.GEN_Password);
            chkUseSendersCreds.Text     = Properties.Resources.GEN_UseSendersCreds;
            cmdCheckCredsAvail.Text     = Properties.Resources.GEN_CheckLoginCredsAvail;
                        
            // The port box accepts only digits; the text is still parsed with ZeroForInvalid
            // wherever it is used.
            GenUtilC.CUtil.TextboxRestrictToNumbers (txtPort.Handle);
            // Without this, binding would add a column for each public property of CSmtpRelay;
            // only the five designer columns, mapped in M_DisplayConfig, are wanted.
            dgridSmtpRelays.AutoGenerateColumns = false;
            
            oConfig.SetHelpProvider(helpProvider, this, 805);
        }
        
        //
        // Display Methods
        //

        private BindingList<CSmtpRelay> datagridSmtpRelaysDataSource
        {
            // Null until M_DisplayConfig has bound the grid, so callers must not use it before
            // Shown.
            get {return (BindingList<CSmtpRelay>)dgridSmtpRelays.DataSource;}
        }
        
        public void M_DisplayConfig()
        {
            COL_Domain.DataPropertyName     = "P_Domain";
            COL_Server.DataPropertyName     = "P_Server";
            COL_SSL.DataPropertyName        = "P_SslToString";
            COL_DoLogin.DataPropertyName    = "P_DoLoginColumn";
            COL_UserName.DataPropertyName   = "P_LoginColumn";

            // Sorting happens once, before binding. Relays added later are appended at the end and
            // stay there until the next display.
            moSmtpRelays.PList.Sort (comparisonXY);
            dgridSmtpRelays.DataSource = new BindingList<CSmtpRelay>(moSmtpRelays.PList);
            
            // Switches the SSL control to SMTP, replacing the POP3 value set in
            // InitializeComponent.
            uctlSSL.PProtocol = CConfig.EnumProtocol.SMTP;
        }
        
        /// <summary>
        /// Enables or disables the whole edit area. The guard flag keeps the checkbox handlers it
        /// calls from marking the form dirty.
        /// </summary>
        private void SmtpRelayEnableControls (bool fEnable)
        {
            mfFillControlInProgress = true;
            groupSelected.Enabled = fEnable;
            lbDomain.Enabled  = fEnable;
            txtDomain.Enabled = fEnable;
            lbServer.Enabled  = fEnable;
            txtServer.Enabled = fEnable;
            lbPort.Enabled    = fEnable;
            txtPort.Enabled   = fEnable;
            chkLogin.Enabled  = fEnable;
            chkUseSendersCreds.Enabled = fEnable;
            cmdCheckCredsAvail.Enabled = fEnable;
            if (fEnable)
            {   
                // When enabling, the checkbox handlers decide the username, password and
                // sender-credentials states from the current check marks, instead of enabling all
                // of them.
                chkLogin_CheckedChanged(null, null);
                chkUseSendersCreds_CheckedChanged(null, null);
            }
            else
            {                              
                // Unchecking the sender box and re-running its handler makes the username and
                // password fields visible again, just disabled.
                chkUseSendersCreds.Checked = false;
                chkUseSendersCreds_CheckedChanged(null, null);
                lbUsername.Enabled = false;
                txtUsername.Enabled = false;
                lbPassword.Enabled = false;
                uctlPassword.Enabled = false;
            }            
            uctlSSL.Enabled = fEnable;
            cmdTryConnection.Enabled = fEnable;
            // Delete needs an existing relay; after New, moCurrSmtpRelay is null, so it stays off.
            cmdDelete.Enabled = fEnable && moCurrSmtpRelay != null;
            mfFillControlInProgress = false;
        }
        
        /// <summary>
        /// Copies a relay into the controls, or blank defaults with the default SMTP port when
        /// given null, and records it as the current relay. The text and check changes fire
        /// handlers, but the guard flag stops them from marking the form dirty.
        /// </summary>
        private void FillControls (CSmtpRelay oSmtpRelay)
        {
            mfFillControlInProgress = true;
            if (oSmtpRelay == null)
            {
                txtDomain.Text = string.Empty;
                txtServer.Text = string.Empty;
                txtPort.Text   = COutgoing.DEFAULTPORT_SMTP.ToString();
                chkLogin.Checked    = false;
                chkUseSendersCreds.Checked = false;
                txtUsername.Text    = string.Empty;
                uctlPassword.txtPassword.Text = string.Empty;
                uctlSSL.PSelectedOption = C_SmtpClient.SSLOption.None;
                uctlSSL.PCurrentPort = COutgoing.DEFAULTPORT_SMTP;                
            }
            else
            {
                txtDomain.Text      = oSmtpRelay.P_Domain;
                txtServer.Text      = oSmtpRelay.P_Server;
                txtPort.Text        = oSmtpRelay.P_Port.ToString();
                // The three DoLogin values map onto two boxes: False leaves both unchecked, True
                // checks only login, and Sender checks both.
                chkLogin.Checked    = (oSmtpRelay.P_DoLogin != CSmtpRelay.DoLogin.False);
                chkUseSendersCreds.Checked = (oSmtpRelay.P_DoLogin == CSmtpRelay.DoLogin.Sender);
                txtUsername.Text    = oSmtpRelay.P_Login;
                uctlPassword.txtPassword.Text = oSmtpRelay.P_Pwd;                
                uctlSSL.PSelectedOption = oSmtpRelay.P_enumSslOption;
                uctlSSL.PCurrentPort = oSmtpRelay.P_Port;
            }
            // Set after the controls are filled, so Save and the duplicate check in
            // ValidateCurrProps know which object is being edited.
            moCurrSmtpRelay = oSmtpRelay;
            mfFillControlInProgress = false;
        }
        
        /// <summary>
        /// Checks the username and password only when login is required with the relay's own
        /// credentials. With sender credentials or no login it passes. The first empty field shows
        /// a message and fails.
        /// </summary>
        private bool ValidateAuthOptions ()
        {
            if (chkLogin.Checked && !chkUseSendersCreds.Checked)
            {
                if (string.IsNullOrEmpty(txtUsername.Text))
                {
                    MessageBox.Show (
                                        Properties.Resources.SMTPRELAY_NeedUsername, 
                                        this.Text, 
                                        MessageBoxButtons.OK, 
                                        MessageBoxIcon.Exclamation);
                    return false;
                }
                if (string.IsNullOrEmpty(uctlPassword.txtPassword.Text))
                {
                    MessageBox.Show (
                                        Properties.Resources.SMTPRELAY_NeedPassword, 
                                        this.Text, 
                                        MessageBoxButtons.OK, 
                                        MessageBoxIcon.Exclamation);
                    return false;
                }
            }
            return true;
        }
        
        /// <summary>
        /// Trims the fields and writes them back, then checks that domain, server and port are
        /// present, that the login fields are filled, and that the domain is not already used.
        /// Writing trimmed text raises TextChanged, which marks the form dirty.
        /// </summary>
        private bool ValidateCurrProps ()
        {
            // get rid of stray spaces
            txtDomain.Text   = txtDomain.Text.Trim();
            txtServer.Text   = txtServer.Text.Trim();
            txtUsername.Text = txtUsername.Text.Trim();
            uctlPassword.txtPassword.Text = uctlPassword.txtPassword.Text.Trim();
            
            if (string.IsNullOrEmpty(txtDomain.Text)) 
            {
                MessageBox.Show (
                                 Properties.Resources.SMTPRELAY_NeedDomain, 
                                 this.Text, 
                                 MessageBoxButtons.OK, 
                                 MessageBoxIcon.Exclamation);
                return false;
            }
            if (string.IsNullOrEmpty(txtServer.Text))
            {
                MessageBox.Show (
                                 Properties.Resources.SMTPRELAY_NeedServer, 
                                 this.Text, 
                                 MessageBoxButtons.OK, 
                                 MessageBoxIcon.Exclamation);
                return false;
            }   
            // Any text that ZeroForInvalid turns into 0, including an empty box or a literal 0,
            // counts as a missing port.
            if (CUtil.ZeroForInvalid(txtPort.Text) == 0)
            {
                   MessageBox.Show (
                                    Properties.Resources.SMTPRELAY_NeedSmtpPort, 
                                    this.Text, 
                                    MessageBoxButtons.OK, 
                                    MessageBoxIcon.Exclamation);
                return false;
            }
            if (!ValidateAuthOptions())
                return false;
            
            // The relay being edited is skipped by reference, so re-saving it passes. The match
            // ignores case: with "example.com" already listed, a new relay for "Example.COM" is
            // refused.
            foreach (CSmtpRelay oDgridSmtpRelay in datagridSmtpRelaysDataSource)
            {
                if (oDgridSmtpRelay != moCurrSmtpRelay
                && (String.Equals (oDgridSmtpRelay.P_Domain, txtDomain.Text, StringComparison.InvariantCultureIgnoreCase)))
                {
                       MessageBox.Show (
                                        string.Format (Properties.Resources.SMTPRELAY_Domain2x, oDgridSmtpRelay.P_Domain), 
                                        this.Text, 
                                        MessageBoxButtons.OK, 
                                        MessageBoxIcon.Exclamation);
                    return false;
                }            
            }
            return true;
        }
        
        //
        // Event handlers
        //
        private void dgridSmtpRelays_SelectionChanged(object sender, EventArgs e)
        {
            // Binding the data source raises this event before Shown has finished.
            if (mfLoading)
                return; // still loading, this method is called from M_DisplayConfig. 
            if (dgridSmtpRelays.SelectedRows.Count > 0)
            {
                // Fill first, then enable; enabling re-runs the checkbox handlers while
                // mfLoadingRelay is set. SetDirtyState(false) comes last to reset the Save, Cancel
                // and New buttons and to unlock the grid.
                mfLoadingRelay = true;
                CSmtpRelay oCurrSmtpRelay = (CSmtpRelay) dgridSmtpRelays.SelectedRows[0].DataBoundItem;
                FillControls(oCurrSmtpRelay);
                SmtpRelayEnableControls(true);
                SetDirtyState (false);
                mfLoadingRelay = false;
            }
            else
            {
                // With no row selected, the edit area is disabled, but moCurrSmtpRelay is left
                // unchanged.
                SmtpRelayEnableControls(false);
            }
        }

        private void frmSmtpRelays_Shown(object sender, EventArgs e)
        {
            // Uses Owner.Icon, so the form must be shown with an owner.
            Icon = Owner.Icon;
            M_DisplayConfig();
            FillControls(null);
            mfLoading = false;
            // mfLoading is already false here, so the handler runs on this cleared selection and
            // the form starts with nothing selected.
            dgridSmtpRelays.ClearSelection();
        }

        private void chkLogin_CheckedChanged(object sender, EventArgs e)
        {
            // Username, password and the sender-credentials option are usable only while login is
            // required.
            lbUsername.Enabled = chkLogin.Checked;
            txtUsername.Enabled = chkLogin.Checked;
            lbPassword.Enabled = chkLogin.Checked;
            uctlPassword.Enabled = chkLogin.Checked;
            chkUseSendersCreds.Enabled = chkLogin.Checked;
            
            chkUseSendersCreds_CheckedChanged (null, null);
            
            SetDirtyState(true);
        }
        
        private void chkUseSendersCreds_CheckedChanged(object sender, EventArgs e)
        {
           // Also checks Enabled, so unchecking login shows the username and password fields again
           // even if the sender box is still checked. Sender credentials hide the own-credential
           // fields and the connection test, and show the credential check instead.
           bool fSendersCreds = chkUseSendersCreds.Enabled && chkUseSendersCreds.Checked;     
           lbUsername.Visible = !fSendersCreds;
           txtUsername.Visible = !fSendersCreds; 
           lbPassword.Visible = !fSendersCreds; 
           uctlPassword.Visible = !fSendersCreds;
           cmdCheckCredsAvail.Visible = fSendersCreds;
           cmdTryConnection.Visible = !fSendersCreds;
           
           SetDirtyState(true);
           
            // Opens the credential check automatically when the user switches to sender
            // credentials.
            if(!mfLoadingRelay) { // only when user clicks it
                if (fSendersCreds) {
                    cmdCheckCredsAvail_Click(null, null);
                }
            }                    
        }
        
        /// <summary>
        /// Clearing the selection first runs SelectionChanged with no row selected. The blank fill
        /// then sets moCurrSmtpRelay to null, which Save treats as a new relay. Cancel is enabled
        /// so the user can back out before typing anything.
        /// </summary>
        private void cmdAdd_Click(object sender, EventArgs e)
        {
            dgridSmtpRelays.ClearSelection();
            FillControls(null);
            SmtpRelayEnableControls(true);
            cmdCancel.Enabled   = true;        
        }

        /// <summary>
        /// After validation, copies every control into the current relay, creating one if needed.
        /// Username and password are stored even when they are not used.
        /// </summary>
        private void cmdUpdate_Click(object sender, EventArgs e)
        {
            if (ValidateCurrProps())
            {
                bool fAddNew = (moCurrSmtpRelay == null);
                if (fAddNew)
                {
                    moCurrSmtpRelay = new CSmtpRelay();
                }
                moCurrSmtpRelay.P_Domain = txtDomain.Text;
                moCurrSmtpRelay.P_Server = txtServer.Text;
                moCurrSmtpRelay.P_Port   = CUtil.ZeroForInvalid(txtPort.Text);
                moCurrSmtpRelay.P_enumSslOption = uctlSSL.PSelectedOption;
                if (chkLogin.Checked)
                {
                    if (chkUseSendersCreds.Checked)
                        moCurrSmtpRelay.P_DoLogin = CSmtpRelay.DoLogin.Sender;
                    else
                        moCurrSmtpRelay.P_DoLogin = CSmtpRelay.DoLogin.True;
                }
                else
                {
                    moCurrSmtpRelay.P_DoLogin = CSmtpRelay.DoLogin.False;
                }
                moCurrSmtpRelay.P_Login  = txtUsername.Text;
                moCurrSmtpRelay.P_Pwd    = uctlPassword.txtPassword.Text;
                
                if (fAddNew)
                {
                    datagridSmtpRelaysDataSource.Add(moCurrSmtpRelay);
                    // BindingList.Add appends, so the new relay is the last row. Selecting it
                    // raises SelectionChanged and reloads the controls from the saved object.
                    dgridSmtpRelays.Rows[dgridSmtpRelays.Rows.Count-1].Selected = true;
                }
                else
                {
                    // Repaints the grid so the edited row shows the new values. The list is not
                    // sorted again.
                    dgridSmtpRelays.Refresh();    
                }
                SetDirtyState (false);
                mfDataSourceModified = true;                
            }
        }
        
        /// <summary>
        /// While dirty, Save and Cancel are on, and the grid and New are locked, so an edit must be
        /// saved or cancelled before another relay can be picked.
        /// </summary>
        private void SetDirtyState(bool fDirty)
        {
            if (mfFillControlInProgress)
                return;
            mfDirty = fDirty;
            cmdUpdate.Enabled = fDirty;
            cmdCancel.Enabled = fDirty;
            cmdAdd.Enabled    = !fDirty;
            dgridSmtpRelays.Enabled  = !fDirty;
        }
        
        private void SetDirtySate_call(object sender, EventArgs e)
        {
            SetDirtyState(true);
        }

        /// <summary>
        /// A new relay is discarded by blanking the form. An edit is undone by reloading the stored
        /// relay.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e)
        {
            SetDirtyState(false);
            if (moCurrSmtpRelay == null)
            {
                FillControls(null);
                dgridSmtpRelays.ClearSelection();
            }
            else    // restore display, it's an edit operation
            {
                // The selected row is cleared and then selected again so that SelectionChanged
                // fires and FillControls copies the stored values back. This assumes a row is
                // selected during an edit.
                DataGridViewRow oSelectedRow = dgridSmtpRelays.SelectedRows[0];
                dgridSmtpRelays.ClearSelection();
                oSelectedRow.Selected = true;
            }
        }
        

        //
        // Exit
        //
        private void frmSmtpRelays_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Covers closing with the window's close box and with the Close button. Cancel keeps
            // the form open. Yes saves only if validation passes, and otherwise keeps the form
            // open. No drops the edit.
            if (e.CloseReason == CloseReason.UserClosing	// user clicked 'x' to close
                || mfCloseClicked)		    // user clicked close button
            {
                if (mfDirty)
                {
                    DialogResult ret= MessageBox.Show(
                    Properties.Resources.SMTPRELAY_UpdateBeforeClose, 
                    this.Text, 
                    MessageBoxButtons.YesNoCancel, 
                    MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button3);
                            
                    switch (ret)
                    {
                        case DialogResult.Cancel:
                            e.Cancel = true;
                            break;
                        case DialogResult.Yes:   // update before exit
                            if (ValidateCurrProps())
                            {
                                cmdUpdate_Click(null, null);
                            }
                            else
                            {
                                e.Cancel = true;
                            }
                            break;
                    }
                    if (mfDataSourceModified)
                    {
                        moSmtpRelays.PList = new List<CSmtpRelay>(datagridSmtpRelaysDataSource);
                    }
                }
            }
            // Gives the caller a new List holding the grid's current relays, including additions
            // and without deleted ones.
            if (mfDataSourceModified)
            {
                moSmtpRelays.PList = new List<CSmtpRelay>(datagridSmtpRelaysDataSource);
            }
            // Replaces the OK set by the Close button, so the caller sees OK only after a Save or
            // Delete.
            this.DialogResult = (mfDataSourceModified ? DialogResult.OK : DialogResult.Cancel);
        }

        private void cmdClose_Click(object sender, EventArgs e)
        {
            // Only records the click. The form closes because of the button's DialogResult, set in
            // the designer.
            mfCloseClicked = true;
        }

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            // The prompt names moCurrSmtpRelay, while the removal uses the selected row's item.
            // Both refer to the same relay because Delete is enabled only after a row loads it.
            // The default button is No.
            DialogResult diagResult = MessageBox.Show(
                                 string.Format(Properties.Resources.SMTPRELAY_DeleteConfirm, moCurrSmtpRelay.P_Domain), 
                                 this.Text, 
                                 MessageBoxButtons.YesNo, 
                                 MessageBoxIcon.Question,
                                 MessageBoxDefaultButton.Button2);
             if (diagResult == DialogResult.Yes)
             {
                datagridSmtpRelaysDataSource.Remove((CSmtpRelay)dgridSmtpRelays.SelectedRows[0].DataBoundItem);
                dgridSmtpRelays.ClearSelection();
                // Blanking the controls also sets moCurrSmtpRelay to null, so Delete turns off on
                // the next enable.
                FillControls(null);
                mfDataSourceModified = true;
             }
        }

        /// <summary>
        /// The SSL control proposes a port, for example when its option changes. Writing it into
        /// the box runs txtPort_TextChanged, which marks the form dirty and feeds the port back
        /// into the control.
        /// </summary>
        private void uctlSSL_Change_Port(object sender, EventArgs e)
        {
            uctlSSL.EventArgsPortChange eArgs = (uctlSSL.EventArgsPortChange) e;
            txtPort.Text = eArgs.NewPort.ToString();
        }

        /// <summary>
        /// Also fires when code fills the form, but SetDirtyState ignores those changes. Empty or
        /// invalid text sends port 0 to the SSL control.
        /// </summary>
        private void txtPort_TextChanged(object sender, EventArgs e)
        {
            SetDirtyState(true);
            uctlSSL.PCurrentPort = CUtil.ZeroForInvalid(txtPort.Text);
        }

        /// <summary>
        /// Tests the values in the controls without saving them. If login is on and the password is
        /// empty, the click does nothing and shows no message, because that clause fails before
        /// ValidateAuthOptions runs.
        /// </summary>
        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(txtServer.Text)
            &&  (!chkLogin.Checked || !string.IsNullOrEmpty(uctlPassword.txtPassword.Text))
            &&   ValidateAuthOptions())
            {       
                frmTryConnection oFrm = new frmTryConnection(this);
                oFrm.MCheckStmpConnection (mstrEHLO, 
                                     txtServer.Text, 
                                     CUtil.ZeroForInvalid(txtPort.Text), 
                                     uctlSSL.PSelectedOption, 
                                     chkLogin.Checked, 
                                     txtUsername.Text, 
                                     uctlPassword.txtPassword.Text, 
                                     moOptions, 
                                     false, 
                                     string.Empty);
            }
        }
        
        private void groupbox_Paint (object sender, PaintEventArgs e)
        {
            // Draws the group box frame itself; senders that are not group boxes are ignored.
            GroupBox gb = sender as GroupBox;
            if (gb != null)
            CUtil.DrawGroupBox (this.BackColor, gb, e.Graphics, Color.Black, Color.Black);
        }
        
        /// <summary>
        /// Bundles the EHLO name, the relay server as the send-to host, the port and the SSL option
        /// for the credential-check dialog.
        /// </summary>
        private uctlOutgoing.CCurrentParms SetCurrentParms()
        {
            uctlOutgoing.CCurrentParms oCurrentParms 
                = new uctlOutgoing.CCurrentParms();
            oCurrentParms.P_strHelo      = mstrEHLO;
            oCurrentParms.P_strSendTo    = txtServer.Text;
            oCurrentParms.P_SmtpPort     = CUtil.ZeroForInvalid(txtPort.Text);
            oCurrentParms.P_SslOption    = uctlSSL.PSelectedOption;
            return oCurrentParms;
        }
        
        /// <summary>
        /// Opens, modally over this form, a check of which recipients have login credentials for
        /// the domain typed in txtDomain, using the current connection values. It runs from this
        /// button and from ticking the sender-credentials box.
        /// </summary>
        private void cmdCheckCredsAvail_Click(object sender, EventArgs e)
        {        
            CSmtpAddresses oSmtpAddresses = new CSmtpAddresses (moRecipients, (COutgoing)null, true);   // full copy
            frmCheckSmtpLogins oFrm = new frmCheckSmtpLogins (moOptions, oSmtpAddresses, txtDomain.Text, SetCurrentParms());
            oFrm.Icon = Icon;
            oFrm.M_DisplayConfig();
            oFrm.ShowDialog(this);              
        }
    }
}
