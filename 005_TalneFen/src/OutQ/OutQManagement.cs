using System;
using System.Windows.Forms;
using System.Threading;
using System.Globalization;
using GenUtilC;
using ConfigProg.PropertyPages;
using TalneFen;
using CLannetraConfig = OutQ.CPmgConfig;

namespace OutQ
{
/// <summary>
/// Creates an instance of the Form frmOutQ class and runs the application.
/// </summary>
static class OutQManagement
{
    #region Main program

    [STAThread]
    static void Main(string[] args)
    {
        // Ensure to be the only instance running this program
        CApplicationRunningHelper.DoRegisterWindowMessage();
        // A second instance exits here before any settings are read or any window is shown.
        if (CApplicationRunningHelper.AlreadyRunning())
            return;

        Application.EnableVisualStyles();
        // Must run before the first window is created; WinForms throws if it is set afterwards.
        Application.SetCompatibleTextRenderingDefault(false);

        // determine .ini path from command line
        string strConfigPath;
        bool fHasCommandLineParameters;
        string strService;
        bool fConfigModeUser;
        bool fConfigModeMachine;
        bool fConfigModeHKCU;
        CUtil.CommandLineArgs(args, out fHasCommandLineParameters, out strConfigPath, out strService, out fConfigModeUser, out fConfigModeMachine, out fConfigModeHKCU);

        // reverse interpretation
        bool fForceConfigProgByUser;
        // With explicit arguments the user flag decides; without them the mode depends on whether
        // this machine runs the gateway service.
        if (fHasCommandLineParameters)
        {
            fForceConfigProgByUser = fConfigModeUser;
        }
        else
        {
            fForceConfigProgByUser = !CUtil.RunsOnCommtaskMachine(strService, AppName.PMAILGAT);
        }

        // negate escape routine
        bool fErrorEnter = false;   // Has Error State already entered
        bool fReadOnly = false;   // Has bad settings
        // Only a machine-bound setup with no path given asks for the settings file; cancelling the
        // browse ends the program.
        if ((!fForceConfigProgByUser) && string.IsNullOrEmpty(strConfigPath))
        {
            // Browse for software-setting File
            if (CUtil.BrowseForIni(
              Properties.Resources.PROGRAM_Title,
              ref strConfigPath))
            {
                // A browsed file was not yet known to the program, so the queue window is told to
                // save the settings.
                fErrorEnter = true;     // to enforce that setting file will be saved
            }
            else
                return;
        }

        // read ini file entries
        CLannetraConfig lstConfig = ReadConfig(strConfigPath, string.Empty);
        // ReadConfig has already shown the reason, so the program just ends.
        if (lstConfig == null)
        {	// .ini file not found or still in use or ...
            return;		// incorrect .ini file
        }

        // run form
        frmOutQ wndOutQ = new frmOutQ(lstConfig.POutgoing, lstConfig.PConfig, fErrorEnter);
        wndOutQ.StartPosition = FormStartPosition.CenterScreen;
        wndOutQ.Text = "BELBEDOR MailGate - " + wndOutQ.Text;
        Application.Run(wndOutQ);
        return;
    }

    #endregion Main program


    private static CLannetraConfig ReadConfig(string strConfigPath, string strAppPath)
    {
        // read .ini parameter
        CLannetraConfig lstConfig = new CLannetraConfig();

        string strSubKey = "SOFTWARE\\Belbedor\\BELBEDOR MailGate";

        try	// use parameter ...
        {
            // Any failure to load the settings is shown to the user and ends the program with a
            // null result.
            lstConfig.PConfig = new CConfig(strConfigPath, strAppPath, strSubKey, false);
        }
        catch (Exception theException)
        {
            MessageBox.Show(theException.Message, Properties.Resources.PROGRAM_Title, MessageBoxButtons.OK, MessageBoxIcon.Error);
            return null;     // signal problems. The caller quits the program.
        }

        lstConfig.POptions = new COptions(lstConfig.PConfig);

        // The UI language is set after the options are read and before the outgoing queue is
        // built, so its messages appear in that language.
        SetUiLanguage(lstConfig.POptions);

        string strProblem = string.Empty;
        lstConfig.PInternalMailServer = new CInternalMailServer(lstConfig.PConfig);
        bool fFatal;
        lstConfig.POutgoing = new COutgoing(lstConfig.PConfig, lstConfig.PInternalMailServer,
          (CRecipients)null, true, out strProblem, out fFatal);
        // A non-fatal problem is only a warning and the loaded settings are still returned; a
        // fatal one returns null.
        if (!string.IsNullOrEmpty(strProblem))
        {
            MessageBox.Show(string.Format(Properties.Resources.MAIN_OutgoingMailProblem, strProblem), Properties.Resources.PROGRAM_Title, MessageBoxButtons.OK, (fFatal ? MessageBoxIcon.Error : MessageBoxIcon.Warning));
            if (fFatal) return null;
        }

        return lstConfig;
    }

    /// <summary>
    /// Any other language value leaves the thread's current UI culture unchanged.
    /// </summary>
    private static void SetUiLanguage(COptions oOptions)
    {
        // SET default/ neutral UI Language
        switch (oOptions.P_UI_Language)
        {
            case CConfig.LangID.English:
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("en");
                break;
            case CConfig.LangID.French:
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("fr");
                break;

            case CConfig.LangID.German:
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("de");
                break;
        }
    }

}	// of class
}	// of namespace
