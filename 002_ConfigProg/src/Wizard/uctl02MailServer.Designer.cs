namespace ConfigProg.Wizard
{
	partial class uctl02MailServer
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl02MailServer));
			this.lbStep = new System.Windows.Forms.Label();
			this.lbServerType = new System.Windows.Forms.Label();
			this.cmbServerType = new System.Windows.Forms.ComboBox();
			this.groupboxOnSameMachine = new System.Windows.Forms.GroupBox();
			this.radioNotLocal = new System.Windows.Forms.RadioButton();
			this.radioIsLocal = new System.Windows.Forms.RadioButton();
			this.lbHostName = new System.Windows.Forms.Label();
			this.txtSendIncomingTo = new System.Windows.Forms.TextBox();
			this.lbPassword = new System.Windows.Forms.Label();
			this.uctlSmtpPwd = new ConfigProg.uctlPassword();
			this.lbUsername = new System.Windows.Forms.Label();
			this.txtSmtpUser = new System.Windows.Forms.TextBox();
			this.chkSmtpAuth = new System.Windows.Forms.CheckBox();
			this.uctlSSL = new ConfigProg.uctlSSL();
			this.cmdTryConnection = new System.Windows.Forms.Button();
			this.groupboxConnectToPort = new System.Windows.Forms.GroupBox();
			this.txtSendIncomingToPortSpec = new System.Windows.Forms.TextBox();
			this.radioSendIncomingToPortSpec = new System.Windows.Forms.RadioButton();
			this.radioSendIncomingToPortDefault = new System.Windows.Forms.RadioButton();
			this.chkMoreParms = new System.Windows.Forms.CheckBox();
			this.panelMoreParms = new System.Windows.Forms.Panel();
			this.groupboxOnSameMachine.SuspendLayout();
			this.groupboxConnectToPort.SuspendLayout();
			this.panelMoreParms.SuspendLayout();
			this.SuspendLayout();
			// 
			// lbStep
			// 
			resources.ApplyResources(this.lbStep, "lbStep");
			this.lbStep.Name = "lbStep";
			// 
			// lbServerType
			// 
			this.lbServerType.BackColor = System.Drawing.Color.Transparent;
			resources.ApplyResources(this.lbServerType, "lbServerType");
			this.lbServerType.Name = "lbServerType";
			// 
			// cmbServerType
			// 
			this.cmbServerType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			resources.ApplyResources(this.cmbServerType, "cmbServerType");
			this.cmbServerType.FormattingEnabled = true;
			this.cmbServerType.Name = "cmbServerType";
			// 
			// groupboxOnSameMachine
			// 
			this.groupboxOnSameMachine.Controls.Add(this.radioNotLocal);
			this.groupboxOnSameMachine.Controls.Add(this.radioIsLocal);
			this.groupboxOnSameMachine.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			resources.ApplyResources(this.groupboxOnSameMachine, "groupboxOnSameMachine");
			this.groupboxOnSameMachine.Name = "groupboxOnSameMachine";
			this.groupboxOnSameMachine.TabStop = false;
			this.groupboxOnSameMachine.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
			// 
			// radioNotLocal
			// 
			resources.ApplyResources(this.radioNotLocal, "radioNotLocal");
			this.radioNotLocal.Name = "radioNotLocal";
			this.radioNotLocal.TabStop = true;
			this.radioNotLocal.UseVisualStyleBackColor = true;
			this.radioNotLocal.CheckedChanged += new System.EventHandler(this.radioNotLocal_CheckedChanged);
			// 
			// radioIsLocal
			// 
			resources.ApplyResources(this.radioIsLocal, "radioIsLocal");
			this.radioIsLocal.Name = "radioIsLocal";
			this.radioIsLocal.TabStop = true;
			this.radioIsLocal.UseVisualStyleBackColor = true;
			this.radioIsLocal.CheckedChanged += new System.EventHandler(this.radioIsLocal_CheckedChanged);
			// 
			// lbHostName
			// 
			resources.ApplyResources(this.lbHostName, "lbHostName");
			this.lbHostName.Name = "lbHostName";
			// 
			// txtSendIncomingTo
			// 
			resources.ApplyResources(this.txtSendIncomingTo, "txtSendIncomingTo");
			this.txtSendIncomingTo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSendIncomingTo.Name = "txtSendIncomingTo";
			// 
			// lbPassword
			// 
			resources.ApplyResources(this.lbPassword, "lbPassword");
			this.lbPassword.BackColor = System.Drawing.Color.Transparent;
			this.lbPassword.Name = "lbPassword";
			// 
			// uctlSmtpPwd
			// 
			resources.ApplyResources(this.uctlSmtpPwd, "uctlSmtpPwd");
			this.uctlSmtpPwd.BackColor = System.Drawing.Color.White;
			this.uctlSmtpPwd.Name = "uctlSmtpPwd";
			// 
			// lbUsername
			// 
			this.lbUsername.BackColor = System.Drawing.Color.Transparent;
			resources.ApplyResources(this.lbUsername, "lbUsername");
			this.lbUsername.Name = "lbUsername";
			// 
			// txtSmtpUser
			// 
			resources.ApplyResources(this.txtSmtpUser, "txtSmtpUser");
			this.txtSmtpUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSmtpUser.Name = "txtSmtpUser";
			// 
			// chkSmtpAuth
			// 
			resources.ApplyResources(this.chkSmtpAuth, "chkSmtpAuth");
			this.chkSmtpAuth.Name = "chkSmtpAuth";
			this.chkSmtpAuth.UseVisualStyleBackColor = true;
			this.chkSmtpAuth.CheckedChanged += new System.EventHandler(this.chkSmtpAuth_CheckedChanged);
			// 
			// uctlSSL
			// 
			resources.ApplyResources(this.uctlSSL, "uctlSSL");
			this.uctlSSL.BackColor = System.Drawing.Color.White;
			this.uctlSSL.Name = "uctlSSL";
			this.uctlSSL.PCurrentPort = 0;
			this.uctlSSL.PfNotSelected = false;
			this.uctlSSL.PProtocol = TalneFen.CConfig.EnumProtocol.SMTP;
			this.uctlSSL.PSelectedOption = RenroLin.C_SmtpClient.SSLOption.NoSSL;
			this.uctlSSL.SettingsChanged += new System.EventHandler(this.uctlSSL_SettingsChanged);
			this.uctlSSL.Change_Port += new System.EventHandler(this.uctlSSL_Change_Port);
			// 
			// cmdTryConnection
			// 
			resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
			this.cmdTryConnection.BackColor = System.Drawing.Color.Transparent;
			this.cmdTryConnection.Name = "cmdTryConnection";
			this.cmdTryConnection.UseVisualStyleBackColor = false;
			this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
			// 
			// groupboxConnectToPort
			// 
			this.groupboxConnectToPort.Controls.Add(this.txtSendIncomingToPortSpec);
			this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortSpec);
			this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortDefault);
			this.groupboxConnectToPort.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			resources.ApplyResources(this.groupboxConnectToPort, "groupboxConnectToPort");
			this.groupboxConnectToPort.Name = "groupboxConnectToPort";
			this.groupboxConnectToPort.TabStop = false;
			this.groupboxConnectToPort.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
			// 
			// txtSendIncomingToPortSpec
			// 
			this.txtSendIncomingToPortSpec.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			resources.ApplyResources(this.txtSendIncomingToPortSpec, "txtSendIncomingToPortSpec");
			this.txtSendIncomingToPortSpec.Name = "txtSendIncomingToPortSpec";
			// 
			// radioSendIncomingToPortSpec
			// 
			resources.ApplyResources(this.radioSendIncomingToPortSpec, "radioSendIncomingToPortSpec");
			this.radioSendIncomingToPortSpec.Name = "radioSendIncomingToPortSpec";
			this.radioSendIncomingToPortSpec.TabStop = true;
			this.radioSendIncomingToPortSpec.UseVisualStyleBackColor = true;
			this.radioSendIncomingToPortSpec.CheckedChanged += new System.EventHandler(this.radioSendIncomingToPortSpec_CheckedChanged);
			// 
			// radioSendIncomingToPortDefault
			// 
			resources.ApplyResources(this.radioSendIncomingToPortDefault, "radioSendIncomingToPortDefault");
			this.radioSendIncomingToPortDefault.Name = "radioSendIncomingToPortDefault";
			this.radioSendIncomingToPortDefault.TabStop = true;
			this.radioSendIncomingToPortDefault.UseVisualStyleBackColor = true;
			// 
			// chkMoreParms
			// 
			this.chkMoreParms.Checked = true;
			this.chkMoreParms.CheckState = System.Windows.Forms.CheckState.Checked;
			resources.ApplyResources(this.chkMoreParms, "chkMoreParms");
			this.chkMoreParms.Name = "chkMoreParms";
			this.chkMoreParms.UseVisualStyleBackColor = true;
			this.chkMoreParms.CheckedChanged += new System.EventHandler(this.chkMoreParms_CheckedChanged);
			// 
			// panelMoreParms
			// 
			resources.ApplyResources(this.panelMoreParms, "panelMoreParms");
			this.panelMoreParms.Controls.Add(this.lbPassword);
			this.panelMoreParms.Controls.Add(this.groupboxConnectToPort);
			this.panelMoreParms.Controls.Add(this.uctlSSL);
			this.panelMoreParms.Controls.Add(this.chkSmtpAuth);
			this.panelMoreParms.Controls.Add(this.uctlSmtpPwd);
			this.panelMoreParms.Controls.Add(this.txtSmtpUser);
			this.panelMoreParms.Controls.Add(this.lbUsername);
			this.panelMoreParms.Name = "panelMoreParms";
			// 
			// uctl02MailServer
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.Controls.Add(this.panelMoreParms);
			this.Controls.Add(this.chkMoreParms);
			this.Controls.Add(this.lbHostName);
			this.Controls.Add(this.cmdTryConnection);
			this.Controls.Add(this.txtSendIncomingTo);
			this.Controls.Add(this.groupboxOnSameMachine);
			this.Controls.Add(this.lbServerType);
			this.Controls.Add(this.cmbServerType);
			this.Controls.Add(this.lbStep);
			this.Name = "uctl02MailServer";
			this.groupboxOnSameMachine.ResumeLayout(false);
			this.groupboxConnectToPort.ResumeLayout(false);
			this.groupboxConnectToPort.PerformLayout();
			this.panelMoreParms.ResumeLayout(false);
			this.panelMoreParms.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private System.Windows.Forms.Label lbStep;
		private System.Windows.Forms.Label lbServerType;
		private System.Windows.Forms.ComboBox cmbServerType;
		private System.Windows.Forms.GroupBox groupboxOnSameMachine;
		private System.Windows.Forms.RadioButton radioNotLocal;
		private System.Windows.Forms.RadioButton radioIsLocal;
		private System.Windows.Forms.Label lbHostName;
		private System.Windows.Forms.TextBox txtSendIncomingTo;
		private System.Windows.Forms.Label lbPassword;
		private ConfigProg.uctlPassword uctlSmtpPwd;
		private System.Windows.Forms.Label lbUsername;
		private System.Windows.Forms.TextBox txtSmtpUser;
		private System.Windows.Forms.CheckBox chkSmtpAuth;
		private ConfigProg.uctlSSL uctlSSL;
		private System.Windows.Forms.Button cmdTryConnection;
		private System.Windows.Forms.GroupBox groupboxConnectToPort;
		private System.Windows.Forms.TextBox txtSendIncomingToPortSpec;
		private System.Windows.Forms.RadioButton radioSendIncomingToPortSpec;
		private System.Windows.Forms.RadioButton radioSendIncomingToPortDefault;
		private System.Windows.Forms.CheckBox chkMoreParms;
		private System.Windows.Forms.Panel panelMoreParms;
	}
}
