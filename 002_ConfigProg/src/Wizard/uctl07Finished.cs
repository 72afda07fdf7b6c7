/*
 * A wizard page showing resource-driven labels, a read-only rich text box whose content comes from
 * resources, and a link label. It implements IWizardPage as a page with nothing to collect: Save
 * and Cancel do nothing, it never reports busy, it is always valid with an empty message, and
 * Content returns the control itself. Load attaches two help links to the link label each time the
 * page is loaded, and a click on a link is passed to a shared helper that opens it.
 */
namespace ConfigProg.Wizard
{
	#region Using...
    using System.Collections.Generic;
	using System.Text;
	using System.Windows.Forms;
    using TalneFen;
	#endregion Using...

    //=====================================================================================
	public class uctl07Finished : UserControl, IWizardPage
	{
        private System.ComponentModel.IContainer components;
        private Label lbStep;
        private Label lbGuide;
        private Label lbLearnMore;
        private RtbWithEdit rtfWhatNext;
        private LinkLabel lblinkGettingStarted;

		#region Construction
        //=================================================================================
        // uctl07Finished
        //=================================================================================
        public uctl07Finished()
		{
			InitializeComponent();
		}

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctl07Finished));
            this.lbStep = new System.Windows.Forms.Label();
            this.lbGuide = new System.Windows.Forms.Label();
            this.lbLearnMore = new System.Windows.Forms.Label();
            this.lblinkGettingStarted = new System.Windows.Forms.LinkLabel();
            this.rtfWhatNext = new RtbWithEdit();
            this.SuspendLayout();
            // 
            // lbStep
            // 
            resources.ApplyResources(this.lbStep, "lbStep");
            this.lbStep.Name = "lbStep";
            // 
            // lbGuide
            // 
            resources.ApplyResources(this.lbGuide, "lbGuide");
            this.lbGuide.Name = "lbGuide";
            // 
            // lbLearnMore
            // 
            resources.ApplyResources(this.lbLearnMore, "lbLearnMore");
            this.lbLearnMore.Name = "lbLearnMore";
            // 
            // lblinkGettingStarted
            // 
            resources.ApplyResources(this.lblinkGettingStarted, "lblinkGettingStarted");
            this.lblinkGettingStarted.Name = "lblinkGettingStarted";
            this.lblinkGettingStarted.TabStop = true;
            this.lblinkGettingStarted.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblinkGettingStarted_LinkClicked);
            // 
            // rtfWhatNext
            // 
            resources.ApplyResources(this.rtfWhatNext, "rtfWhatNext");
            this.rtfWhatNext.BackColor = System.Drawing.Color.White;
            this.rtfWhatNext.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.rtfWhatNext.Name = "rtfWhatNext";
            this.rtfWhatNext.ReadOnly = true;
            this.rtfWhatNext.TabStop = false;
            this.rtfWhatNext.zRichText = resources.GetString("rtfWhatNext.zRichText");
            // 
            // uctl07Finished
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.lblinkGettingStarted);
            this.Controls.Add(this.rtfWhatNext);
            this.Controls.Add(this.lbLearnMore);
            this.Controls.Add(this.lbGuide);
            this.Controls.Add(this.lbStep);
            this.Name = "uctl07Finished";
            this.ResumeLayout(false);
        }
        #endregion Construction

        #region IWizardPage Members

        public UserControl Content
        {
            get { return this; }
        }

        //=================================================================================
        // Load - load our UI from existing config data
        //=================================================================================
        private string m_lbGettingStarted;

        /// <summary>
        /// The link label's text goes through ControlTextSaveAndRestore with m_lbGettingStarted
        /// passed by ref, so the helper can assign that field across loads. Both link targets are
        /// built from CConfig.URL_Pmg, the language folder resource and a page name.
        /// </summary>
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            // Setup scarey link
            WizardHost.ControlTextSaveAndRestore(lblinkGettingStarted, ref m_lbGettingStarted);
            GenUtilC.CUtil.LinkLabelAddLink(lblinkGettingStarted, CConfig.URL_Pmg + Properties.Resources.GEN_LangFolderURL + "/getstarted.asp", CConfig.URL_Pmg + Properties.Resources.GEN_LangFolderURL + "/faq.asp");
        }

        //=================================================================================
        // Save - Save UI changes to the config data
        //=================================================================================
		public void Save()
		{
		}

        public void Cancel()
        {
        }

        public bool IsBusy
        {
            get { return false; }
        }

        /// <summary>
        /// Step and RelevantForServerType are plain auto-properties with no logic in this class.
        /// </summary>
        public int Step
        {
            get;
            set;
        }

        public string StepLabel
        {
            // Returns whatever text the resources applied to lbStep in InitializeComponent.
            get { return lbStep.Text; }
        }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType
        {
            get;
            set;
        }

        public bool PageValid
        {
            get
            {
                return true;
            }
        }

        public string ValidationMessage
        {
            get { return string.Empty; }
        }
        #endregion
        #region Private Methods

        private void lblinkGettingStarted_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The event args carry the clicked link, so the helper needs nothing else from this
            // page.
            GenUtilC.CUtil.LinkLabelOpenLink(e);
        }
        #endregion Private Methods

    }
}
