using TalneFen;
using RenroLin;

namespace ConfigProg.PropertyPages
{
    partial class frmSmtpRelays
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSmtpRelays));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            this.lbExplication = new System.Windows.Forms.Label();
            this.dgridSmtpRelays = new System.Windows.Forms.DataGridView();
            this.COL_Domain = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_Server = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_SSL = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_DoLogin = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.COL_UserName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.cmdAdd = new System.Windows.Forms.Button();
            this.cmdDelete = new System.Windows.Forms.Button();
            this.groupSelected = new System.Windows.Forms.GroupBox();
            this.lbPassword = new System.Windows.Forms.Label();
            this.lbUsername = new System.Windows.Forms.Label();
            this.cmdUpdate = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.cmdTryConnection = new System.Windows.Forms.Button();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.chkLogin = new System.Windows.Forms.CheckBox();
            this.txtPort = new System.Windows.Forms.TextBox();
            this.lbPort = new System.Windows.Forms.Label();
            this.txtServer = new System.Windows.Forms.TextBox();
            this.lbServer = new System.Windows.Forms.Label();
            this.txtDomain = new System.Windows.Forms.TextBox();
            this.lbDomain = new System.Windows.Forms.Label();
            this.cmdClose = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.chkUseSendersCreds = new System.Windows.Forms.CheckBox();
            this.cmdCheckCredsAvail = new System.Windows.Forms.Button();
            this.uctlPassword = new uctlPassword();
            this.uctlSSL = new uctlSSL();
            ((System.ComponentModel.ISupportInitialize)(this.dgridSmtpRelays)).BeginInit();
            this.groupSelected.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbExplication
            // 
            resources.ApplyResources(this.lbExplication, "lbExplication");
            this.lbExplication.BackColor = System.Drawing.Color.Transparent;
            this.lbExplication.Name = "lbExplication";
            this.helpProvider.SetShowHelp(this.lbExplication, ((bool)(resources.GetObject("lbExplication.ShowHelp"))));
            // 
            // dgridSmtpRelays
            // 
            this.dgridSmtpRelays.AllowUserToAddRows = false;
            this.dgridSmtpRelays.AllowUserToDeleteRows = false;
            this.dgridSmtpRelays.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridSmtpRelays, "dgridSmtpRelays");
            this.dgridSmtpRelays.BackgroundColor = System.Drawing.Color.White;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridSmtpRelays.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridSmtpRelays.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridSmtpRelays.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COL_Domain,
            this.COL_Server,
            this.COL_SSL,
            this.COL_DoLogin,
            this.COL_UserName});
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridSmtpRelays.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridSmtpRelays.MultiSelect = false;
            this.dgridSmtpRelays.Name = "dgridSmtpRelays";
            this.dgridSmtpRelays.ReadOnly = true;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridSmtpRelays.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridSmtpRelays.RowHeadersVisible = false;
            this.dgridSmtpRelays.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.helpProvider.SetShowHelp(this.dgridSmtpRelays, ((bool)(resources.GetObject("dgridSmtpRelays.ShowHelp"))));
            this.dgridSmtpRelays.SelectionChanged += new System.EventHandler(this.dgridSmtpRelays_SelectionChanged);
            // 
            // COL_Domain
            // 
            this.COL_Domain.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_Domain.DividerWidth = 1;
            resources.ApplyResources(this.COL_Domain, "COL_Domain");
            this.COL_Domain.Name = "COL_Domain";
            this.COL_Domain.ReadOnly = true;
            // 
            // COL_Server
            // 
            this.COL_Server.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_Server.DividerWidth = 1;
            resources.ApplyResources(this.COL_Server, "COL_Server");
            this.COL_Server.Name = "COL_Server";
            this.COL_Server.ReadOnly = true;
            // 
            // COL_SSL
            // 
            this.COL_SSL.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.COL_SSL.DefaultCellStyle = dataGridViewCellStyle4;
            this.COL_SSL.DividerWidth = 1;
            this.COL_SSL.FillWeight = 1F;
            resources.ApplyResources(this.COL_SSL, "COL_SSL");
            this.COL_SSL.Name = "COL_SSL";
            this.COL_SSL.ReadOnly = true;
            // 
            // COL_DoLogin
            // 
            this.COL_DoLogin.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COL_DoLogin.DividerWidth = 1;
            this.COL_DoLogin.FillWeight = 1F;
            resources.ApplyResources(this.COL_DoLogin, "COL_DoLogin");
            this.COL_DoLogin.Name = "COL_DoLogin";
            this.COL_DoLogin.ReadOnly = true;
            this.COL_DoLogin.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.COL_DoLogin.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // COL_UserName
            // 
            this.COL_UserName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COL_UserName.DividerWidth = 1;
            resources.ApplyResources(this.COL_UserName, "COL_UserName");
            this.COL_UserName.Name = "COL_UserName";
            this.COL_UserName.ReadOnly = true;
            // 
            // cmdAdd
            // 
            resources.ApplyResources(this.cmdAdd, "cmdAdd");
            this.cmdAdd.Name = "cmdAdd";
            this.helpProvider.SetShowHelp(this.cmdAdd, ((bool)(resources.GetObject("cmdAdd.ShowHelp"))));
            this.cmdAdd.UseVisualStyleBackColor = true;
            this.cmdAdd.Click += new System.EventHandler(this.cmdAdd_Click);
            // 
            // cmdDelete
            // 
            resources.ApplyResources(this.cmdDelete, "cmdDelete");
            this.cmdDelete.Name = "cmdDelete";
            this.helpProvider.SetShowHelp(this.cmdDelete, ((bool)(resources.GetObject("cmdDelete.ShowHelp"))));
            this.cmdDelete.UseVisualStyleBackColor = true;
            this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
            // 
            // groupSelected
            // 
            resources.ApplyResources(this.groupSelected, "groupSelected");
            this.groupSelected.BackColor = System.Drawing.Color.Transparent;
            this.groupSelected.Controls.Add(this.chkUseSendersCreds);
            this.groupSelected.Controls.Add(this.lbPassword);
            this.groupSelected.Controls.Add(this.lbUsername);
            this.groupSelected.Controls.Add(this.cmdUpdate);
            this.groupSelected.Controls.Add(this.cmdCancel);
            this.groupSelected.Controls.Add(this.cmdTryConnection);
            this.groupSelected.Controls.Add(this.uctlPassword);
            this.groupSelected.Controls.Add(this.txtUsername);
            this.groupSelected.Controls.Add(this.chkLogin);
            this.groupSelected.Controls.Add(this.uctlSSL);
            this.groupSelected.Controls.Add(this.txtPort);
            this.groupSelected.Controls.Add(this.lbPort);
            this.groupSelected.Controls.Add(this.txtServer);
            this.groupSelected.Controls.Add(this.lbServer);
            this.groupSelected.Controls.Add(this.txtDomain);
            this.groupSelected.Controls.Add(this.lbDomain);
            this.groupSelected.Controls.Add(this.cmdCheckCredsAvail);
            this.groupSelected.Name = "groupSelected";
            this.helpProvider.SetShowHelp(this.groupSelected, ((bool)(resources.GetObject("groupSelected.ShowHelp"))));
            this.groupSelected.TabStop = false;
            this.groupSelected.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbPassword
            // 
            resources.ApplyResources(this.lbPassword, "lbPassword");
            this.lbPassword.Name = "lbPassword";
            this.helpProvider.SetShowHelp(this.lbPassword, ((bool)(resources.GetObject("lbPassword.ShowHelp"))));
            // 
            // lbUsername
            // 
            resources.ApplyResources(this.lbUsername, "lbUsername");
            this.lbUsername.Name = "lbUsername";
            this.helpProvider.SetShowHelp(this.lbUsername, ((bool)(resources.GetObject("lbUsername.ShowHelp"))));
            // 
            // cmdUpdate
            // 
            resources.ApplyResources(this.cmdUpdate, "cmdUpdate");
            this.cmdUpdate.Name = "cmdUpdate";
            this.helpProvider.SetShowHelp(this.cmdUpdate, ((bool)(resources.GetObject("cmdUpdate.ShowHelp"))));
            this.cmdUpdate.UseVisualStyleBackColor = true;
            this.cmdUpdate.Click += new System.EventHandler(this.cmdUpdate_Click);
            // 
            // cmdCancel
            // 
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.Name = "cmdCancel";
            this.helpProvider.SetShowHelp(this.cmdCancel, ((bool)(resources.GetObject("cmdCancel.ShowHelp"))));
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.helpProvider.SetShowHelp(this.cmdTryConnection, ((bool)(resources.GetObject("cmdTryConnection.ShowHelp"))));
            this.cmdTryConnection.UseVisualStyleBackColor = true;
            this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
            // 
            // txtUsername
            // 
            resources.ApplyResources(this.txtUsername, "txtUsername");
            this.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtUsername.Name = "txtUsername";
            this.helpProvider.SetShowHelp(this.txtUsername, ((bool)(resources.GetObject("txtUsername.ShowHelp"))));
            this.txtUsername.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkLogin
            // 
            resources.ApplyResources(this.chkLogin, "chkLogin");
            this.chkLogin.Name = "chkLogin";
            this.helpProvider.SetShowHelp(this.chkLogin, ((bool)(resources.GetObject("chkLogin.ShowHelp"))));
            this.chkLogin.UseVisualStyleBackColor = true;
            this.chkLogin.CheckedChanged += new System.EventHandler(this.chkLogin_CheckedChanged);
            // 
            // txtPort
            // 
            this.txtPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.txtPort, "txtPort");
            this.txtPort.Name = "txtPort";
            this.helpProvider.SetShowHelp(this.txtPort, ((bool)(resources.GetObject("txtPort.ShowHelp"))));
            this.txtPort.TextChanged += new System.EventHandler(this.txtPort_TextChanged);
            // 
            // lbPort
            // 
            resources.ApplyResources(this.lbPort, "lbPort");
            this.lbPort.Name = "lbPort";
            this.helpProvider.SetShowHelp(this.lbPort, ((bool)(resources.GetObject("lbPort.ShowHelp"))));
            // 
            // txtServer
            // 
            resources.ApplyResources(this.txtServer, "txtServer");
            this.txtServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtServer.Name = "txtServer";
            this.helpProvider.SetShowHelp(this.txtServer, ((bool)(resources.GetObject("txtServer.ShowHelp"))));
            this.txtServer.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbServer
            // 
            resources.ApplyResources(this.lbServer, "lbServer");
            this.lbServer.Name = "lbServer";
            this.helpProvider.SetShowHelp(this.lbServer, ((bool)(resources.GetObject("lbServer.ShowHelp"))));
            // 
            // txtDomain
            // 
            resources.ApplyResources(this.txtDomain, "txtDomain");
            this.txtDomain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtDomain.Name = "txtDomain";
            this.helpProvider.SetShowHelp(this.txtDomain, ((bool)(resources.GetObject("txtDomain.ShowHelp"))));
            this.txtDomain.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbDomain
            // 
            resources.ApplyResources(this.lbDomain, "lbDomain");
            this.lbDomain.Name = "lbDomain";
            this.helpProvider.SetShowHelp(this.lbDomain, ((bool)(resources.GetObject("lbDomain.ShowHelp"))));
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdClose.Name = "cmdClose";
            this.helpProvider.SetShowHelp(this.cmdClose, ((bool)(resources.GetObject("cmdClose.ShowHelp"))));
            this.cmdClose.UseVisualStyleBackColor = true;
            this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
            // 
            // chkUseSendersCreds
            // 
            resources.ApplyResources(this.chkUseSendersCreds, "chkUseSendersCreds");
            this.chkUseSendersCreds.Name = "chkUseSendersCreds";
            this.helpProvider.SetShowHelp(this.chkUseSendersCreds, ((bool)(resources.GetObject("chkUseSendersCreds.ShowHelp"))));
            this.chkUseSendersCreds.UseVisualStyleBackColor = true;
            this.chkUseSendersCreds.CheckedChanged += new System.EventHandler(this.chkUseSendersCreds_CheckedChanged);
            // 
            // cmdCheckCredsAvail
            // 
            resources.ApplyResources(this.cmdCheckCredsAvail, "cmdCheckCredsAvail");
            this.cmdCheckCredsAvail.Name = "cmdCheckCredsAvail";
            this.helpProvider.SetShowHelp(this.cmdCheckCredsAvail, ((bool)(resources.GetObject("cmdCheckCredsAvail.ShowHelp"))));
            this.cmdCheckCredsAvail.UseVisualStyleBackColor = true;
            this.cmdCheckCredsAvail.Click += new System.EventHandler(this.cmdCheckCredsAvail_Click);
            // 
            // uctlPassword
            // 
            resources.ApplyResources(this.uctlPassword, "uctlPassword");
            this.uctlPassword.BackColor = System.Drawing.Color.White;
            this.uctlPassword.Name = "uctlPassword";
            this.helpProvider.SetShowHelp(this.uctlPassword, ((bool)(resources.GetObject("uctlPassword.ShowHelp"))));
            this.uctlPassword.Text_Changed += new System.EventHandler(this.SetDirtySate_call);
            // 
            // uctlSSL
            // 
            resources.ApplyResources(this.uctlSSL, "uctlSSL");
            this.uctlSSL.BackColor = System.Drawing.Color.White;
            this.uctlSSL.Name = "uctlSSL";
            this.uctlSSL.PCurrentPort = 0;
            this.uctlSSL.PfNotSelected = false;
            this.uctlSSL.PProtocol = CConfig.EnumProtocol.POP3;
            this.uctlSSL.PSelectedOption = C_SmtpClient.SSLOption.None;
            this.helpProvider.SetShowHelp(this.uctlSSL, ((bool)(resources.GetObject("uctlSSL.ShowHelp"))));
            this.uctlSSL.SettingsChanged += new System.EventHandler(this.SetDirtySate_call);
            this.uctlSSL.Change_Port += new System.EventHandler(this.uctlSSL_Change_Port);
            // 
            // frmSmtpRelays
            // 
            this.AcceptButton = this.cmdClose;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdClose;
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.groupSelected);
            this.Controls.Add(this.cmdDelete);
            this.Controls.Add(this.cmdAdd);
            this.Controls.Add(this.dgridSmtpRelays);
            this.Controls.Add(this.lbExplication);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSmtpRelays";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmSmtpRelays_FormClosing);
            this.Shown += new System.EventHandler(this.frmSmtpRelays_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.dgridSmtpRelays)).EndInit();
            this.groupSelected.ResumeLayout(false);
            this.groupSelected.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label lbExplication;
        private System.Windows.Forms.DataGridView dgridSmtpRelays;
        private System.Windows.Forms.Button cmdAdd;
        private System.Windows.Forms.Button cmdDelete;
        private System.Windows.Forms.GroupBox groupSelected;
        private uctlSSL uctlSSL;
        private System.Windows.Forms.TextBox txtPort;
        private System.Windows.Forms.Label lbPort;
        private System.Windows.Forms.TextBox txtServer;
        private System.Windows.Forms.Label lbServer;
        private System.Windows.Forms.TextBox txtDomain;
        private System.Windows.Forms.Label lbDomain;
        private System.Windows.Forms.Button cmdUpdate;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Button cmdTryConnection;
        private uctlPassword uctlPassword;
        private System.Windows.Forms.TextBox txtUsername;
        private System.Windows.Forms.CheckBox chkLogin;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_Domain;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_Server;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_SSL;
        private System.Windows.Forms.DataGridViewCheckBoxColumn COL_DoLogin;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_UserName;
        private System.Windows.Forms.Label lbPassword;
        private System.Windows.Forms.Label lbUsername;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.Button cmdCheckCredsAvail;
        private System.Windows.Forms.CheckBox chkUseSendersCreds;
    }
}
