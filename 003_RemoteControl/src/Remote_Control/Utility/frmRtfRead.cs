namespace Remote_Control.Utility
{
	using System;
	using System.Windows.Forms;

	// ********************************************************************
	// The Remote Control subproject named User Documentation Help Form class
	// ********************************************************************
	public class frmRtfRead : Form
	{
		/// <summary>
		/// Stays null unless the designer adds components, hence the null check in Dispose.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private ConfigProg.RtbWithEdit rtbHelp;

		// *****************************************************
		// The Remote Control User Documentation Help Form class constructor
		// *****************************************************
		public frmRtfRead()
		{
			InitializeComponent();
		} // end of c'tor

		// *****************************************************
		// The Remote Control User Documentation Help Form function frmTextRead_Shown
		// *****************************************************
		private void frmTextRead_Shown(object sender, EventArgs e)
		{
			// The owner must be set before showing, and it must be a frmRemCtrl, because closing
			// casts it to clear PfrmHelp. The title and icon are copied from it each time the form
			// is shown.
			this.Text = Owner.Text;
			Icon = Owner.Icon;

			// Centring happens here, once the owner is known to centre against.
			CenterToParent();
		} // end of function frmTextRead_Shown

		// *****************************************************
		// The Remote Control User Documentation Help Form function frmRtfRead_KeyDown
		// *****************************************************
		private void frmRtfRead_KeyDown(object sender, KeyEventArgs e)
		{
			// KeyPreview is set in InitializeComponent, so Escape reaches the form even while the
			// rich text box has focus.
			if (e.KeyCode == Keys.Escape) Close();
		} // end of function frmRtfRead_KeyDown

		// *****************************************************
		// The Remote Control User Documentation Help Form function frmRtfRead_FormClosed
		// *****************************************************
		private void frmRtfRead_FormClosed(object sender, FormClosedEventArgs e)
		{
			// dispose
			((frmRemCtrl)Owner).PfrmHelp = null;
		} // end of function frmRtfRead_FormClosed

		// *****************************************************
		// The Remote Control User Documentation Help Form function Dispose
		// *****************************************************
		protected override void Dispose(bool disposing)
		{
			// Contained components are released only on an explicit Dispose, never on the
			// finalizer path.
			if (disposing && (components != null))
				components.Dispose();
			base.Dispose(disposing);
		} // end of Dispose

		// *****************************************************
		// The Remote Control User Documentation Help Form function InitializeComponent
		// *****************************************************
		// *****************************************************
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager oResMgr = new System.ComponentModel.ComponentResourceManager(typeof(frmRtfRead));
			this.rtbHelp = new ConfigProg.RtbWithEdit();
			this.SuspendLayout();

			oResMgr.ApplyResources(this.rtbHelp, "rtbHelp");
			this.rtbHelp.BackColor = System.Drawing.Color.White;
			this.rtbHelp.BorderStyle = BorderStyle.None;
			this.rtbHelp.Name = "rtbHelp";
			this.rtbHelp.ReadOnly = true;
			this.rtbHelp.zRichText = oResMgr.GetString("rtbHelp.zRichText");

			oResMgr.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.rtbHelp);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmRtfRead";
			this.ShowInTaskbar = false;
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmRtfRead_FormClosed);
			this.Shown += new System.EventHandler(this.frmTextRead_Shown);
			this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmRtfRead_KeyDown);
			this.ResumeLayout(false);
		} // end of function InitializeComponent
	} // end of class frmRtfRead
} // end of namespace Remote_Control.Utility
