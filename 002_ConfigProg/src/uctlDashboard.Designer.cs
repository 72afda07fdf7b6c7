using System.ComponentModel;
using System.Windows.Forms;

namespace ConfigProg {
    partial class uctlDashboard {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlDashboard));
            this.groupboxLicensee = new System.Windows.Forms.GroupBox();
            this.lbLicensee = new System.Windows.Forms.Label();
            this.lbExpires = new System.Windows.Forms.Label();
            this.groupboxServiceStatus = new System.Windows.Forms.GroupBox();
            this.lbSvStatusImage = new System.Windows.Forms.Label();
            this.imagelistServiceStatus = new System.Windows.Forms.ImageList(this.components);
            this.linklabelUninstall = new System.Windows.Forms.LinkLabel();
            this.cmdServiceControl = new System.Windows.Forms.Button();
            this.lbServiceStatus = new System.Windows.Forms.Label();
            this.cmdRemoteControl = new System.Windows.Forms.Button();
            this.cmdOutQueue = new System.Windows.Forms.Button();
            this.timerServiceStatus = new System.Windows.Forms.Timer(this.components);
            this.groupboxSupport = new System.Windows.Forms.GroupBox();
            this.lbSupportContractExpires = new System.Windows.Forms.Label();
            this.txtSupportContractID = new System.Windows.Forms.TextBox();
            this.lbSupportContractID = new System.Windows.Forms.Label();
            this.linkCheckforUpgrade = new System.Windows.Forms.LinkLabel();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.lbWarnConfigFileSize = new System.Windows.Forms.Label();
            this.lbInfoNotAvailable = new System.Windows.Forms.Label();
            this.groupboxLicensee.SuspendLayout();
            this.groupboxServiceStatus.SuspendLayout();
            this.groupboxSupport.SuspendLayout();
            this.SuspendLayout();
            // 
            // groupboxLicensee
            // 
            resources.ApplyResources(this.groupboxLicensee, "groupboxLicensee");
            this.groupboxLicensee.Controls.Add(this.lbLicensee);
            this.groupboxLicensee.Controls.Add(this.lbExpires);
            this.groupboxLicensee.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxLicensee.Name = "groupboxLicensee";
            this.groupboxLicensee.TabStop = false;
            this.groupboxLicensee.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbLicensee
            // 
            resources.ApplyResources(this.lbLicensee, "lbLicensee");
            this.lbLicensee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbLicensee.Name = "lbLicensee";
            // 
            // lbExpires
            // 
            resources.ApplyResources(this.lbExpires, "lbExpires");
            this.lbExpires.Name = "lbExpires";
            // 
            // groupboxServiceStatus
            // 
            resources.ApplyResources(this.groupboxServiceStatus, "groupboxServiceStatus");
            this.groupboxServiceStatus.Controls.Add(this.lbSvStatusImage);
            this.groupboxServiceStatus.Controls.Add(this.linklabelUninstall);
            this.groupboxServiceStatus.Controls.Add(this.cmdServiceControl);
            this.groupboxServiceStatus.Controls.Add(this.lbServiceStatus);
            this.groupboxServiceStatus.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxServiceStatus.Name = "groupboxServiceStatus";
            this.groupboxServiceStatus.TabStop = false;
            this.groupboxServiceStatus.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbSvStatusImage
            // 
            resources.ApplyResources(this.lbSvStatusImage, "lbSvStatusImage");
            this.lbSvStatusImage.ImageList = this.imagelistServiceStatus;
            this.lbSvStatusImage.Name = "lbSvStatusImage";
            // 
            // imagelistServiceStatus
            // 
            this.imagelistServiceStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imagelistServiceStatus.ImageStream")));
            this.imagelistServiceStatus.TransparentColor = System.Drawing.Color.Transparent;
            this.imagelistServiceStatus.Images.SetKeyName(0, "stopped");
            this.imagelistServiceStatus.Images.SetKeyName(1, "running");
            // 
            // linklabelUninstall
            // 
            resources.ApplyResources(this.linklabelUninstall, "linklabelUninstall");
            this.linklabelUninstall.Name = "linklabelUninstall";
            this.linklabelUninstall.TabStop = true;
            this.linklabelUninstall.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linklabelUninstall_LinkClicked);
            // 
            // cmdServiceControl
            // 
            resources.ApplyResources(this.cmdServiceControl, "cmdServiceControl");
            this.cmdServiceControl.Name = "cmdServiceControl";
            this.cmdServiceControl.UseVisualStyleBackColor = true;
            this.cmdServiceControl.Click += new System.EventHandler(this.cmdServiceControl_Click);
            // 
            // lbServiceStatus
            // 
            resources.ApplyResources(this.lbServiceStatus, "lbServiceStatus");
            this.lbServiceStatus.Name = "lbServiceStatus";
            // 
            // cmdRemoteControl
            // 
            resources.ApplyResources(this.cmdRemoteControl, "cmdRemoteControl");
            this.cmdRemoteControl.Name = "cmdRemoteControl";
            this.cmdRemoteControl.UseVisualStyleBackColor = true;
            this.cmdRemoteControl.Click += new System.EventHandler(this.cmdRemoteControl_Click);
            // 
            // cmdOutQueue
            // 
            resources.ApplyResources(this.cmdOutQueue, "cmdOutQueue");
            this.cmdOutQueue.Name = "cmdOutQueue";
            this.cmdOutQueue.UseVisualStyleBackColor = true;
            this.cmdOutQueue.Click += new System.EventHandler(this.cmdOutQueue_Click);
            // 
            // timerServiceStatus
            // 
            this.timerServiceStatus.Interval = 10000;
            this.timerServiceStatus.Tick += new System.EventHandler(this.timerServiceStatus_Tick);
            // 
            // groupboxSupport
            // 
            resources.ApplyResources(this.groupboxSupport, "groupboxSupport");
            this.groupboxSupport.Controls.Add(this.lbSupportContractExpires);
            this.groupboxSupport.Controls.Add(this.txtSupportContractID);
            this.groupboxSupport.Controls.Add(this.lbSupportContractID);
            this.groupboxSupport.Controls.Add(this.linkCheckforUpgrade);
            this.groupboxSupport.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupboxSupport.Name = "groupboxSupport";
            this.groupboxSupport.TabStop = false;
            this.groupboxSupport.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // lbSupportContractExpires
            // 
            resources.ApplyResources(this.lbSupportContractExpires, "lbSupportContractExpires");
            this.lbSupportContractExpires.Name = "lbSupportContractExpires";
            // 
            // txtSupportContractID
            // 
            this.txtSupportContractID.BackColor = System.Drawing.Color.White;
            this.txtSupportContractID.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.txtSupportContractID, "txtSupportContractID");
            this.txtSupportContractID.Name = "txtSupportContractID";
            this.txtSupportContractID.ReadOnly = true;
            // 
            // lbSupportContractID
            // 
            resources.ApplyResources(this.lbSupportContractID, "lbSupportContractID");
            this.lbSupportContractID.Name = "lbSupportContractID";
            // 
            // linkCheckforUpgrade
            // 
            resources.ApplyResources(this.linkCheckforUpgrade, "linkCheckforUpgrade");
            this.linkCheckforUpgrade.Name = "linkCheckforUpgrade";
            this.linkCheckforUpgrade.TabStop = true;
            this.linkCheckforUpgrade.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkCheckforUpgrade_LinkClicked);
            // 
            // lbWarnConfigFileSize
            // 
            resources.ApplyResources(this.lbWarnConfigFileSize, "lbWarnConfigFileSize");
            this.lbWarnConfigFileSize.BackColor = System.Drawing.SystemColors.Info;
            this.lbWarnConfigFileSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbWarnConfigFileSize.Name = "lbWarnConfigFileSize";
            this.lbWarnConfigFileSize.Click += new System.EventHandler(this.lbWarnConfigFileSize_Click);
            // 
            // lbInfoNotAvailable
            // 
            resources.ApplyResources(this.lbInfoNotAvailable, "lbInfoNotAvailable");
            this.lbInfoNotAvailable.BackColor = System.Drawing.SystemColors.Info;
            this.lbInfoNotAvailable.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbInfoNotAvailable.Name = "lbInfoNotAvailable";
            // 
            // uctlDashboard
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lbInfoNotAvailable);
            this.Controls.Add(this.lbWarnConfigFileSize);
            this.Controls.Add(this.groupboxSupport);
            this.Controls.Add(this.groupboxLicensee);
            this.Controls.Add(this.groupboxServiceStatus);
            this.Controls.Add(this.cmdRemoteControl);
            this.Controls.Add(this.cmdOutQueue);
            this.Name = "uctlDashboard";
            this.groupboxLicensee.ResumeLayout(false);
            this.groupboxServiceStatus.ResumeLayout(false);
            this.groupboxServiceStatus.PerformLayout();
            this.groupboxSupport.ResumeLayout(false);
            this.groupboxSupport.PerformLayout();
            this.ResumeLayout(false);

		}
 
        #endregion
    }
}
