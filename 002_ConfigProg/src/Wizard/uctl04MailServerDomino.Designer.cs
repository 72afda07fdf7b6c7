namespace ConfigProg.Wizard
{
    partial class uctl04MailServerDomino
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl04MailServerDomino));
            this.lbStep = new System.Windows.Forms.Label();
            this.linklabelSeeWeb = new System.Windows.Forms.LinkLabel();
            this.tablelayoutExpl = new System.Windows.Forms.TableLayoutPanel();
            this.lbGlobalDomainDocExpl = new System.Windows.Forms.Label();
            this.lbConfigSettingsExpl = new System.Windows.Forms.Label();
            this.lbGlobalDomainDoc = new System.Windows.Forms.Label();
            this.lbCurrentServerDocExpl = new System.Windows.Forms.Label();
            this.lbConfigSettings = new System.Windows.Forms.Label();
            this.lbCurrentServerDoc = new System.Windows.Forms.Label();
            this.tablelayoutExpl.SuspendLayout();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // linklabelSeeWeb
            // 
            resources.ApplyResources(this.linklabelSeeWeb, "linklabelSeeWeb");
            this.linklabelSeeWeb.Name = "linklabelSeeWeb";
            this.linklabelSeeWeb.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linklabelSeeWeb_LinkClicked);
            // 
            // tablelayoutExpl
            // 
            resources.ApplyResources(this.tablelayoutExpl, "tablelayoutExpl");
            this.tablelayoutExpl.Controls.Add(this.lbGlobalDomainDocExpl, 1, 2);
            this.tablelayoutExpl.Controls.Add(this.lbConfigSettingsExpl, 1, 1);
            this.tablelayoutExpl.Controls.Add(this.lbGlobalDomainDoc, 0, 2);
            this.tablelayoutExpl.Controls.Add(this.lbCurrentServerDocExpl, 1, 0);
            this.tablelayoutExpl.Controls.Add(this.lbConfigSettings, 0, 1);
            this.tablelayoutExpl.Controls.Add(this.lbCurrentServerDoc, 0, 0);
            this.tablelayoutExpl.Name = "tablelayoutExpl";
            // 
            // lbGlobalDomainDocExpl
            // 
            resources.ApplyResources(this.lbGlobalDomainDocExpl, "lbGlobalDomainDocExpl");
            this.lbGlobalDomainDocExpl.Name = "lbGlobalDomainDocExpl";
            this.lbGlobalDomainDocExpl.Tag = "- in the \'Mail (SMTP Outbound)\' column, we need:  {0}.";
            // 
            // lbConfigSettingsExpl
            // 
            resources.ApplyResources(this.lbConfigSettingsExpl, "lbConfigSettingsExpl");
            this.lbConfigSettingsExpl.Name = "lbConfigSettingsExpl";
            this.lbConfigSettingsExpl.Tag = "";
            // 
            // lbGlobalDomainDoc
            // 
            resources.ApplyResources(this.lbGlobalDomainDoc, "lbGlobalDomainDoc");
            this.lbGlobalDomainDoc.Name = "lbGlobalDomainDoc";
            // 
            // lbCurrentServerDocExpl
            // 
            resources.ApplyResources(this.lbCurrentServerDocExpl, "lbCurrentServerDocExpl");
            this.lbCurrentServerDocExpl.Name = "lbCurrentServerDocExpl";
            this.lbCurrentServerDocExpl.Tag = "- in the \'Mail (SMTP Outbound)\' column, we need:  {0}.";
            // 
            // lbConfigSettings
            // 
            resources.ApplyResources(this.lbConfigSettings, "lbConfigSettings");
            this.lbConfigSettings.Name = "lbConfigSettings";
            // 
            // lbCurrentServerDoc
            // 
            resources.ApplyResources(this.lbCurrentServerDoc, "lbCurrentServerDoc");
            this.lbCurrentServerDoc.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.lbCurrentServerDoc.Name = "lbCurrentServerDoc";
            // 
            // uctl04MailServerDomino
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.tablelayoutExpl);
            this.Controls.Add(this.linklabelSeeWeb);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl04MailServerDomino";
            this.tablelayoutExpl.ResumeLayout(false);
            this.tablelayoutExpl.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lbStep;
        private System.Windows.Forms.LinkLabel linklabelSeeWeb;
        private System.Windows.Forms.TableLayoutPanel tablelayoutExpl;
        private System.Windows.Forms.Label lbGlobalDomainDocExpl;
        private System.Windows.Forms.Label lbConfigSettingsExpl;
        private System.Windows.Forms.Label lbGlobalDomainDoc;
        private System.Windows.Forms.Label lbConfigSettings;
        private System.Windows.Forms.Label lbCurrentServerDocExpl;
        private System.Windows.Forms.Label lbCurrentServerDoc;
    }
}
