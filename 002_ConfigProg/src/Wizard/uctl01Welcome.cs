/*
 * First wizard page; its only input is the display language. Load fills the combo box and selects
 * the language the WizardHost uses. Picking a different one asks the host to close with the new
 * id. Every other IWizardPage member is fixed: always valid, never busy, with nothing to save or
 * cancel.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using TalneFen;

namespace ConfigProg.Wizard
{
    public partial class uctl01Welcome : UserControl, IWizardPage
    {
        public uctl01Welcome()
        {
            InitializeComponent();
        }

        #region IWizardPage Members

        public UserControl Content
        {
            get { return this; }
        }

        /// <summary>
        /// The control must already sit on a WizardHost form, because FindForm is cast to it.
        /// </summary>
        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            uctlConfig.CTemplateSwitchLanguage.AddItemsToCombobox(cmbDisplayLanguage);
            // the language in use is shown; selecting it changes nothing
            foreach (uctlConfig.CTemplateSwitchLanguage oItem in cmbDisplayLanguage.Items)
                if (oItem.PLangID == ((WizardHost)FindForm()).PUI_Lang)
                    cmbDisplayLanguage.SelectedItem = oItem;
        }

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

        public bool PageValid
        {
            get { return true; }
        }

        public string ValidationMessage
        {
            get { return String.Empty; }
        }

        public int Step
        {
            get;
            set;
        }

        public string StepLabel
        {
            get { return String.Empty; }
        }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        private void cmbDisplayLanguage_SelectedIndexChanged(object sender, EventArgs e)
        {
            CConfig.LangID iLcid = ((uctlConfig.CTemplateSwitchLanguage)cmbDisplayLanguage.SelectedItem).PLangID;
            WizardHost oHost = (WizardHost)FindForm();
            // Only a language that differs from the host's current one triggers M_CloseByTimer.
            if (iLcid != oHost.PUI_Lang)
                oHost.M_CloseByTimer(iLcid);
        }

        #endregion
    }
}
