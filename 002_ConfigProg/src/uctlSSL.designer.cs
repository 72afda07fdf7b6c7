namespace ConfigProg
{
    partial class uctlSSL
    {
        /// <summary>
        /// Variable nécessaire au concepteur.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Nettoyage des ressources utilisées.
        /// </summary>
        /// <param name="disposing">true si les ressources managées doivent être supprimées ; sinon, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Code généré par le Concepteur de composants

        /// <summary>
        /// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
        /// le contenu de cette méthode avec l'éditeur de code.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlSSL));
            this.groupboxSSL = new System.Windows.Forms.GroupBox();
            this.chkRequireValidCertif = new System.Windows.Forms.CheckBox();
            this.cmbSslOption = new System.Windows.Forms.ComboBox();
            this.groupboxSSL.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupboxSSL
            // 
            this.groupboxSSL.BackColor = System.Drawing.Color.White;
            this.groupboxSSL.Controls.Add(this.chkRequireValidCertif);
            this.groupboxSSL.Controls.Add(this.cmbSslOption);
            resources.ApplyResources(this.groupboxSSL, "groupboxSSL");
            this.groupboxSSL.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxSSL.Name = "groupboxSSL";
            this.groupboxSSL.TabStop = false;
            this.groupboxSSL.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // chkRequireValidCertif
            // 
            resources.ApplyResources(this.chkRequireValidCertif, "chkRequireValidCertif");
            this.chkRequireValidCertif.BackColor = System.Drawing.Color.Transparent;
            this.chkRequireValidCertif.Name = "chkRequireValidCertif";
            this.chkRequireValidCertif.UseVisualStyleBackColor = false;
            this.chkRequireValidCertif.CheckedChanged += new System.EventHandler(this.RaiseSettingsChanged);
            // 
            // cmbSslOption
            // 
            this.cmbSslOption.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.cmbSslOption, "cmbSslOption");
            this.cmbSslOption.FormattingEnabled = true;
            this.cmbSslOption.Name = "cmbSslOption";
            this.cmbSslOption.SelectedIndexChanged += new System.EventHandler(this.RaiseSettingsChanged);
            this.cmbSslOption.SelectionChangeCommitted += new System.EventHandler(this.cmbSslOption_SelectionChangeCommitted);
            // 
            // uctlSSL
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.groupboxSSL);
            this.Name = "uctlSSL";
            this.groupboxSSL.ResumeLayout(false);
            this.groupboxSSL.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox groupboxSSL;
        private System.Windows.Forms.CheckBox chkRequireValidCertif;
        private System.Windows.Forms.ComboBox cmbSslOption;


    }
}
