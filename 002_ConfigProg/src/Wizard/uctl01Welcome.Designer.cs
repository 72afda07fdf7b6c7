namespace ConfigProg.Wizard
{
    partial class uctl01Welcome
    {
        /// <summary>
        /// Required designer variable.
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

        #region Windows-Formular-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl01Welcome));
            this.lbWelcome = new System.Windows.Forms.Label();
            this.lbGuide = new System.Windows.Forms.Label();
            this.lbWalking = new System.Windows.Forms.Label();
            this.lbMayHang = new System.Windows.Forms.Label();
            this.cmbDisplayLanguage = new System.Windows.Forms.ComboBox();
            this.lbLanguage = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lbWelcome
            // 
            resources.ApplyResources(this.lbWelcome, "lbWelcome");
            this.lbWelcome.Name = "lbWelcome";
            // 
            // lbGuide
            // 
            resources.ApplyResources(this.lbGuide, "lbGuide");
            this.lbGuide.Name = "lbGuide";
            // 
            // lbWalking
            // 
            resources.ApplyResources(this.lbWalking, "lbWalking");
            this.lbWalking.Name = "lbWalking";
            // 
            // lbMayHang
            // 
            resources.ApplyResources(this.lbMayHang, "lbMayHang");
            this.lbMayHang.Name = "lbMayHang";
            // 
            // cmbDisplayLanguage
            // 
            this.cmbDisplayLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDisplayLanguage.FormattingEnabled = true;
            resources.ApplyResources(this.cmbDisplayLanguage, "cmbDisplayLanguage");
            this.cmbDisplayLanguage.Name = "cmbDisplayLanguage";
            this.cmbDisplayLanguage.SelectedIndexChanged += new System.EventHandler(this.cmbDisplayLanguage_SelectedIndexChanged);
            // 
            // lbLanguage
            // 
            resources.ApplyResources(this.lbLanguage, "lbLanguage");
            this.lbLanguage.Name = "lbLanguage";
            // 
            // uctl01Welcome
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.cmbDisplayLanguage);
            this.Controls.Add(this.lbLanguage);
            this.Controls.Add(this.lbMayHang);
            this.Controls.Add(this.lbWalking);
            this.Controls.Add(this.lbGuide);
            this.Controls.Add(this.lbWelcome);
            this.Name = "uctl01Welcome";
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lbWelcome;
        private System.Windows.Forms.Label lbGuide;
        private System.Windows.Forms.Label lbWalking;
        private System.Windows.Forms.Label lbMayHang;
        private System.Windows.Forms.ComboBox cmbDisplayLanguage;
        private System.Windows.Forms.Label lbLanguage;
    }
}
