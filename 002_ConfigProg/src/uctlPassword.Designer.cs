namespace ConfigProg
{
    partial class uctlPassword
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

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
        protected override System.Windows.Forms.Control SnapLineControl
        {
            get { return txtPassword; }
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlPassword));
            this.cmdShow = new System.Windows.Forms.Button();
            this.txtPassword = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // cmdShow
            // 
            resources.ApplyResources(this.cmdShow, "cmdShow");
            this.cmdShow.BackColor = System.Drawing.Color.Transparent;
            this.cmdShow.Name = "cmdShow";
            this.cmdShow.UseVisualStyleBackColor = false;
            this.cmdShow.KeyDown += new System.Windows.Forms.KeyEventHandler(this.cmdShow_KeyDown);
            this.cmdShow.KeyUp += new System.Windows.Forms.KeyEventHandler(this.cmdShow_KeyUp);
            this.cmdShow.MouseDown += new System.Windows.Forms.MouseEventHandler(this.cmdShow_MouseDown);
            this.cmdShow.MouseUp += new System.Windows.Forms.MouseEventHandler(this.cmdShow_MouseUp);
            // 
            // txtPassword
            // 
            resources.ApplyResources(this.txtPassword, "txtPassword");
            this.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.TextChanged += new System.EventHandler(this.RaiseTextChanged);
            // 
            // uctlPassword
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.cmdShow);
            this.Name = "uctlPassword";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        public System.Windows.Forms.TextBox txtPassword;
        public System.Windows.Forms.Button cmdShow;
    }
}
