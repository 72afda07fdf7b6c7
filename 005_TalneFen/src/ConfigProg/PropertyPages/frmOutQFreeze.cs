/*
 * Dialog for choosing whether to freeze or unfreeze messages, for all of them or only the selected
 * ones, and until what time. The constructor presets the radio buttons from the caller's selection
 * state. Each watched radio change reruns DataValid to enable or disable OK. The three read-only
 * properties expose the choices after OK hides the form.
 */
using System.Windows.Forms;
using System.Globalization;
using System;


namespace ConfigProg.PropertyPages
{
    public partial class frmOutQFreeze : Form 
    {

	#region Kontruktor/ Destruktor ...

    public frmOutQFreeze(bool fAllSelFrozen, bool fAllSelUnfrozen, bool fNoneSelected) 
    {
        InitializeComponent();

        // With no message selected the dialog acts on all messages.
        radioAll.Checked = fNoneSelected;
        radioSelected.Enabled = !fNoneSelected;

        // If all selected messages are frozen, unfreeze is preselected; if all are unfrozen,
        // freeze is preselected, otherwise unfreeze is enabled.
        if (fAllSelFrozen)
        {
            radioUnfreeze.Checked = true;
        }
        if (fAllSelUnfrozen)
        {
            radioFreeze.Checked = true;
        }
        else
        {
            radioUnfreeze.Enabled = true;
        }

        // Defaults to five minutes ahead and allows at most ten days, e.g. opened at 12:00, the
        // latest choice is 12:00 ten days later.
        dateTimeFreeze.Value = DateTime.Now.AddMinutes(5d);
        dateTimeFreeze.CustomFormat = DateTimeFormatInfo.CurrentInfo.ShortDatePattern + " " + DateTimeFormatInfo.CurrentInfo.LongTimePattern;
        dateTimeFreeze.MinDate = DateTime.Now;
        dateTimeFreeze.MaxDate = DateTime.Now.AddDays(10.0);

        // localize captions
        cmdCancel.Text = OutQ.Properties.Resources.GEN_Cancel;
        cmdOK.Text = OutQ.Properties.Resources.GEN_Save;

        // set dialog buttons
        cmdOK.Enabled = DataValid();

    }	// of constructor

	#endregion Konstruktor/ Destruktor ...

    #region Properties
    public bool P_AllMsg
    {
        get { return radioAll.Checked; }
    }

    public bool P_Freeze
    {
        get { return radioFreeze.Checked; }
    }

    public DateTime P_FreezeUntil
    {
        get { return dateTimeFreeze.Value; }
    }
    #endregion Properties


    bool DataValid()
    {
        // Test data validity after EVERY change

        bool fData = radioAll.Checked || radioSelected.Checked;
        // OK needs a scope and an action; unfreeze counts only while its button is enabled.
        fData &= (radioUnfreeze.Enabled && radioUnfreeze.Checked) || radioFreeze.Checked;


        return fData;
    }

    #region Event handlers

    private void radioFreeze_CheckedChanged(object sender, EventArgs e)
    {
        // The date matters only when freezing.
        dateTimeFreeze.Enabled = radioFreeze.Checked;
        cmdOK.Enabled = DataValid();
    }
    
    
    private void radioAll_CheckedChanged(object sender, EventArgs e)
    {
        cmdOK.Enabled = DataValid();
    }

    private void radioUnfreeze_CheckedChanged(object sender, EventArgs e)
    {
        cmdOK.Enabled = DataValid();
    }

    private void cmdOK_Click(object sender, EventArgs e)
    {
        // close dialog with OK and stay in program
        this.Hide();
    }


    #endregion Event handlers
}	// of class
}	// of namespace
