/*
 * Shows read-only rich text loaded from the form's resources in a borderless box. Escape closes
 * it, and when shown it takes its owner's icon and centers itself on the owner.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;

namespace ConfigProg.Utility
{
	/// <summary>
	/// Summary description for frmRtfRead.
	/// </summary>
	public class frmRtfRead : Form
	{
		private System.ComponentModel.IContainer components = null;
		private RtbWithEdit rtbLicenseAgreement;

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			ComponentResourceManager resources = new ComponentResourceManager(typeof(frmRtfRead));
			this.rtbLicenseAgreement = new ConfigProg.RtbWithEdit();
			this.SuspendLayout();
			// 
			// rtbLicenseAgreement
			// 
			this.rtbLicenseAgreement.BackColor = System.Drawing.Color.White;
			this.rtbLicenseAgreement.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.rtbLicenseAgreement, "rtbLicenseAgreement");
			this.rtbLicenseAgreement.Name = "rtbLicenseAgreement";
			this.rtbLicenseAgreement.ReadOnly = true;
			this.rtbLicenseAgreement.zRichText = resources.GetString("rtbLicenseAgreement.zRichText");
			// 
			// frmRtfRead
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.rtbLicenseAgreement);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmRtfRead";
			this.ShowInTaskbar = false;
			this.Shown += new System.EventHandler(this.frmTextRead_Shown);
			this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmRtfRead_KeyDown);
			this.ResumeLayout(false);

		}
		
		public frmRtfRead() 
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		private void frmTextRead_Shown(object sender, System.EventArgs e)
		{
			// Needs an owner, because Owner is dereferenced here.
			this.Icon = this.Owner.Icon;
			
			this.CenterToParent();
		}

		private void frmRtfRead_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// KeyPreview is on, so the form sees Escape before the text box does.
			if (e.KeyCode == Keys.Escape)
			{
				this.Close();
			}
		}
	}
}
