/*
 * Shows the program version, the licence data and the support contract on a page of the
 * configuration program, and lets the user enter a new licence key. M_DisplayConfig reads
 * everything from moPmgConfig each time it runs. The new-key handler reloads the licence, calls
 * M_DisplayConfig again, and then raises SettingsChanged. The page holds no settings of its own,
 * so M_Commit reports nothing to save.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;
using ConfigProg.Utility;
using GenUtilB;
using GenUtilC;
using TalneFen;

namespace ConfigProg
{
    /// <summary>
    /// About page: version, the licence (licensee, expiry, number of accounts, options) with the
    /// dialog to enter a new key and the licence agreement, and the support contract.
    /// SettingsChanged tells the main window that a new key was entered, so it checks the licence.
    /// </summary>
    public class uctlAbout : uctlConfig
    {
        private CPmgConfig moPmgConfig;

        private Label lbVersion, lbLicensee, lbLicenseState, lbExpires, lbMaxNumber, lbOptions, lbSupportContractID, lbSupportContractExpires, lbEmailSupport;
        private GroupBox groupboxLicensee, groupboxSupport;
        private TextBox txtSupportContractID;
        private LinkLabel linkCheckforUpgrade;
        private Button cmdNewLicenseKey, cmdLicenseAgreement;
        private ToolTip toolTip;

        public event EventHandler SettingsChanged;

        public uctlAbout(CPmgConfig oPmgConfig)
        {
            moPmgConfig = oPmgConfig;
            // Controls are created in InitializeComponent, so the resource texts can only be set
            // after it.
            InitializeComponent();
            groupboxSupport.Text = Resources.GEN_SupportContract;
            lbSupportContractID.Text = Resources.GEN_ContractID;
            linkCheckforUpgrade.Text = Resources.GEN_CheckForUpgrade;
            // The support line uses the host part of CConfig.URL_Pmg as the mail domain.
            lbEmailSupport.Text = Resources.ABOUT_EmailSupport + " support@" + new Uri(CConfig.URL_Pmg).Host;
        }

        private void InitializeComponent()
        {
            toolTip = new ToolTip();
            lbVersion = new Label { Name = "lbVersion", Location = new Point(12, 12), Size = new Size(600, 20), Font = new Font(Font, FontStyle.Bold) };
            groupboxLicensee = new GroupBox { Location = new Point(12, 40), Size = new Size(600, 180) };
            lbLicensee = new Label { Name = "lbLicensee", Location = new Point(10, 22), Size = new Size(580, 20) };
            lbLicenseState = new Label { Name = "lbLicenseState", Location = new Point(10, 44), Size = new Size(580, 34) };
            lbExpires = new Label { Name = "lbExpires", Location = new Point(10, 80), Size = new Size(580, 20) };
            lbMaxNumber = new Label { Name = "lbMaxNumber", Location = new Point(10, 102), Size = new Size(580, 20) };
            lbOptions = new Label { Name = "lbOptions", Location = new Point(10, 124), Size = new Size(580, 20) };
            cmdNewLicenseKey = new Button { Name = "cmdNewLicenseKey", Text = "Enter a new licence key...", Location = new Point(10, 146), Size = new Size(200, 26) };
            cmdLicenseAgreement = new Button { Name = "cmdLicenseAgreement", Text = "Licence agreement", Location = new Point(220, 146), Size = new Size(160, 26) };
            groupboxLicensee.Controls.AddRange(new Control[] { lbLicensee, lbLicenseState, lbExpires, lbMaxNumber, lbOptions, cmdNewLicenseKey, cmdLicenseAgreement });

            groupboxSupport = new GroupBox { Location = new Point(12, 230), Size = new Size(600, 110) };
            lbSupportContractID = new Label { Location = new Point(10, 25), Size = new Size(100, 20) };
            txtSupportContractID = new TextBox { Name = "txtSupportContractID", Location = new Point(116, 22), Size = new Size(220, 20), ReadOnly = true };
            lbSupportContractExpires = new Label { Location = new Point(346, 25), Size = new Size(244, 20) };
            linkCheckforUpgrade = new LinkLabel { Location = new Point(10, 52), Size = new Size(300, 20) };
            lbEmailSupport = new Label { Location = new Point(10, 78), Size = new Size(580, 20) };
            groupboxSupport.Controls.AddRange(new Control[] { lbSupportContractID, txtSupportContractID, lbSupportContractExpires, linkCheckforUpgrade, lbEmailSupport });

            cmdNewLicenseKey.Click += cmdNewLicenseKey_Click;
            cmdLicenseAgreement.Click += delegate { new frmRtfRead().ShowDialog(FindForm()); };
            linkCheckforUpgrade.LinkClicked += delegate(object sender, LinkLabelLinkClickedEventArgs e) { CUtil.LinkLabelOpenLink(e); };

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            Controls.AddRange(new Control[] { lbVersion, groupboxLicensee, groupboxSupport });
            Name = "uctlAbout";
            Size = new Size(635, 360);
        }

        public override void M_DisplayConfig()
        {
            CLicensePmg oLicense = moPmgConfig.PLicensePmg;
            lbVersion.Text = Resources.PROGRAM_Title + " " + CUtil.ConstructAppVersionNumber();
            groupboxLicensee.Text = Resources.GEN_Licensee + (moPmgConfig.PConfig.PConfigFolderFromCommandLine
                ? " " + string.Format(Resources.GEN_OnMachine, moPmgConfig.PConfig.P_RemoteMachineName) : string.Empty);
            lbLicensee.Text = oLicense.P_Proprio;
            // By operator precedence, the error suffix binds to the second branch, so an error
            // text is shown only when the licence is not activated.
            lbLicenseState.Text = oLicense.P_LicenseOK ? Resources.GEN_Activated : Resources.GEN_NotActivatedByLicenseKey
                + (string.IsNullOrEmpty(oLicense.P_strErrMsg) ? string.Empty : ": " + oLicense.P_strErrMsg);
            // An expiry date appears only when the licence expires; otherwise
            // C_License.CONST_Never is shown.
            lbExpires.Text = string.Format(Resources.GEN_ExpiresOn, oLicense.P_Expires ? oLicense.P_datExpiration.ToShortDateString() : C_License.CONST_Never);
            // A licence count of 0 is shown as C_License.CONST_NoLimit instead of the number.
            lbMaxNumber.Text = string.Format(Resources.LIC_MaxNumber, oLicense.P_NombreLicences == 0 ? C_License.CONST_NoLimit : oLicense.P_NombreLicences.ToString());
            // M_AnalyzeExtra runs before P_OptionsLabel is read for the options line.
            oLicense.M_AnalyzeExtra();
            lbOptions.Text = string.Format(Resources.LIC_Options, oLicense.P_OptionsLabel);
            // The support contract is this machine's: not shown for a configuration named on the
            // command line (as the Dashboard does).
            groupboxSupport.Visible = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            MShowsupportInfo(oLicense, txtSupportContractID, lbSupportContractExpires, toolTip, linkCheckforUpgrade);
        }

        /// <summary>Nothing on this page is saved with the configuration.</summary>
        public override bool M_Commit(out bool fIntterListDirty)
        {
            fIntterListDirty = false;
            return false;
        }

        private void cmdNewLicenseKey_Click(object sender, EventArgs e)
        {
            frmNewLicenseKey frm = new frmNewLicenseKey();
            // Anything but OK leaves the licence and the display untouched.
            if (frm.ShowDialog(FindForm()) != DialogResult.OK)
                return;
            // The key stored by the dialog (if it was accepted) is read again like at the start;
            // a configuration named on the command line keeps the licence of its own machine.
            if (!moPmgConfig.PConfig.PConfigFolderFromCommandLine)
            {
                moPmgConfig.PLicensePmg.M_Init(C_License.GetLicenseFrom.Registry, false);
                // The outgoing-mail permission follows the licence just reloaded.
                moPmgConfig.POutgoing.P_fLic = moPmgConfig.PLicensePmg.P_AllowOutgoing;
            }
            M_DisplayConfig();
            // Raised after every accepted dialog, including for a configuration named on the
            // command line, whose licence was not reread.
            if (SettingsChanged != null) SettingsChanged(this, EventArgs.Empty);
        }
    }
}
