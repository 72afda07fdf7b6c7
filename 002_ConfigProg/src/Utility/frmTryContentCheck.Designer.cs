namespace ConfigProg.Utility {
	partial class frmTryContentCheck {
		private System.ComponentModel.IContainer components;

		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTryContentCheck));
			this.cmdTry = new System.Windows.Forms.Button();
			this.cmbPop3Account = new System.Windows.Forms.ComboBox();
			this.lbPop3Account = new System.Windows.Forms.Label();
			this.groupMessageContents = new System.Windows.Forms.GroupBox();
			this.txtSubject = new System.Windows.Forms.TextBox();
			this.txtHeaderValue = new System.Windows.Forms.TextBox();
			this.txtHtml = new System.Windows.Forms.TextBox();
			this.txtAttachments = new System.Windows.Forms.TextBox();
			this.txtHeaderName = new System.Windows.Forms.TextBox();
			this.txtSenderAddress = new System.Windows.Forms.TextBox();
			this.lbHeaderValue = new System.Windows.Forms.Label();
			this.lbAttachments = new System.Windows.Forms.Label();
			this.lbHtmlText = new System.Windows.Forms.Label();
			this.lbHeaderName = new System.Windows.Forms.Label();
			this.lbSubject = new System.Windows.Forms.Label();
			this.lbSenderAddress = new System.Windows.Forms.Label();
			this.cmdReadMsgFromFile = new System.Windows.Forms.Button();
			this.cmdClose = new System.Windows.Forms.Button();
			this.txtResult = new System.Windows.Forms.TextBox();
			this.lbResultColor = new System.Windows.Forms.Label();
			this.chkMsgFromFile = new System.Windows.Forms.CheckBox();
			this.groupMessageContents.SuspendLayout();
			this.SuspendLayout();
			// 
			// cmdTry
			// 
			resources.ApplyResources(this.cmdTry, "cmdTry");
			this.cmdTry.Name = "cmdTry";
			this.cmdTry.UseVisualStyleBackColor = true;
			this.cmdTry.Click += new System.EventHandler(this.cmdTry_Click);
			// 
			// cmbPop3Account
			// 
			resources.ApplyResources(this.cmbPop3Account, "cmbPop3Account");
			this.cmbPop3Account.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbPop3Account.FormattingEnabled = true;
			this.cmbPop3Account.Name = "cmbPop3Account";
			// 
			// lbPop3Account
			// 
			resources.ApplyResources(this.lbPop3Account, "lbPop3Account");
			this.lbPop3Account.Name = "lbPop3Account";
			// 
			// groupMessageContents
			// 
			resources.ApplyResources(this.groupMessageContents, "groupMessageContents");
			this.groupMessageContents.Controls.Add(this.txtSubject);
			this.groupMessageContents.Controls.Add(this.txtHeaderValue);
			this.groupMessageContents.Controls.Add(this.txtHtml);
			this.groupMessageContents.Controls.Add(this.txtAttachments);
			this.groupMessageContents.Controls.Add(this.txtHeaderName);
			this.groupMessageContents.Controls.Add(this.txtSenderAddress);
			this.groupMessageContents.Controls.Add(this.lbHeaderValue);
			this.groupMessageContents.Controls.Add(this.lbAttachments);
			this.groupMessageContents.Controls.Add(this.lbHtmlText);
			this.groupMessageContents.Controls.Add(this.lbHeaderName);
			this.groupMessageContents.Controls.Add(this.lbSubject);
			this.groupMessageContents.Controls.Add(this.lbSenderAddress);
			this.groupMessageContents.Name = "groupMessageContents";
			this.groupMessageContents.TabStop = false;
			// 
			// txtSubject
			// 
			resources.ApplyResources(this.txtSubject, "txtSubject");
			this.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSubject.Name = "txtSubject";
			this.txtSubject.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHeaderValue
			// 
			resources.ApplyResources(this.txtHeaderValue, "txtHeaderValue");
			this.txtHeaderValue.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtHeaderValue.Name = "txtHeaderValue";
			this.txtHeaderValue.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHtml
			// 
			resources.ApplyResources(this.txtHtml, "txtHtml");
			this.txtHtml.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtHtml.Name = "txtHtml";
			this.txtHtml.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtAttachments
			// 
			resources.ApplyResources(this.txtAttachments, "txtAttachments");
			this.txtAttachments.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtAttachments.Name = "txtAttachments";
			this.txtAttachments.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtHeaderName
			// 
			this.txtHeaderName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			resources.ApplyResources(this.txtHeaderName, "txtHeaderName");
			this.txtHeaderName.Name = "txtHeaderName";
			this.txtHeaderName.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// txtSenderAddress
			// 
			resources.ApplyResources(this.txtSenderAddress, "txtSenderAddress");
			this.txtSenderAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtSenderAddress.Name = "txtSenderAddress";
			this.txtSenderAddress.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// lbHeaderValue
			// 
			resources.ApplyResources(this.lbHeaderValue, "lbHeaderValue");
			this.lbHeaderValue.Name = "lbHeaderValue";
			// 
			// lbAttachments
			// 
			resources.ApplyResources(this.lbAttachments, "lbAttachments");
			this.lbAttachments.Name = "lbAttachments";
			// 
			// lbHtmlText
			// 
			resources.ApplyResources(this.lbHtmlText, "lbHtmlText");
			this.lbHtmlText.Name = "lbHtmlText";
			// 
			// lbHeaderName
			// 
			resources.ApplyResources(this.lbHeaderName, "lbHeaderName");
			this.lbHeaderName.Name = "lbHeaderName";
			// 
			// lbSubject
			// 
			resources.ApplyResources(this.lbSubject, "lbSubject");
			this.lbSubject.Name = "lbSubject";
			// 
			// lbSenderAddress
			// 
			resources.ApplyResources(this.lbSenderAddress, "lbSenderAddress");
			this.lbSenderAddress.Name = "lbSenderAddress";
			// 
			// cmdReadMsgFromFile
			// 
			resources.ApplyResources(this.cmdReadMsgFromFile, "cmdReadMsgFromFile");
			this.cmdReadMsgFromFile.Name = "cmdReadMsgFromFile";
			this.cmdReadMsgFromFile.UseVisualStyleBackColor = true;
			this.cmdReadMsgFromFile.Click += new System.EventHandler(this.cmdReadMsgFromFile_Click);
			// 
			// cmdClose
			// 
			resources.ApplyResources(this.cmdClose, "cmdClose");
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.UseVisualStyleBackColor = true;
			this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
			// 
			// txtResult
			// 
			resources.ApplyResources(this.txtResult, "txtResult");
			this.txtResult.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtResult.Name = "txtResult";
			this.txtResult.ReadOnly = true;
			// 
			// lbResultColor
			// 
			resources.ApplyResources(this.lbResultColor, "lbResultColor");
			this.lbResultColor.BackColor = System.Drawing.Color.DimGray;
			this.lbResultColor.Name = "lbResultColor";
			// 
			// chkMsgFromFile
			// 
			resources.ApplyResources(this.chkMsgFromFile, "chkMsgFromFile");
			this.chkMsgFromFile.Name = "chkMsgFromFile";
			this.chkMsgFromFile.UseVisualStyleBackColor = true;
			this.chkMsgFromFile.CheckedChanged += new System.EventHandler(this.chkMsgFromFile_CheckedChanged);
			// 
			// frmTryContentCheck
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.chkMsgFromFile);
			this.Controls.Add(this.groupMessageContents);
			this.Controls.Add(this.lbPop3Account);
			this.Controls.Add(this.txtResult);
			this.Controls.Add(this.cmbPop3Account);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdTry);
			this.Controls.Add(this.lbResultColor);
			this.Controls.Add(this.cmdReadMsgFromFile);
			this.Name = "frmTryContentCheck";
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmTryContentCheck_FormClosed);
			this.Shown += new System.EventHandler(this.frmTryContentCheck_Shown);
			this.groupMessageContents.ResumeLayout(false);
			this.groupMessageContents.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

		private System.Windows.Forms.Button cmdTry;
		private System.Windows.Forms.ComboBox cmbPop3Account;
		private System.Windows.Forms.Label lbPop3Account;
		private System.Windows.Forms.GroupBox groupMessageContents;
		private System.Windows.Forms.TextBox txtSubject;
		private System.Windows.Forms.TextBox txtHeaderValue;
		private System.Windows.Forms.TextBox txtHtml;
		private System.Windows.Forms.TextBox txtAttachments;
		private System.Windows.Forms.TextBox txtHeaderName;
		private System.Windows.Forms.TextBox txtSenderAddress;
		private System.Windows.Forms.Label lbHeaderValue;
		private System.Windows.Forms.Label lbAttachments;
		private System.Windows.Forms.Label lbHtmlText;
		private System.Windows.Forms.Label lbHeaderName;
		private System.Windows.Forms.Label lbSubject;
		private System.Windows.Forms.Label lbSenderAddress;
		private System.Windows.Forms.Button cmdReadMsgFromFile;
		private System.Windows.Forms.Button cmdClose;
		private System.Windows.Forms.TextBox txtResult;
		private System.Windows.Forms.Label lbResultColor;
		private System.Windows.Forms.CheckBox chkMsgFromFile;
	}
}
