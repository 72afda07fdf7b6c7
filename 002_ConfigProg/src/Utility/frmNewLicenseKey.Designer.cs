namespace ConfigProg.Utility
{
    partial class frmNewLicenseKey
    {
        /// <summary>
        /// Designer-Variable
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Die verwendeten Ressourcen werden bereinigt.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmNewLicenseKey));
			this.groupboxFrom = new System.Windows.Forms.GroupBox();
			this.cmdFromRead = new System.Windows.Forms.Button();
			this.txtLicKey = new System.Windows.Forms.TextBox();
			this.cmdFromFileBrowse = new System.Windows.Forms.Button();
			this.radioFromTextbox = new System.Windows.Forms.RadioButton();
			this.radioFromClipboard = new System.Windows.Forms.RadioButton();
			this.radioFromFile = new System.Windows.Forms.RadioButton();
			this.groupboxNewLicKey = new System.Windows.Forms.GroupBox();
			this.lbLicenseOptions = new System.Windows.Forms.Label();
			this.cmdCancel = new System.Windows.Forms.Button();
			this.cmdActivate = new System.Windows.Forms.Button();
			this.lbExpires = new System.Windows.Forms.Label();
			this.lbNumberPop3Accounts = new System.Windows.Forms.Label();
			this.txtLicensee = new System.Windows.Forms.TextBox();
			this.groupboxFrom.SuspendLayout();
			this.groupboxNewLicKey.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupboxFrom
			// 
			resources.ApplyResources(this.groupboxFrom, "groupboxFrom");
			this.groupboxFrom.BackColor = System.Drawing.Color.Transparent;
			this.groupboxFrom.Controls.Add(this.cmdFromRead);
			this.groupboxFrom.Controls.Add(this.txtLicKey);
			this.groupboxFrom.Controls.Add(this.cmdFromFileBrowse);
			this.groupboxFrom.Controls.Add(this.radioFromTextbox);
			this.groupboxFrom.Controls.Add(this.radioFromClipboard);
			this.groupboxFrom.Controls.Add(this.radioFromFile);
			this.groupboxFrom.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.groupboxFrom.Name = "groupboxFrom";
			this.groupboxFrom.TabStop = false;
			this.groupboxFrom.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
			// 
			// cmdFromRead
			// 
			resources.ApplyResources(this.cmdFromRead, "cmdFromRead");
			this.cmdFromRead.Name = "cmdFromRead";
			this.cmdFromRead.UseVisualStyleBackColor = true;
			this.cmdFromRead.Click += new System.EventHandler(this.cmdFromRead_Click);
			// 
			// txtLicKey
			// 
			resources.ApplyResources(this.txtLicKey, "txtLicKey");
			this.txtLicKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtLicKey.Name = "txtLicKey";
			// 
			// cmdFromFileBrowse
			// 
			resources.ApplyResources(this.cmdFromFileBrowse, "cmdFromFileBrowse");
			this.cmdFromFileBrowse.Name = "cmdFromFileBrowse";
			this.cmdFromFileBrowse.UseVisualStyleBackColor = true;
			this.cmdFromFileBrowse.Click += new System.EventHandler(this.cmdFromFileBrowse_Click);
			// 
			// radioFromTextbox
			// 
			resources.ApplyResources(this.radioFromTextbox, "radioFromTextbox");
			this.radioFromTextbox.Name = "radioFromTextbox";
			this.radioFromTextbox.TabStop = true;
			this.radioFromTextbox.UseVisualStyleBackColor = true;
			this.radioFromTextbox.CheckedChanged += new System.EventHandler(this.radioFromClipboardOrText_CheckedChanged);
			// 
			// radioFromClipboard
			// 
			resources.ApplyResources(this.radioFromClipboard, "radioFromClipboard");
			this.radioFromClipboard.Name = "radioFromClipboard";
			this.radioFromClipboard.TabStop = true;
			this.radioFromClipboard.UseVisualStyleBackColor = true;
			this.radioFromClipboard.CheckedChanged += new System.EventHandler(this.radioFromClipboardOrText_CheckedChanged);
			// 
			// radioFromFile
			// 
			resources.ApplyResources(this.radioFromFile, "radioFromFile");
			this.radioFromFile.Name = "radioFromFile";
			this.radioFromFile.TabStop = true;
			this.radioFromFile.UseVisualStyleBackColor = true;
			this.radioFromFile.CheckedChanged += new System.EventHandler(this.radioFromFile_CheckedChanged);
			// 
			// groupboxNewLicKey
			// 
			resources.ApplyResources(this.groupboxNewLicKey, "groupboxNewLicKey");
			this.groupboxNewLicKey.BackColor = System.Drawing.Color.Transparent;
			this.groupboxNewLicKey.Controls.Add(this.lbNumberPop3Accounts);
			this.groupboxNewLicKey.Controls.Add(this.lbLicenseOptions);
			this.groupboxNewLicKey.Controls.Add(this.cmdCancel);
			this.groupboxNewLicKey.Controls.Add(this.cmdActivate);
			this.groupboxNewLicKey.Controls.Add(this.txtLicensee);
			this.groupboxNewLicKey.Controls.Add(this.lbExpires);
			this.groupboxNewLicKey.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.groupboxNewLicKey.Name = "groupboxNewLicKey";
			this.groupboxNewLicKey.TabStop = false;
			this.groupboxNewLicKey.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
			// 
			// lbLicenseOptions
			// 
			resources.ApplyResources(this.lbLicenseOptions, "lbLicenseOptions");
			this.lbLicenseOptions.Name = "lbLicenseOptions";
			// 
			// cmdCancel
			// 
			this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			resources.ApplyResources(this.cmdCancel, "cmdCancel");
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.UseVisualStyleBackColor = true;
			// 
			// cmdActivate
			// 
			resources.ApplyResources(this.cmdActivate, "cmdActivate");
			this.cmdActivate.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.cmdActivate.Name = "cmdActivate";
			this.cmdActivate.UseVisualStyleBackColor = true;
			this.cmdActivate.Click += new System.EventHandler(this.cmdActivte_Click);
			// 
			// lbExpires
			// 
			resources.ApplyResources(this.lbExpires, "lbExpires");
			this.lbExpires.Name = "lbExpires";
			// 
			// lbNumberPop3Accounts
			// 
			resources.ApplyResources(this.lbNumberPop3Accounts, "lbNumberPop3Accounts");
			this.lbNumberPop3Accounts.Name = "lbNumberPop3Accounts";
			// 
			// txtLicensee
			// 
			resources.ApplyResources(this.txtLicensee, "txtLicensee");
			this.txtLicensee.BackColor = System.Drawing.SystemColors.Window;
			this.txtLicensee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtLicensee.Name = "txtLicensee";
			this.txtLicensee.ReadOnly = true;
			// 
			// frmNewLicenseKey
			// 
			this.AcceptButton = this.cmdActivate;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdCancel;
			this.Controls.Add(this.groupboxNewLicKey);
			this.Controls.Add(this.groupboxFrom);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmNewLicenseKey";
			this.ShowInTaskbar = false;
			this.Shown += new System.EventHandler(this.frmNewLicenseKey_Shown);
			this.groupboxFrom.ResumeLayout(false);
			this.groupboxFrom.PerformLayout();
			this.groupboxNewLicKey.ResumeLayout(false);
			this.groupboxNewLicKey.PerformLayout();
			this.ResumeLayout(false);

        }

        #endregion

		private System.Windows.Forms.GroupBox groupboxFrom;
		private System.Windows.Forms.TextBox txtLicKey;
		private System.Windows.Forms.Button cmdFromFileBrowse;
		private System.Windows.Forms.RadioButton radioFromTextbox;
		private System.Windows.Forms.RadioButton radioFromClipboard;
		private System.Windows.Forms.RadioButton radioFromFile;
		private System.Windows.Forms.Button cmdFromRead;
		private System.Windows.Forms.GroupBox groupboxNewLicKey;
		private System.Windows.Forms.TextBox txtLicensee;
		private System.Windows.Forms.Label lbNumberPop3Accounts;
		private System.Windows.Forms.Button cmdCancel;
		private System.Windows.Forms.Button cmdActivate;
		private System.Windows.Forms.Label lbExpires;
		private System.Windows.Forms.Label lbLicenseOptions;
    }
}
