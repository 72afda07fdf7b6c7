/*
 * A WinForms control that edits the internal mail server settings held in a CInternalMailServer:
 * the server type, the target host and port, the SSL option, SMTP authentication and the directory
 * server. M_DisplayConfig copies the object's values into the controls and then clears the dirty
 * flag. Edit handlers set that flag and raise SettingsChanged. M_Commit writes the controls back
 * only when the flag is set and ValidateParms passes. Validation, commit and the connection test
 * all read the effective host and port through CurrentSendto and CurrentSendToPort. Choosing a
 * server type builds a temporary CInternalMailServer to learn whether that type uses Active
 * Directory, a Domino directory or neither, and shows the matching directory controls.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using GenUtilB;
using GenUtilC;
using TalneFen;

using C_SmtpClient = RenroLin.C_SmtpClient;

#endregion

namespace ConfigProg
{
public class uctlIntMailSrv : uctlConfig
{
   #region Private Members

   private IContainer components;
   private Label lbMailserverName;
   private TextBox txtSendIncomingTo;
   private ComboBox cmbServerType;
   private Label lbServerType;
   private GroupBox groupboxIntMailSrv;
   private GroupBox groupboxDirectory;
   private Button cmdDirecoryCheck;
   private Label lbDirectoryIp;
   private Label lbPassword;
   private uctlPassword uctlSmtpPwd;
   private Label lbUsername;
   private TextBox txtSmtpUser;
   private CheckBox chkSmtpAuth;
   private uctlSSL uctlSSL;
   private GroupBox groupboxConnectToPort;
   private Button cmdTryConnection;
   private CheckBox chkIsLocal;
   private TextBox txtSendIncomingToPortSpec;
   private RadioButton radioSendIncomingToPortSpec;
   private RadioButton radioSendIncomingToPortDefault;
   private TextBox txtDirectoryPort;
   private Label lbDirectoryPort;
   private TextBox txtDirectoryIp;

   /// <summary>
   /// Backing delegate for SettingsChanged, updated by the custom add/remove accessors and invoked
   /// by SetDirty.
   /// </summary>
   private EventHandler moSettingsChanged;

   private CInternalMailServer moInternalMailServer;
   private COutgoing moOutgoing;
   private CLicensePmg moLicensePmg;
   /// <summary>
   /// When true, the connection test button is disabled while the local checkbox is checked.
   /// </summary>
   private bool mfConfigFolderFromCommandLine;
   /// <summary>
   /// Set by edits since the last M_DisplayConfig; while false, M_Commit writes nothing back.
   /// </summary>
   private bool mfDirty;

   #endregion

   #region Construction and Termination

   protected override void Dispose(bool disposing)
   {
      if (disposing && (components != null))
         components.Dispose();
      base.Dispose(disposing);
   }

   /// <summary>
   /// Layout and texts come from the resource file; the event wiring here decides which edits mark
   /// the page dirty, and several fields share Setdirty_call.
   /// </summary>
   private void InitializeComponent()
   {
      ComponentResourceManager resources =
         new ComponentResourceManager(typeof(uctlIntMailSrv));
      lbMailserverName = new Label();
      txtSendIncomingTo = new TextBox();
      cmbServerType = new ComboBox();
      lbServerType = new Label();
      groupboxIntMailSrv = new GroupBox();
      groupboxDirectory = new GroupBox();
      txtDirectoryPort = new TextBox();
      lbDirectoryPort = new Label();
      txtDirectoryIp = new TextBox();
      cmdDirecoryCheck = new Button();
      lbDirectoryIp = new Label();
      lbPassword = new Label();
      uctlSmtpPwd = new uctlPassword();
      lbUsername = new Label();
      txtSmtpUser = new TextBox();
      chkSmtpAuth = new CheckBox();
      uctlSSL = new uctlSSL();
      groupboxConnectToPort = new GroupBox();
      txtSendIncomingToPortSpec = new TextBox();
      radioSendIncomingToPortSpec = new RadioButton();
      radioSendIncomingToPortDefault = new RadioButton();
      cmdTryConnection = new Button();
      chkIsLocal = new CheckBox();
      groupboxIntMailSrv.SuspendLayout();
      groupboxDirectory.SuspendLayout();
      groupboxConnectToPort.SuspendLayout();
      SuspendLayout();
      lbMailserverName.BackColor = System.Drawing.Color.Transparent;
      resources.ApplyResources(lbMailserverName, "lbMailserverName");
      lbMailserverName.Name = "lbMailserverName";
      resources.ApplyResources(txtSendIncomingTo, "txtSendIncomingTo");
      txtSendIncomingTo.BorderStyle = BorderStyle.FixedSingle;
      txtSendIncomingTo.Name = "txtSendIncomingTo";
      txtSendIncomingTo.TextChanged += new EventHandler(txtSendIncomingTo_TextChanged);
      resources.ApplyResources(cmbServerType, "cmbServerType");
      cmbServerType.DropDownStyle = ComboBoxStyle.DropDownList;
      cmbServerType.FormattingEnabled = true;
      cmbServerType.Name = "cmbServerType";
      cmbServerType.SelectedIndexChanged +=
         new EventHandler(cmbServerType_SelectedIndexChanged);
      resources.ApplyResources(lbServerType, "lbServerType");
      lbServerType.BackColor = System.Drawing.Color.Transparent;
      lbServerType.Name = "lbServerType";
      resources.ApplyResources(groupboxIntMailSrv, "groupboxIntMailSrv");
      groupboxIntMailSrv.BackColor = System.Drawing.Color.Transparent;
      groupboxIntMailSrv.Controls.Add(groupboxDirectory);
      groupboxIntMailSrv.Controls.Add(lbPassword);
      groupboxIntMailSrv.Controls.Add(uctlSmtpPwd);
      groupboxIntMailSrv.Controls.Add(lbUsername);
      groupboxIntMailSrv.Controls.Add(txtSmtpUser);
      groupboxIntMailSrv.Controls.Add(chkSmtpAuth);
      groupboxIntMailSrv.Controls.Add(uctlSSL);
      groupboxIntMailSrv.Controls.Add(groupboxConnectToPort);
      groupboxIntMailSrv.Controls.Add(cmdTryConnection);
      groupboxIntMailSrv.Controls.Add(chkIsLocal);
      groupboxIntMailSrv.Controls.Add(txtSendIncomingTo);
      groupboxIntMailSrv.Controls.Add(lbMailserverName);
      groupboxIntMailSrv.Name = "groupboxIntMailSrv";
      groupboxIntMailSrv.TabStop = false;
      groupboxIntMailSrv.Paint += new PaintEventHandler(groupbox_Paint);
      resources.ApplyResources(groupboxDirectory, "groupboxDirectory");
      groupboxDirectory.Controls.Add(txtDirectoryPort);
      groupboxDirectory.Controls.Add(lbDirectoryPort);
      groupboxDirectory.Controls.Add(txtDirectoryIp);
      groupboxDirectory.Controls.Add(cmdDirecoryCheck);
      groupboxDirectory.Controls.Add(lbDirectoryIp);
      groupboxDirectory.FlatStyle = FlatStyle.Flat;
      groupboxDirectory.Name = "groupboxDirectory";
      groupboxDirectory.TabStop = false;
      groupboxDirectory.Paint += new PaintEventHandler(groupbox_Paint);
      resources.ApplyResources(txtDirectoryPort, "txtDirectoryPort");
      txtDirectoryPort.BorderStyle = BorderStyle.FixedSingle;
      txtDirectoryPort.Name = "txtDirectoryPort";
      txtDirectoryPort.TextChanged += new EventHandler(Setdirty_call);
      resources.ApplyResources(lbDirectoryPort, "lbDirectoryPort");
      lbDirectoryPort.Name = "lbDirectoryPort";
      resources.ApplyResources(txtDirectoryIp, "txtDirectoryIp");
      txtDirectoryIp.BorderStyle = BorderStyle.FixedSingle;
      txtDirectoryIp.Name = "txtDirectoryIp";
      txtDirectoryIp.TextChanged += new EventHandler(Setdirty_call);
      resources.ApplyResources(cmdDirecoryCheck, "cmdDirecoryCheck");
      cmdDirecoryCheck.BackColor = System.Drawing.Color.Transparent;
      cmdDirecoryCheck.Name = "cmdDirecoryCheck";
      cmdDirecoryCheck.UseVisualStyleBackColor = false;
      cmdDirecoryCheck.Click += new EventHandler(cmdDirecoryCheck_Click);
      resources.ApplyResources(lbDirectoryIp, "lbDirectoryIp");
      lbDirectoryIp.BackColor = System.Drawing.Color.Transparent;
      lbDirectoryIp.Name = "lbDirectoryIp";
      resources.ApplyResources(lbPassword, "lbPassword");
      lbPassword.BackColor = System.Drawing.Color.Transparent;
      lbPassword.Name = "lbPassword";
      resources.ApplyResources(uctlSmtpPwd, "uctlSmtpPwd");
      uctlSmtpPwd.BackColor = System.Drawing.Color.White;
      uctlSmtpPwd.Name = "uctlSmtpPwd";
      uctlSmtpPwd.Text_Changed += new EventHandler(Setdirty_call);
      resources.ApplyResources(lbUsername, "lbUsername");
      lbUsername.BackColor = System.Drawing.Color.Transparent;
      lbUsername.Name = "lbUsername";
      resources.ApplyResources(txtSmtpUser, "txtSmtpUser");
      txtSmtpUser.BorderStyle = BorderStyle.FixedSingle;
      txtSmtpUser.Name = "txtSmtpUser";
      txtSmtpUser.TextChanged += new EventHandler(Setdirty_call);
      resources.ApplyResources(chkSmtpAuth, "chkSmtpAuth");
      chkSmtpAuth.Name = "chkSmtpAuth";
      chkSmtpAuth.UseVisualStyleBackColor = true;
      chkSmtpAuth.CheckedChanged += new EventHandler(chkSmtpAuth_CheckedChanged);
      resources.ApplyResources(uctlSSL, "uctlSSL");
      uctlSSL.BackColor = System.Drawing.Color.White;
      uctlSSL.Name = "uctlSSL";
      uctlSSL.PCurrentPort = 0;
      uctlSSL.PfNotSelected = false;
      uctlSSL.PProtocol = CConfig.EnumProtocol.peSender;
      uctlSSL.PSelectedOption = C_SmtpClient.SSLOption.peSslNoUse;
      uctlSSL.SettingsChanged += new EventHandler(uctlSSL_SettingsChanged);
      uctlSSL.Change_Port += new EventHandler(uctlSSL_Change_Port);
      groupboxConnectToPort.Controls.Add(txtSendIncomingToPortSpec);
      groupboxConnectToPort.Controls.Add(radioSendIncomingToPortSpec);
      groupboxConnectToPort.Controls.Add(radioSendIncomingToPortDefault);
      groupboxConnectToPort.FlatStyle = FlatStyle.Flat;
      resources.ApplyResources(groupboxConnectToPort, "groupboxConnectToPort");
      groupboxConnectToPort.Name = "groupboxConnectToPort";
      groupboxConnectToPort.TabStop = false;
      groupboxConnectToPort.Paint += new PaintEventHandler(groupbox_Paint);
      txtSendIncomingToPortSpec.BorderStyle = BorderStyle.FixedSingle;
      resources.ApplyResources(txtSendIncomingToPortSpec, "txtSendIncomingToPortSpec");
      txtSendIncomingToPortSpec.Name = "txtSendIncomingToPortSpec";
      txtSendIncomingToPortSpec.TextChanged +=
         new EventHandler(txtSendIncomingToPortSpec_TextChanged);
      resources.ApplyResources(radioSendIncomingToPortSpec, "radioSendIncomingToPortSpec");
      radioSendIncomingToPortSpec.Name = "radioSendIncomingToPortSpec";
      radioSendIncomingToPortSpec.TabStop = true;
      radioSendIncomingToPortSpec.UseVisualStyleBackColor = true;
      radioSendIncomingToPortSpec.CheckedChanged +=
         new EventHandler(radioSendIncomingToPortSpec_CheckedChanged);
      resources.ApplyResources(radioSendIncomingToPortDefault, "radioSendIncomingToPortDefault");
      radioSendIncomingToPortDefault.Name = "radioSendIncomingToPortDefault";
      radioSendIncomingToPortDefault.TabStop = true;
      radioSendIncomingToPortDefault.UseVisualStyleBackColor = true;
      radioSendIncomingToPortDefault.CheckedChanged +=
         new EventHandler(Setdirty_call);
      resources.ApplyResources(cmdTryConnection, "cmdTryConnection");
      cmdTryConnection.BackColor = System.Drawing.Color.Transparent;
      cmdTryConnection.Name = "cmdTryConnection";
      cmdTryConnection.UseVisualStyleBackColor = false;
      cmdTryConnection.Click += new EventHandler(cmdTryConnection_Click);
      resources.ApplyResources(chkIsLocal, "chkIsLocal");
      chkIsLocal.BackColor = System.Drawing.Color.Transparent;
      chkIsLocal.Name = "chkIsLocal";
      chkIsLocal.UseVisualStyleBackColor = false;
      chkIsLocal.CheckedChanged += new EventHandler(chkIsLocal_CheckedChanged);
      resources.ApplyResources(this, "$this");
      AutoScaleMode = AutoScaleMode.Font;
      BackColor = System.Drawing.Color.White;
      Controls.Add(groupboxIntMailSrv);
      Controls.Add(lbServerType);
      Controls.Add(cmbServerType);
      MinimumSize = new System.Drawing.Size(568, 400);
      Name = "uctlIntMailSrv";
      groupboxIntMailSrv.ResumeLayout(false);
      groupboxIntMailSrv.PerformLayout();
      groupboxDirectory.ResumeLayout(false);
      groupboxDirectory.PerformLayout();
      groupboxConnectToPort.ResumeLayout(false);
      groupboxConnectToPort.PerformLayout();
      ResumeLayout(false);
      PerformLayout();
   }

   #endregion

   #region Public Interface

   /// <summary>
   /// InitializeComponent must run first because the following lines read control handles and
   /// texts. Each Tag keeps the original resource text as a template: the default-port radio's text
   /// is later formatted with the default port, the directory group's text with the directory kind,
   /// and the IP label's text is restored from it after the Active Directory text has replaced it.
   /// Reading Handle forces the text boxes' window handles to be created before the number
   /// restriction is applied.
   /// </summary>
   public uctlIntMailSrv(
      CInternalMailServer oInternalMailServer, CPmgConfig oPmgConfig)
   {
      InitializeComponent();
      moInternalMailServer = oInternalMailServer;
      moOutgoing = oPmgConfig.POutgoing;
      moLicensePmg = oPmgConfig.PLicensePmg;
      mfConfigFolderFromCommandLine = oPmgConfig.PConfig
                                                .PConfigFolderFromCommandLine;

      CUtil.TextboxRestrictToNumbers(txtSendIncomingToPortSpec.Handle);
      CUtil.TextboxRestrictToNumbers(txtDirectoryPort.Handle);
      radioSendIncomingToPortDefault.Tag = radioSendIncomingToPortDefault.Text;
      groupboxDirectory.Tag = groupboxDirectory.Text;
      lbDirectoryIp.Tag = lbDirectoryIp.Text;
      lbUsername.Text = Properties.Resources.GEN_Username;
      lbPassword.Text = Properties.Resources.GEN_Password;
      cmdTryConnection.Text = Properties.Resources.GEN_TryConnection;
   }

   /// <summary>
   /// Setting the combo selection, the checkboxes and the text boxes fires their change handlers,
   /// which mark the page dirty, so SetDirty(false) must stay after all assignments. The directory
   /// IP is assigned after chkIsLocal and txtSendIncomingTo because their handlers overwrite
   /// txtDirectoryIp.
   /// </summary>
   public override void M_DisplayConfig()
   {
      SetHelptopicID(
         groupboxIntMailSrv, HelptopicIDforMailSrv(moInternalMailServer.P_ServerType));
      cmbServerType.DataSource = CInternalMailServer.CMailServerType.PList(false);
      cmbServerType.DisplayMember = "PName";
      // Clearing the selection first means a stored type that matches no list entry leaves nothing
      // selected, and ValidateParms will then ask for a type.
      cmbServerType.SelectedItem = null;
      foreach (CInternalMailServer.CMailServerType oMailServerType in
         (List<CInternalMailServer.CMailServerType>)cmbServerType.DataSource)
      {
         if (oMailServerType.PType == moInternalMailServer.P_ServerType)
         {
            cmbServerType.SelectedItem = oMailServerType;
            break;
         }
      }

      txtSendIncomingTo.Text = moInternalMailServer.P_strSendIncomingTo;
      chkIsLocal.Checked = moInternalMailServer.P_IsLocal;
      if (!moInternalMailServer.P_IsNotConfigured)
         chkIsLocal.Checked = moInternalMailServer.P_IsLocal;
      // A stored port of 0 means "use the default port for the SSL option". For example, 0 checks
      // the default radio and leaves the specific box untouched, while 2525 checks the specific
      // radio and shows "2525".
      radioSendIncomingToPortDefault.Checked =
         moInternalMailServer.P_intSendIncomingToPortForConfig == 0;
      radioSendIncomingToPortSpec.Checked = !radioSendIncomingToPortDefault.Checked;
      if (radioSendIncomingToPortSpec.Checked)
         txtSendIncomingToPortSpec.Text =
            moInternalMailServer.P_intSendIncomingToPortForConfig.ToString();
      // Without the SSL license, the option is forced to no SSL and the SSL control is locked.
      if (moLicensePmg.P_AllowSSL)
         uctlSSL.PSelectedOption = moInternalMailServer.P_enumUseSSL;
      else
      {
         uctlSSL.PSelectedOption = C_SmtpClient.SSLOption.peSslNoUse;
         uctlSSL.Enabled = false;
      }
      uctlSSL.PCurrentPort = CurrentSendToPort();
      // The Tag template is filled with the default port that belongs to the selected SSL option.
      radioSendIncomingToPortDefault.Text =
         string.Format((string)radioSendIncomingToPortDefault.Tag,
                       uctlSSL.PDefaultPortForSelectedOption);
      chkSmtpAuth.Checked = CConfig.SmtpAuthToBool(moInternalMailServer.P_enumSmtpAuth);
      txtSmtpUser.Text = moInternalMailServer.P_strSmtpLogin;
      uctlSmtpPwd.txtPassword.Text = moInternalMailServer.P_strSmtpPwd;
      txtDirectoryIp.Text = moInternalMailServer.P_strLdapSrvIpAddr;
      txtDirectoryPort.Text = moInternalMailServer.P_intLdapSrvPort.ToString();
      SetDirty(false);
      MCheckAndNotifyIpPortParms(FindForm(), moInternalMailServer, moOutgoing);
   }

   /// <summary>
   /// Returns false with fStayInForm false when nothing changed. When validation fails, fStayInForm
   /// tells whether the user chose to return to the form. On success, the controls' values replace
   /// the object's values.
   /// </summary>
   public override bool M_Commit(out bool fStayInForm)
   {
      fStayInForm = false;
      if (!mfDirty)
         return false;
      if (!ValidateParms(out fStayInForm))
         return false;

      moInternalMailServer.P_ServerType = pSelectedMailserverType.PType;
      moInternalMailServer.P_IsLocal = chkIsLocal.Checked;
      moInternalMailServer.P_strSendIncomingTo = CurrentSendto();
      moInternalMailServer.P_enumUseSSL = uctlSSL.PSelectedOption;
      // Keeping the default radio as 0 lets the port follow whatever SSL option is chosen on later
      // loads; otherwise the effective port is stored.
      moInternalMailServer.P_intSendIncomingToPortForConfig =
         radioSendIncomingToPortDefault.Checked
            ? 0
            : CurrentSendToPort();
      moInternalMailServer.P_enumSmtpAuth =
         CConfig.BoolToSmtpAuth(chkSmtpAuth.Checked, null);
      moInternalMailServer.P_strSmtpLogin = txtSmtpUser.Text;
      moInternalMailServer.P_strSmtpPwd = uctlSmtpPwd.txtPassword.Text;
      moInternalMailServer.P_strLdapSrvIpAddr = txtDirectoryIp.Text;
      moInternalMailServer.P_intLdapSrvPort = CurrentLdapPort();
      MCheckAndNotifyIpPortParms(FindForm(), moInternalMailServer, moOutgoing);
      return true;
   }

   /// <summary>
   /// Each accessor combines or removes the handler against a snapshot of the field. It swaps in
   /// the result only if the field still holds that snapshot, and otherwise retries with the newly
   /// read value, so concurrent subscribers are not lost. Because of `new`, code that subscribes
   /// through a uctlConfig reference reaches the base event and not this one.
   /// </summary>
   public new event EventHandler SettingsChanged
   {
      add
      {
         EventHandler oPrevHandler;
         EventHandler oCurrHandler = moSettingsChanged;
         do
         {
            oPrevHandler = oCurrHandler;
            EventHandler oNewHandler = (EventHandler)Delegate.Combine(oPrevHandler, value);
            oCurrHandler = System.Threading.Interlocked.CompareExchange(
               ref moSettingsChanged, oNewHandler, oPrevHandler);
         } while (oCurrHandler != oPrevHandler);
      }
      remove
      {
         EventHandler oPrevHandler;
         EventHandler oCurrHandler = moSettingsChanged;
         do
         {
            oPrevHandler = oCurrHandler;
            EventHandler oNewHandler = (EventHandler)Delegate.Remove(oPrevHandler, value);
            oCurrHandler = System.Threading.Interlocked.CompareExchange(
               ref moSettingsChanged, oNewHandler, oPrevHandler);
         } while (oCurrHandler != oPrevHandler);
      }
   }

   #endregion

   #region Methods

   /// <summary>
   /// The checks run in this order: server type, host, port, SMTP login, then the directory host
   /// and port, which are required only when the selected type uses a Domino directory. An
   /// OK/Cancel failure sets fStayInForm to true on OK and false on Cancel. A failed login check
   /// always sets it to true, because its message has only an OK button.
   /// </summary>
   private bool ValidateParms(out bool fStayInForm)
   {
      fStayInForm = false;
      if (pSelectedMailserverType == null)
      {
         fStayInForm = DiagResultCancel(
            Properties.Resources.YMS_SelectServerType, cmbServerType);
         return false;
      }
      if (string.IsNullOrEmpty(CurrentSendto()))
      {
         fStayInForm = DiagResultCancel(
            Properties.Resources.YMS_NeedServerName, txtSendIncomingTo);
         return false;
      }
      // Any non-positive port is rejected, including 0 when neither port radio is checked.
      if (CurrentSendToPort() <= 0)
      {
         fStayInForm = DiagResultCancel(
            Properties.Resources.YMS_NeedServerPort, txtSendIncomingToPortSpec);
         return false;
      }
      bool fSuccess = CheckSmtpAuth();
      if (!fSuccess)
      {
         fStayInForm = true;
         return false;
      }

      // The temporary object exists only to learn which directory kind the selected type uses.
      CInternalMailServer oInternalMailServer =
         new CInternalMailServer { P_ServerType = pSelectedMailserverType.PType };
      if (oInternalMailServer.PLdap is CLdapDomino)
      {
         if (string.IsNullOrEmpty(txtDirectoryIp.Text))
         {
            fStayInForm = DiagResultCancel(
               Properties.Resources.YMS_InvalidLdapName, txtDirectoryIp);
            return false;
         }
         if (CurrentLdapPort() <= 0)
         {
            fStayInForm = DiagResultCancel(
               Properties.Resources.YMS_InvalidLdapPort, txtDirectoryPort);
            return false;
         }
      }
      return true;
   }

   /// <summary>
   /// Returns true when the user presses OK, and in that case moves focus to ctrl if one is given;
   /// Cancel returns false. cmdTryConnection_Click ignores this result.
   /// </summary>
   private bool DiagResultCancel(string strDialogText, Control ctrl)
   {
      DialogResult oResult =
         MessageBox.Show(FindForm(), strDialogText, Properties.Resources.YMS_DialogTitle,
                         MessageBoxButtons.OKCancel, MessageBoxIcon.Warning,
                         MessageBoxDefaultButton.Button1);

      if (oResult == DialogResult.OK)
      {
         if (ctrl != null)
            ctrl.Focus();
         return true;
      }
      return false;
   }

   /// <summary>
   /// The event fires only when the page turns dirty and never when the flag is cleared, and it is
   /// raised with a null sender.
   /// </summary>
   private void SetDirty(bool fDirty)
   {
      mfDirty = fDirty;
      if (fDirty)
      {
         //Fire event.
         if (moSettingsChanged != null)
            moSettingsChanged(null, new EventArgs());
      }
   }

   private void Setdirty_call(object sender, EventArgs e)
   {
      SetDirty(true);
   }

   /// <summary>
   /// Null while the combo has no selection; otherwise the bound list item.
   /// </summary>
   private CInternalMailServer.CMailServerType pSelectedMailserverType
   {
      get
      {
         return cmbServerType.SelectedItem == null
                   ? null
                   : (CInternalMailServer.CMailServerType)cmbServerType.SelectedItem;
      }
   }

   /// <summary>
   /// Maps server types to help topic IDs in groups; any type not listed falls back to the default
   /// ID.
   /// </summary>
   private int HelptopicIDforMailSrv(CInternalMailServer.SmtpServerType servType)
   {
      switch (servType)
      {
         case CInternalMailServer.SmtpServerType.ex2010withProxy:
         case CInternalMailServer.SmtpServerType.ex2013orLater:
            return 725;

         case CInternalMailServer.SmtpServerType.imailServer:
            return 733;

         case CInternalMailServer.SmtpServerType.Lotus:
         case CInternalMailServer.SmtpServerType.notes5:
         case CInternalMailServer.SmtpServerType.notes6:
            return 800;

         default:
            return 610;
      }
   }

   /// <summary>
   /// Only when authentication is checked, both login and password must be non-empty. On failure
   /// the method shows its own warning and returns false; with authentication off it always passes.
   /// </summary>
   private bool CheckSmtpAuth()
   {
      if (chkSmtpAuth.Checked)
      {
         if (string.IsNullOrEmpty(txtSmtpUser.Text) ||
             string.IsNullOrEmpty(uctlSmtpPwd.txtPassword.Text))
         {
            MessageBox.Show(this, Properties.Resources.YMS_InvalidLoginPwd,
                            Properties.Resources.YMS_DialogTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
            return false;
         }
      }
      return true;
   }

   /// <summary>
   /// The directory check button is first disabled and re-enabled only for a Domino type or for an
   /// Active Directory type on a machine that reports an AD domain. For Active Directory, the IP
   /// and port fields are hidden and the label shows the domain instead. Types without a directory
   /// hide the whole group. This handler always marks the page dirty, including during
   /// M_DisplayConfig.
   /// </summary>
   private void cmbServerType_SelectedIndexChanged(object sender, EventArgs e)
   {
      groupboxIntMailSrv.Text =
         pSelectedMailserverType == null ? null : pSelectedMailserverType.PName;
      cmdDirecoryCheck.Enabled = false;
      if (pSelectedMailserverType != null)
      {
         CInternalMailServer oInternalMailServer = new CInternalMailServer();
         oInternalMailServer.P_ServerType = pSelectedMailserverType.PType;
         SetHelptopicID(
            groupboxIntMailSrv, HelptopicIDforMailSrv(oInternalMailServer.P_ServerType));
         if (oInternalMailServer.PLdap is CLdapAdsi)
         {
            groupboxDirectory.Text =
               string.Format((string)groupboxDirectory.Tag, "Active Directory");
            groupboxDirectory.Visible = true;
            string strAdDomain = CLdapAdsi.GetCurrentAdDomain();
            if (string.IsNullOrEmpty(strAdDomain))
               strAdDomain = "<not in Active Directory domain>";
            else
               cmdDirecoryCheck.Enabled = true;
            lbDirectoryIp.Text =
               string.Format(Properties.Resources.YMS_ADDomainName, strAdDomain);
            txtDirectoryIp.Visible = false;
            lbDirectoryPort.Visible = false;
            txtDirectoryPort.Visible = false;
         }
         else if (oInternalMailServer.PLdap is CLdapDomino)
         {
            groupboxDirectory.Text =
               string.Format((string)groupboxDirectory.Tag, "Domino Directory");
            groupboxDirectory.Visible = true;
            lbDirectoryIp.Text = (string)lbDirectoryIp.Tag;
            txtDirectoryIp.Visible = true;
            lbDirectoryPort.Visible = true;
            txtDirectoryPort.Visible = true;
            cmdDirecoryCheck.Enabled = true;
         }
         else
            groupboxDirectory.Visible = false;
      }
      SetDirty(true);
   }

   private void chkIsLocal_CheckedChanged(object sender, EventArgs e)
   {
      // With no selection, notes6 is used as the type, which takes the default branch.
      CInternalMailServer.SmtpServerType enumServerType =
         pSelectedMailserverType == null
            ? CInternalMailServer.SmtpServerType.notes6
            : pSelectedMailserverType.PType;

      switch (enumServerType)
      {
         case CInternalMailServer.SmtpServerType.imailServer:
            // iMail Server can be set as remote or loopback
            txtSendIncomingTo.Enabled = true;
            break;
         default:
            // For every type except iMail, checking "local" locks the host box, because
            // CurrentSendto then uses the loopback address.
            txtSendIncomingTo.Enabled = !chkIsLocal.Checked;
            break;
      }
      // The directory IP follows the effective host: loopback when local, otherwise the host text.
      txtDirectoryIp.Text = chkIsLocal.Checked ? "127.0.0.1" : txtSendIncomingTo.Text;
      SetDirty(true);
      // The test button stays enabled unless the config folder came from the command line and the
      // server is local.
      cmdTryConnection.Enabled = !mfConfigFolderFromCommandLine || !chkIsLocal.Checked;
   }

   private void radioSendIncomingToPortSpec_CheckedChanged(object sender, EventArgs e)
   {
      txtSendIncomingToPortSpec.Enabled = radioSendIncomingToPortSpec.Checked;
      SetDirty(true);
   }

   /// <summary>
   /// Writing the SSL control's proposed port into the specific box fires that box's TextChanged,
   /// which marks the page dirty and passes the port back to the SSL control. The cast throws if
   /// the control sends any other EventArgs type.
   /// </summary>
   private void uctlSSL_Change_Port(object sender, EventArgs e)
   {
      uctlSSL.EventArgsPortChange oEventArgs = (uctlSSL.EventArgsPortChange)e;
      txtSendIncomingToPortSpec.Text = oEventArgs.NewPort.ToString();
   }

   /// <summary>
   /// Keeps the default radio's label in step with the SSL option and marks the page dirty.
   /// </summary>
   private void uctlSSL_SettingsChanged(object sender, EventArgs e)
   {
      radioSendIncomingToPortDefault.Text =
         string.Format((string)radioSendIncomingToPortDefault.Tag,
                       uctlSSL.PDefaultPortForSelectedOption);
      SetDirty(true);
   }

   /// <summary>
   /// The login and password fields are usable only while authentication is checked.
   /// </summary>
   private void chkSmtpAuth_CheckedChanged(object sender, EventArgs e)
   {
      lbUsername.Enabled = chkSmtpAuth.Checked;
      txtSmtpUser.Enabled = chkSmtpAuth.Checked;
      lbPassword.Enabled = chkSmtpAuth.Checked;
      uctlSmtpPwd.Enabled = chkSmtpAuth.Checked;
      SetDirty(true);
   }

   #region Mailserver and Port number Methods

   /// <summary>
   /// A checked "local" box overrides whatever is typed in the host box.
   /// </summary>
   private string CurrentSendto()
   {
      return chkIsLocal.Checked ? "127.0.0.1" : txtSendIncomingTo.Text;
   }

   /// <summary>
   /// The default radio gives the SSL option's default port, the specific radio gives the value
   /// parsed from its box, and with neither radio checked the result is 0, which validation
   /// rejects.
   /// </summary>
   private int CurrentSendToPort()
   {
      return radioSendIncomingToPortDefault.Checked
                ? uctlSSL.PDefaultPortForSelectedOption
                : (radioSendIncomingToPortSpec.Checked
                      ? CUtil.ZeroForInvalid(txtSendIncomingToPortSpec.Text)
                      : 0);
   }

   private int CurrentLdapPort()
   {
      return CUtil.ZeroForInvalid(txtDirectoryPort.Text);
   }

   #endregion

   #region Handle Connection

   /// <summary>
   /// Runs the same host, port and login checks as ValidateParms, leaving out the type and
   /// directory checks. The test uses the current, possibly unsaved control values, and its options
   /// allow all SSL cipher suites and versions.
   /// </summary>
   private void cmdTryConnection_Click(object sender, EventArgs e)
   {
      if (string.IsNullOrEmpty(CurrentSendto()))
      {
         DiagResultCancel(
            Properties.Resources.YMS_NeedServerName, txtSendIncomingTo);
         return;
      }
      if (CurrentSendToPort() <= 0)
      {
         DiagResultCancel(
            Properties.Resources.YMS_NeedServerPort, txtSendIncomingToPortSpec);
         return;
      }
      if (!CheckSmtpAuth())
         return;

      Utility.frmTryConnection frm = new Utility.frmTryConnection(FindForm());
      COptions oOptions = new COptions();
      oOptions.PAllowAllSslCipherSuites = true;
      oOptions.PAllowAllSslVersions = true;
      frm.MCheckStmpConnection(
         string.Empty, CurrentSendto(), CurrentSendToPort(), uctlSSL.PSelectedOption,
         chkSmtpAuth.Checked, txtSmtpUser.Text, uctlSmtpPwd.txtPassword.Text, oOptions,
         false, string.Empty);
   }

   /// <summary>
   /// Only non-zero ports are passed to the SSL control, so clearing the box leaves its current
   /// port unchanged.
   /// </summary>
   private void txtSendIncomingToPortSpec_TextChanged(object sender, EventArgs e)
   {
      if (CurrentSendToPort() != 0)
         uctlSSL.PCurrentPort = CurrentSendToPort();
      SetDirty(true);
   }

   #endregion

   #region Directory and Port number Check

   /// <summary>
   /// A temporary object built from the stored config and the currently selected type runs the
   /// search. Active Directory searches with an empty argument. Domino uses the IP and port boxes
   /// and returns silently if either is missing. Error lines are appended after a newline, and the
   /// Active Directory text is trimmed. Icons: addresses and no errors give Information, addresses
   /// with errors give Warning, no addresses and no errors give Warning, and no addresses with
   /// errors give Error.
   /// </summary>
   private void cmdDirecoryCheck_Click(object sender, EventArgs e)
   {
      if (pSelectedMailserverType != null)
      {
         CInternalMailServer oInternalMailServer =
            new CInternalMailServer(moInternalMailServer.PConfig);
         oInternalMailServer.P_ServerType = pSelectedMailserverType.PType;

         // get the mailnames
         int intAdded = 0;
         string strMsg = string.Empty;
         if (oInternalMailServer.PLdap is CLdapAdsi)
         {
            CLdapAdsi oLdap = (CLdapAdsi)oInternalMailServer.PLdap;
            using (new CHourGlass(true))
            {
               oLdap.M_ConnectAndSearch(string.Empty);
            }
            strMsg = oLdap.PErrMessage == null
                        ? string.Empty
                        : Environment.NewLine
                          + string.Join(Environment.NewLine, oLdap.PErrMessage.ToArray())
                                   .Trim();
            intAdded = oLdap.PSmtpAddresses == null ? 0 : oLdap.PSmtpAddresses.Count;
         }
         else if (oInternalMailServer.PLdap is CLdapDomino)
         {
            if (string.IsNullOrEmpty(txtDirectoryIp.Text) ||
                CurrentLdapPort() == 0)
               return;
            CLdapDomino oLdap = (CLdapDomino)oInternalMailServer.PLdap;
            using (new CHourGlass(true))
            {
               oLdap.M_ConnectAndSearch(txtDirectoryIp.Text, CurrentLdapPort(),
                                        string.Empty);
            }
            strMsg = oLdap.PErrMessage == null
                        ? string.Empty
                        : Environment.NewLine
                          + string.Join(Environment.NewLine, oLdap.PErrMessage.ToArray());
            intAdded = oLdap.PSmtpAddresses == null ? 0 : oLdap.PSmtpAddresses.Count;
         }

         MessageBoxIcon icon = intAdded > 0
                                  ? string.IsNullOrEmpty(strMsg)
                                       ? MessageBoxIcon.Information
                                       : MessageBoxIcon.Warning
                                  : string.IsNullOrEmpty(strMsg)
                                       ? MessageBoxIcon.Warning
                                       : MessageBoxIcon.Error;
         MessageBox.Show(FindForm(),
                         string.Format(
                            Properties.Resources.YMS_SmtpAddressesRetrieved,
                            intAdded) + strMsg, Properties.Resources.YMS_DialogTitle,
                         MessageBoxButtons.OK, icon);
      }
   }

   #endregion

   /// <summary>
   /// Typing a host overwrites any directory IP entered by hand, because the directory IP mirrors
   /// the host text.
   /// </summary>
   private void txtSendIncomingTo_TextChanged(object sender, EventArgs e)
   {
      txtDirectoryIp.Text = txtSendIncomingTo.Text;
      SetDirty(true);
   }

   /// <summary>
   /// Shared by all three group boxes: each one is redrawn with this control's back color and black
   /// for both colors passed to the drawing helper.
   /// </summary>
   private void groupbox_Paint(object sender, PaintEventArgs e)
   {
      GroupBox oGroupbox = (GroupBox)sender;
      CUtil.DrawGroupBox(
         BackColor, oGroupbox, e.Graphics, System.Drawing.Color.Black,
         System.Drawing.Color.Black);
   }

   #endregion
}
}
