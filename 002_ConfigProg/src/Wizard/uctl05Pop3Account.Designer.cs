namespace ConfigProg.Wizard
{
    partial class uctl05Pop3Account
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

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl05Pop3Account));
            this.lbStep = new System.Windows.Forms.Label();
            this.lbIncoming = new System.Windows.Forms.Label();
            this.lbSmtpAddress = new System.Windows.Forms.Label();
            this.txtUsername = new System.Windows.Forms.TextBox();
            this.lbUsername = new System.Windows.Forms.Label();
            this.lbPassword = new System.Windows.Forms.Label();
            this.txtPop3Server = new System.Windows.Forms.TextBox();
            this.cmdTryConnection = new System.Windows.Forms.Button();
            this.uctlSslOption = new uctlSSL();
            this.uctlPop3Password = new uctlPassword();
            this.chkDontDelete = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lbIncoming
            // 
            resources.ApplyResources(this.lbIncoming, "lbIncoming");
            this.lbIncoming.Name = "lbIncoming";
            // 
            // lbSmtpAddress
            // 
            resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
            this.lbSmtpAddress.Name = "lbSmtpAddress";
            // 
            // txtUsername
            // 
            resources.ApplyResources(this.txtUsername, "txtUsername");
            this.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtUsername.Name = "txtUsername";
            // 
            // lbUsername
            // 
            resources.ApplyResources(this.lbUsername, "lbUsername");
            this.lbUsername.Name = "lbUsername";
            // 
            // lbPassword
            // 
            resources.ApplyResources(this.lbPassword, "lbPassword");
            this.lbPassword.Name = "lbPassword";
            // 
            // txtPop3Server
            // 
            resources.ApplyResources(this.txtPop3Server, "txtPop3Server");
            this.txtPop3Server.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtPop3Server.Name = "txtPop3Server";
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.cmdTryConnection.UseVisualStyleBackColor = true;
            this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
            // 
            // uctlSslOption
            // 
            this.uctlSslOption.BackColor = System.Drawing.Color.White;
            resources.ApplyResources(this.uctlSslOption, "uctlSslOption");
            this.uctlSslOption.Name = "uctlSslOption";
            this.uctlSslOption.PCurrentPort = 0;
            this.uctlSslOption.PfNotSelected = false;
            this.uctlSslOption.PProtocol = TalneFen.CConfig.EnumProtocol.Pop3;
            this.uctlSslOption.PSelectedOption = RenroLin.C_SmtpClient.SSLOption.None;
            // 
            // uctlPop3Password
            // 
            resources.ApplyResources(this.uctlPop3Password, "uctlPop3Password");
            this.uctlPop3Password.BackColor = System.Drawing.Color.White;
            this.uctlPop3Password.Name = "uctlPop3Password";
            // 
            // chkDontDelete
            // 
            resources.ApplyResources(this.chkDontDelete, "chkDontDelete");
            this.chkDontDelete.Name = "chkDontDelete";
            this.chkDontDelete.UseVisualStyleBackColor = true;
            // 
            // uctl05Pop3Account
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.chkDontDelete);
            this.Controls.Add(this.lbSmtpAddress);
            this.Controls.Add(this.txtUsername);
            this.Controls.Add(this.uctlSslOption);
            this.Controls.Add(this.lbUsername);
            this.Controls.Add(this.lbPassword);
            this.Controls.Add(this.txtPop3Server);
            this.Controls.Add(this.cmdTryConnection);
            this.Controls.Add(this.uctlPop3Password);
            this.Controls.Add(this.lbIncoming);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl05Pop3Account";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label lbStep;
        private System.Windows.Forms.Label lbIncoming;
        private System.Windows.Forms.Label lbSmtpAddress;
        private System.Windows.Forms.TextBox txtUsername;
        private uctlSSL uctlSslOption;
        private System.Windows.Forms.Label lbUsername;
        private System.Windows.Forms.Label lbPassword;
        private System.Windows.Forms.TextBox txtPop3Server;
        private System.Windows.Forms.Button cmdTryConnection;
        private uctlPassword uctlPop3Password;
        private System.Windows.Forms.CheckBox chkDontDelete;
    }
}
