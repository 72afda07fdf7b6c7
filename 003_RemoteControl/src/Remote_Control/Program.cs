namespace Remote_Control
{
	using System;
	using System.Globalization;
	using System.Threading;
	using System.Windows.Forms;
	using ConfigProg;
	using TalneFen;
	using GenUtilC;

	// ********************************************************************
	// The Remote Control subproject named Program class
	// ********************************************************************
	static class Program
	{
		// Set const bool to false for Release mode
		// set const bool to true for testing / debugging
		private const bool DBG = false;

		// DLL startup entry point:
		// [actually, STAThread attribute is applicable only to apps]
		// [from the website: http://msdn.microsoft.com/en-us/library/system.stathreadattribute.aspx]
		// [If a user of apartment model components does not create an instance of ApartmentState,]
		// [the runtime will default to ApartmentState.MTA for the first apartment created in the process.]
		// [Therefore, this attribute is not mandatory if your program is based on MTA user interface components.]
		// [This attribute on the Main() method is supported only if your program is based on Windows Forms.]
		[STAThread]
		static void Main(string[] args)
		{
         // DESIGNER NOTE from  http://msdn.microsoft.com/en-us/library/ms157433(v=VS.80).aspx:
         // The EnableVisualStyles and SetCompatibleTextRenderingDefault methods were added after the generated code was last updated.
         // For the application to work correctly, they need to be called in the Main method before the call to Application.Run.
         // You should ignore the warning that is generated when the EnableVisualStyles and SetCompatibleTextRenderingDefault calls occur before the call to Application.Run.
            Application.EnableVisualStyles();
            // This must run before any window is created; after that, Windows Forms throws
            // InvalidOperationException.
            Application.SetCompatibleTextRenderingDefault(false);

            string strPmgServiceAddress;
            bool fConnect;
            bool fExit;
            // one immutable post processing argument: either connect only or connect and exit.
            // the other immutable post processing argument is PMG SERVICE ADDRESS PORT#
            CommandLineArgs(args, out strPmgServiceAddress, out fConnect, out fExit);

            // only one instance of PmgApp.exe allowed...
            CApplicationRunningHelper.DoRegisterWindowMessage();
            // With /connect the single-instance check is skipped, so a second copy may start.
            // Without it, the process exits silently when another copy is running.
            if (!fConnect && CApplicationRunningHelper.AlreadyRunning()) return;		// TRY AGAIN LATER

            CRemCtlParms oRemCtlParms = new CRemCtlParms(strPmgServiceAddress, fConnect, fExit);
            // f connect to a particular PMG_SERVICE address is already checked by main routine...
            // that is a shortcut for a special scenario of using the control host to perform an upgrade automatically.
            // This option was open in PMG Ver 1.70.
            // by convention, strPmgServiceAddress is empty if there is NO special scenario...

            // http://msdn.microsoft.com/en-us/library/aa287559(v=vs.71).aspx
            // If your application contains resources for different locales, the runtime loads the appropriate 
            // resources for the locale specified by the Thread.CurrentUICulture property. For more 
            // information on how resources for different locales are loaded, see Packaging and Deploying 
            // Resources.
            // The CultureInfo class holds culture-specific information, such as the associated language, 
            // sublanguage, country/region, calendar, and cultural conventions. This class also provides users 
            // with standard number, currency, and date formatting. Culture is identified according to the 
            // RFC 1766 standard.
            SetUiLanguage(oRemCtlParms);

            frmRemCtrl frmRemCtrl = null;
            // Keeps the caption of the last form built, for use as the title of the error box.
            string strDialogCaption = "";

            // NOTE! do loop here allows custom user interface language to be loaded while restarting
            // remote control from the helper application (via the registry!)
            do
            {
                // http://msdn.microsoft.com/en-us/library/0b1bf3y3(v=vs.71).aspx#ToC342v%20otitl
                try
                {
                    // A new form is built on every pass, so its resources load under whatever UI
                    // culture SetUiLanguage last set.
                    frmRemCtrl = new frmRemCtrl(oRemCtlParms);
                    strDialogCaption = frmRemCtrl.Text;
                    Application.Run(frmRemCtrl);
                    // DialogResult.Ignore is the restart signal: the language is read again and
                    // the loop builds a fresh form. Any other result ends Main.
                    if (frmRemCtrl.DialogResult == DialogResult.Ignore) SetUiLanguage(oRemCtlParms);
                } // end of try
                catch (Exception exc)
                {
                    if (frmRemCtrl != null) frmRemCtrl.DisconnectFromService();			// idempotent
                    AutoClosingMessageBox.Show(string.Format("Unexpected error occurred: {0}. Restarting...", exc.Message), strDialogCaption, MessageBoxIcon.Warning, 10000);
                    if (frmRemCtrl == null) return;
                    // The warning closes itself after 10000 ms (10 s). Forcing Ignore makes an
                    // error restart the window instead of ending the process.
                    frmRemCtrl.DialogResult = DialogResult.Ignore;
                } // end of target of Exception thrown
            } while (frmRemCtrl.DialogResult == DialogResult.Ignore);
		} // end of function Main

        /// <summary>
        /// A null argument, or a language other than the three handled, leaves the UI culture
        /// unchanged. Only CurrentUICulture is set, so number and date formatting still follow
        /// CurrentCulture.
        /// </summary>
        private static void SetUiLanguage(CRemCtlParms oRemCtlParms)
        {
            if (oRemCtlParms == null) return;

            switch (oRemCtlParms.P_UI_Language)
            {
                default:
                    break;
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
        } // end of function SetUiLanguage

		/// <summary>
		/// Open parameters:
		/// /commtask strPmgServiceAddress
		///	/connect
		/// /exit
		/// </summary>
		/// <param name="args"></param>
		/// <param name="strPmgServiceAddress"></param>
		/// <param name="fConnect"></param>
		/// <param name="fExit"></param>
		public static void CommandLineArgs(string[] args, out string strPmgServiceAddress, out bool fConnect, out bool fExit)
		{
			// A null argument array gives an empty address and both flags false.
			if (args == null)
			{
				strPmgServiceAddress = string.Empty; fConnect = fExit = false; return;
			}
			// Switches match case-insensitively, and only the first /commtask counts.
			int iIdx = Array.FindIndex(args, str => { return string.Equals(str, "/commtask", StringComparison.InvariantCultureIgnoreCase); });
			// The address is the token after /commtask; if /commtask is missing or last, the
			// address is empty. {"/commtask","/connect"} gives the address "/connect" and also
			// sets fConnect.
			if (iIdx >= 0 && iIdx < args.Length - 1) strPmgServiceAddress = args[iIdx + 1];
			else strPmgServiceAddress = string.Empty;

			// Flags depend only on presence, not position.
			int iIdx2 = Array.FindIndex(args, str => { return string.Equals(str, "/connect", StringComparison.InvariantCultureIgnoreCase); });
			fConnect = (iIdx2 >= 0);

			int iIdx3 = Array.FindIndex(args, str => { return string.Equals(str, "/exit", StringComparison.InvariantCultureIgnoreCase); });
			fExit = (iIdx3 >= 0);
		} // end of function CommandLineArgs
	} // end of class Program
} // end of namespace Remote_Control
