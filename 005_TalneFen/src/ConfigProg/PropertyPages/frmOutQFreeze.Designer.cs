using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;

namespace ConfigProg.PropertyPages {
    public partial class frmOutQFreeze : Form {
        private IContainer components = null;
        private GroupBox groupBox1;
        private RadioButton radioSelected;
        private GroupBox groupBox2;
        private RadioButton radioAll;
        private DateTimePicker dateTimeFreeze;
        private RadioButton radioFreeze;
        private RadioButton radioUnfreeze;
        private Button cmdCancel;
        private Button cmdOK;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - don't modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(frmOutQFreeze));
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.radioAll = new System.Windows.Forms.RadioButton();
            this.radioSelected = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.dateTimeFreeze = new System.Windows.Forms.DateTimePicker();
            this.radioFreeze = new System.Windows.Forms.RadioButton();
            this.radioUnfreeze = new System.Windows.Forms.RadioButton();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.cmdOK = new System.Windows.Forms.Button();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.radioAll);
            this.groupBox1.Controls.Add(this.radioSelected);
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // radioAll
            // 
            resources.ApplyResources(this.radioAll, "radioAll");
            this.radioAll.Name = "radioAll";
            this.radioAll.UseVisualStyleBackColor = true;
            this.radioAll.CheckedChanged += new System.EventHandler(this.radioAll_CheckedChanged);
            // 
            // radioSelected
            // 
            resources.ApplyResources(this.radioSelected, "radioSelected");
            this.radioSelected.Checked = true;
            this.radioSelected.Name = "radioSelected";
            this.radioSelected.TabStop = true;
            this.radioSelected.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.dateTimeFreeze);
            this.groupBox2.Controls.Add(this.radioFreeze);
            this.groupBox2.Controls.Add(this.radioUnfreeze);
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            // 
            // dateTimeFreeze
            // 
            resources.ApplyResources(this.dateTimeFreeze, "dateTimeFreeze");
            this.dateTimeFreeze.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.dateTimeFreeze.Name = "dateTimeFreeze";
            // 
            // radioFreeze
            // 
            resources.ApplyResources(this.radioFreeze, "radioFreeze");
            this.radioFreeze.Name = "radioFreeze";
            this.radioFreeze.TabStop = true;
            this.radioFreeze.UseVisualStyleBackColor = true;
            this.radioFreeze.CheckedChanged += new System.EventHandler(this.radioFreeze_CheckedChanged);
            // 
            // radioUnfreeze
            // 
            resources.ApplyResources(this.radioUnfreeze, "radioUnfreeze");
            this.radioUnfreeze.Name = "radioUnfreeze";
            this.radioUnfreeze.TabStop = true;
            this.radioUnfreeze.UseVisualStyleBackColor = true;
            this.radioUnfreeze.CheckedChanged += new System.EventHandler(this.radioUnfreeze_CheckedChanged);
            // 
            // cmdCancel
            // 
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            resources.ApplyResources(this.cmdOK, "cmdOK");
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // frmOutQFreeze
            // 
            this.AcceptButton = this.cmdOK;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmOutQFreeze";
            this.ShowInTaskbar = false;
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion
    }
}
