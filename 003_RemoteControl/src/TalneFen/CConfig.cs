/*
 * Works out where the configuration ini file lives and offers helpers that convert booleans,
 * integers, dates, protected values and SSL or AUTH options to and from their stored text. The
 * constructor must run first: it resolves the configuration folder (command line, then a registry
 * ConfigPath value, then the application or common data folder), and every instance member that
 * reads or writes the ini file goes through ConfigIniFile, which is built from that folder.
 * ParmsChanged and ParmsChangedGet share a timestamp in the Options section, so a process can tell
 * that settings changed. Get_Localmachine and Set_Localmachine read and write one comma-separated
 * Options entry in the same field order. The CSV helpers open files with fixed share modes and map
 * the exceptions that result to FILEACCESSRESULT codes.
 */
using System;
using System.Globalization;
using System.IO;
using Microsoft.Win32;
using System.Windows.Forms;
using GenUtilC;

namespace TalneFen
{
	/// <summary>
	/// Global configuration data
	/// </summary>
	public class CConfig
	{
		/// <summary>
		/// Aliases share the values of the three languages, so English, en and Enu compare equal,
		/// and None is the same value as UseTemplate (0).
		/// </summary>
		public enum LangID
		{
			UseTemplate = 0,
			Default = 1,
			English = 2,
			French = 3,
			German = 4,
			en = English, fr = French, de = German,
			Enu = English, Fra = French, Deu = German,
			None = UseTemplate,
		}

		#region string conversion and resources
		/// <summary>
		/// Returns the two-letter code that StringToLangId compares against; UseTemplate and
		/// Default fall to the default branch and give an empty string.
		/// </summary>
		public static string LangIdToString( LangID enuLangID )
		{
			// LangID enums are always defined, thus there is no need for error handling

			switch ( enuLangID )
			{
				case LangID.English:
					return "En";
				case LangID.French:
					return "Fr";
				case LangID.German:
					return "De";
				default:
					return String.Empty;
			}
		}

		/// <summary>
		/// Matching ignores case, so fr or FR gives French and de gives German. Null or empty gives
		/// Default. Any other text, including En or an unknown code such as xx, gives English. The
		/// null check can come after the comparisons because String.Equals simply returns false for
		/// null.
		/// </summary>
		public static LangID StringToLangId( string strLangID )
		{
			if ( String.Equals(strLangID, LangIdToString(LangID.French), StringComparison.InvariantCultureIgnoreCase ) )
			{
				return LangID.French;
			}
			if ( String.Equals(strLangID, LangIdToString(LangID.German), StringComparison.InvariantCultureIgnoreCase ) )
			{
				return LangID.German;
			}
			if(String.IsNullOrEmpty( strLangID ) )
			{
				return LangID.Default;
			}
			return LangID.English;
		}
		#endregion

		#region constants and file names

		/// <summary>
		/// Tab separates CSV columns, comma separates values inside one field, and semicolon is
		/// used when such values are shown or listed.
		/// </summary>
		public const char SEP_CSVFILE 					= '\t';
		public const char SEP_MULTIVALUE				= ',';
		public const char SEP_MULTIVALUE_FORDISPLAY		= ';';
		public const char SEP_List						= ';';

		public const string XMLHEADER_Unknown8bit = "unknown-8bit";

        public static string URL_Pmg = "http://www.mailgate.example/pmg/";

		public const string PMG_ServiceName = "BELBEDOR.MailGate";
		public const string PMG_ServiceDisplayName = "BELBEDOR MailGate"; // service display name
		public const string PMG_ProductDisplayName = "BELBEDOR MailGate";
		public const string PMG_ServiceDescription = "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino."; // service description
		/// <summary>
		/// A new array is built on each call, so a caller can change the returned list without
		/// affecting later calls.
		/// </summary>
		public static string[] PMG_ServiceDependencies() //children could be *.Sessions and *.smtp
		{
            return new string[] {"EventLog", "RpcSs", "Tcpip"};
		}
		public const string PMG_ServiceExe = "PMailGat.exe";

		/// <summary>
		/// Folder below the common application data folder that IniFilePath falls back to on the
		/// CUtil.IsWindows2k8 branch.
		/// </summary>
		private const string PMGFOLDER = "BELBEDOR\\BelbedorMailgate";
		private const string CONFIG_IniFileName = "PMailGat.ini";

		private const string PMG_Help = "PMailGat.chm";
		private const string PMG_RemoteControlExe = "PMGateRm.exe";
		
		public const string RemControlCmd_Connect = "/connect";
		public const string RemControlCmd_Exit = "/exit";

		public const long SIZELIMIT_WARN_ConfigFile = 50000;

		/// <summary>
		/// Letters accepted by StringToBool and written by BoolToStringYN; the comparison is
		/// case-sensitive.
		/// </summary>
		private const string BOOL_Yes = "Y";
		private const string BOOL_No = "N";
		#endregion

		// Global variables

		private string mstrConfigFolder = string.Empty;
		public string PConfigFolder { get { return mstrConfigFolder; } }

		/// <summary>
		/// Application folder given to the constructor; when it is empty, AppPath falls back to
		/// CUtil.AppPath.
		/// </summary>
		private string mstrAppFolder = string.Empty;
		/// <summary>
		/// Set only when the command-line path names a file rather than a folder; ConfigIniFile
		/// then uses this name instead of the default ini file name.
		/// </summary>
		private string mstrSpecialConfigFileName = string.Empty;
		/// <summary>
		/// Last ParmsChanged stamp seen by ParmsChangedGet. It starts empty, so the constructor's
		/// first call records whatever stamp the ini file holds.
		/// </summary>
		private string mstrLastConfigModifiedTag = string.Empty;

		private bool mfRunningAsService;
		public bool PfRunningAsService {get { return mfRunningAsService; }}
		public bool PfNotAllRecipients
		{
			get { return mfNotAllRecipients; }
            set { mfNotAllRecipients = value; }
		}
		public bool PfNotAllPop3Accounts
		{
			get { return mfNotAllPop3Accounts; }
            set { mfNotAllPop3Accounts = value; }
		}
		private bool mfNotAllRecipients;
		private bool mfNotAllPop3Accounts;

        public int PintLastIncomingSizeLimit_kB { get; set; } //default '0'

        public string PLabelNotSelected { get; set; }

		//Constructor
		public CConfig(
			string strConfigFolder, 
			string strAppFolder, 
			string strRegKey, 
			bool fRunningAsService)
		{
			// Order matters: ConfigConstructor fixes the folder that ConfigIniFile depends on, and
			// only then can ParmsChangedGet read the ini file to take the current timestamp as its
			// baseline. Any failure, such as a missing command-line file, reaches the caller.
			try
			{
				ConfigConstructor( strConfigFolder, strAppFolder, strRegKey );
				mfRunningAsService = fRunningAsService;
                PLabelNotSelected = "<not selected>";
				ParmsChangedGet();
			}
			catch (Exception ex)
			{
                throw ex;
			}
		}

		private void ConfigConstructor( string strConfigFolder, string strAppFolder, string strRegKey)
		{
			mstrAppFolder = strAppFolder;
			try
			{
				mstrConfigFolder = IniFilePath(strConfigFolder, strRegKey );
			}
			catch (Exception ex)
			{
				throw ex; // all exceptions will be handled by the caller
			}
			P_RemoteMachineName = string.Empty;
		}

		//initialized by IniFilePath
		public bool PConfigFolderFromCommandLine { get; private set; }
		/// <summary>
		/// Set by IniFilePath: true only when the registry supplied the configuration folder.
		/// </summary>
		public bool PClusterMode { get; private set; }

		public string ConfigIniFile
		{
			get
			{
				// Example: folder C:\cfg with a command-line file name my.ini gives C:\cfg\my.ini;
				// without one it gives C:\cfg\PMailGat.ini.
				return Path.Combine(mstrConfigFolder, string.IsNullOrEmpty(mstrSpecialConfigFileName) ? CONFIG_IniFileName : mstrSpecialConfigFileName);
			}
		}

		public long ConfigIniFileSize
		{
			get
			{
				// FileInfo.Length throws FileNotFoundException when the ini file does not exist,
				// so callers must expect that.
				FileInfo fileInfo = new FileInfo(ConfigIniFile);
				return fileInfo.Length;
			}
		}

		/// <summary>
		/// Chooses the folder in a fixed priority: the command-line value; then a non-empty
		/// ConfigPath registry value under strRegKey, created if missing; then, when
		/// CUtil.IsWindows2k8 returns true, the application folder if it already holds the ini
		/// file, or else a folder under the common application data folder; otherwise the
		/// application folder. Both flags start false and are set only on their own branches.
		/// </summary>
		private string IniFilePath(string strConfigFolderFromCmdLine, string strRegKey )
		{
			PClusterMode = false;
			PConfigFolderFromCommandLine = false;

			//Parameter /CFGFOLDER : configuration directory, may contain a file name
			if (!string.IsNullOrEmpty(strConfigFolderFromCmdLine))
			{
				// A trailing backslash marks a folder-only value. For example, C:\cfg\ is checked
				// as C:\cfg\PMailGat.ini and returned as given, with PConfigFolderFromCommandLine
				// left false. C:\cfg\my.ini is checked as it stands, stores my.ini as the special
				// file name, sets the flag and returns C:\cfg. The index cannot go out of range
				// because the string was checked to be non-empty.
				bool fDirectoryOnly = strConfigFolderFromCmdLine[strConfigFolderFromCmdLine.Length - 1] == '\\';
				string strCheckFileName = strConfigFolderFromCmdLine;
				if (fDirectoryOnly)
				{
					strCheckFileName = Path.Combine(strConfigFolderFromCmdLine, CONFIG_IniFileName);
				}
				if (File.Exists(strCheckFileName))
				{
					if (fDirectoryOnly)
					{
						return strConfigFolderFromCmdLine;
					}
					mstrSpecialConfigFileName = Path.GetFileName(strConfigFolderFromCmdLine);
					PConfigFolderFromCommandLine = true;
					return Path.GetDirectoryName(strConfigFolderFromCmdLine);
				}
				else
				{
					// A command-line location must already exist; unlike the other branches, no
					// folder or file is created for it.
					throw new IOException(string.Format("The configuration file specified on the command line ({0}) does not exist", strCheckFileName));
				}
			}

			// PMG configuration files are in cluster folder
			string strConfigPath = CUtil.GetRegValue( Registry.LocalMachine, strRegKey, "ConfigPath", string.Empty );
			string strExceptionTemplate = "Cannot create folder for configuration files: {0}";

			if ( !string.IsNullOrEmpty( strConfigPath ) )
			{
				if ( ! Directory.Exists(strConfigPath) )
				{
					try
					{
						Directory.CreateDirectory(strConfigPath);
					}
					catch (Exception e)
					{
                        throw new IOException(string.Format(strExceptionTemplate, strConfigPath, e.Message));
					}
				}
				// A registry path takes precedence over the application and common data folders
				// and marks the configuration as clustered.
				PClusterMode = true;
				return strConfigPath;
			}

			if (CUtil.IsWindows2k8())
			{
				//if the application folder contains a configuration file, use it
				if (File.Exists(Path.Combine(AppPath(), CONFIG_IniFileName)))
					return AppPath();
				//use %programdata%, which corresponds to c:\ProgramData, to retrieve the well-known special folder 
				string strPmgConfigFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), PMGFOLDER);
				// The folder is created on first use; a failure is rethrown as an IOException
				// built from the template.
				if (!Directory.Exists(strPmgConfigFolder))
				{
					try
					{
						Directory.CreateDirectory(strPmgConfigFolder);
					}
					catch (Exception e)
					{
						throw new IOException(string.Format(strExceptionTemplate, strConfigPath, e.Message));
					}
				}
				return strPmgConfigFolder;
			}
			else
			{
				// When CUtil.IsWindows2k8 returns false, the configuration lives beside the
				// executable.
				return AppPath();
			}
		}

		public string AppPath()
		{
			if (!string.IsNullOrEmpty(mstrAppFolder))
			{
				return mstrAppFolder;
			}
			return CUtil.AppPath();
		}

		/// <summary>
		/// The executable and help file paths (below) are built from AppPath, not from the
		/// configuration folder.
		/// </summary>
		public string RemoteControlPath()
		{
			return Path.Combine(AppPath(), PMG_RemoteControlExe);
		}

		public string HelpFile()
		{
			string strHelpFile = Path.Combine(AppPath(), PMG_Help);
			return strHelpFile;
		}

		//help
		public void SetHelpProvider(HelpProvider helpProvider, Control control, int topic)
		{
			// The topic number is passed as a string keyword, which HelpNavigator.TopicId makes
			// the provider treat as a topic id inside the help file.
			helpProvider.HelpNamespace = HelpFile();
			helpProvider.SetHelpNavigator(control, HelpNavigator.TopicId);
			helpProvider.SetHelpKeyword(control, topic.ToString());
		}

		// ------------------- miscellaneous methods -------------------------
		public bool MCheckCreateLogDir( out string strDirPath )
		{
			// The log folder is always the Log subfolder of the configuration folder.
			strDirPath = Path.Combine( PConfigFolder, "Log" );
			try
			{
				if ( ! Directory.Exists( strDirPath ) )
				{
					Directory.CreateDirectory( strDirPath );
				}
			}
			catch (Exception e)
			{
				// On failure the out value carries the error text instead of a path, so callers
				// must check the return value before using it as a folder.
				strDirPath = "Exception in CheckCreateLogDir: " + e.Message;
				return false;
			}
			return true;
		}

		public void Terminate() //Service Worker process exiting
		{
			//nothing for now
		}


		// ------------- service control ------------------------

		//LocalMachine is a shared parameter, it tells whether PMG has already run as a service
		private const string INIPARM_LOCALMACHINE = "LocalMachine";
		/// <summary>
		/// Third field of the LocalMachine entry; Set_Localmachine always writes it, and
		/// Get_Localmachine matches it ignoring case.
		/// </summary>
		private const string SERVICETAG = "S";

        public static string NoQuotes(string strIn)
        {
            if (string.IsNullOrEmpty(strIn))
            {
                return strIn;
            }

            // Trims whitespace, then double quotes, then whitespace again, so a value like a
            // space, a quote, 42, a space and a quote becomes 42; null or empty is returned
            // unchanged.
            return strIn.Trim().Trim(new char[] { '"' }).Trim();
        }

		public static bool StringToBool(string strBool)
		{
			if (string.IsNullOrEmpty(strBool))
			{
				return false;
			}

			// Only 1 or an upper-case Y count as true once quotes and spaces are stripped; y, yes,
			// true or 0 give false.
			return string.Equals(NoQuotes(strBool.ToString()), (1).ToString()) || string.Equals(NoQuotes(strBool), BOOL_Yes);
		}
		public static bool StringToBool(char charBool)
		{
			// Character form used for the flag string of the LocalMachine entry: only '1' or 'Y'
			// give true, with no trimming.
			return string.Equals(charBool.ToString(), (1).ToString()) || string.Equals(charBool.ToString(), BOOL_Yes);
		}
        public static string BoolToString(bool fVal)
        {
            // Writes 1 or 0, which StringToBool reads back as true or false.
            return fVal ? (1).ToString() : 0.ToString();
        }
		//Yes/No version for user input
		public static string BoolToStringYN(bool fVal)
		{
			return fVal ? BOOL_Yes : BOOL_No;
		}
        public static string TimeSpanToString(TimeSpan timSpan)
        {
            const string TIMEFORMAT = "{0:HH:mm:ss}";
            DateTime minValue = DateTime.MinValue;
            // Adding the span to DateTime.MinValue and formatting it as HH:mm:ss drops whole days,
            // so 25 hours gives 01:00:00. A negative span throws ArgumentOutOfRangeException
            // because the result would fall before MinValue.
            return string.Format(TIMEFORMAT, minValue.Add(timSpan));
        }
        private const char DATESEP = '/';
        private const char DATE_TIME_SEP = ' ';
		//input method: the culture of the local computer is known at first start-up (when regional option is available)
		public static DateTime InternationalDateRead(string strDate, bool fWithTime, DateTime datetimeDefault)
		{
			// Null or empty input gives the caller's default; every other parse failure below does
			// the same rather than throwing.
			if (string.IsNullOrEmpty(strDate))
			{
				return datetimeDefault;
			}
			
			string strDatePart = string.Empty;
			string strTimePart = string.Empty;
			if (fWithTime)
			{
				// Splits at the first space only, so the time part may itself contain spaces.
				string[] arrComponents = strDate.Split(new char[]{DATE_TIME_SEP}, 2, StringSplitOptions.RemoveEmptyEntries);
				if (arrComponents.Length > 0)
				{
					strDatePart = arrComponents[0];
				}
				if (arrComponents.Length >= 2)
				{
					strTimePart = arrComponents[1];
				}
			}
			else
			{
				strDatePart = strDate;
			}

			//dd/mm/yyyy - built-in format is dd/MM/yyyy
			string[] arrDate = strDatePart.Split(new char[] { DATESEP }, 3, StringSplitOptions.RemoveEmptyEntries);
			// The date must be day/month/year in that order. Because the split keeps at most three
			// parts, extra slashes stay in the year: 1/2/2000/x leaves 2000/x, whose parse fails
			// and gives the default. The same happens when a time is present but fWithTime is
			// false.
			if (arrDate.Length >= 3)
			{
				//check for exceptions
				bool fOkInt = true;
				int intDay;
				fOkInt &= int.TryParse(arrDate[0], out intDay);
				int intMonth;
				fOkInt &= int.TryParse(arrDate[1], out intMonth);
				int intYear;
				fOkInt &= int.TryParse(arrDate[2], out intYear);
				if (fOkInt)
				{
					try
					{
						// Building the date here only checks the ranges; for example, day 31 of
						// month 2 throws and turns into the default.
						new DateTime(intYear, intMonth, intDay);
					}
					catch (Exception)
					{
						return datetimeDefault;
					}
				}
				else
				{
					return datetimeDefault;
				}
				//use a time part even without hours
				DateTime datetimeTime = DateTime.MinValue;
				// The time is parsed with invariant rules; if it is missing or unparseable, the
				// date is kept at midnight instead of failing. Fractions of a second are dropped.
				if (fWithTime && DateTime.TryParse(strTimePart, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.NoCurrentDateDefault, out datetimeTime))
				{
					return new DateTime(intYear, intMonth, intDay, datetimeTime.Hour, datetimeTime.Minute, datetimeTime.Second);
				}
				else
				{
					return new DateTime(intYear, intMonth, intDay);
				}
			}
			return datetimeDefault;
		}

        //output method: to be stored independently of the configuration plateforme
		public static string InternationalDateWrite(DateTime datetimeDate, bool fWithTime)
		{
			// Format arguments are {0} separator, {1} day, {2} month and {3} year, giving
			// zero-padded dd/MM/yyyy; for example, day 5 and month 3 give 05/03/ followed by the
			// four-digit year. InternationalDateRead reads the parts back in the same order.
			string strDatePart = string.Format("{1:00}{0}{2:00}{0}{3:0000}", DATESEP, datetimeDate.Day, datetimeDate.Month, datetimeDate.Year);
			if (!fWithTime)
			{
				return strDatePart;
			}

			// The time goes after a single space in 24-hour HH:mm:ss, matching the split done by
			// InternationalDateRead.
			string strTimePart = string.Format("{0}{1:00}:{2:00}:{3:00}", DATE_TIME_SEP, datetimeDate.Hour, datetimeDate.Minute, datetimeDate.Second);
			return strDatePart + strTimePart;
		}

        /// <summary>
        /// Aliases map to the two base values, so peSender, Smtp and smtp all equal SMTP.
        /// </summary>
        public enum EnumProtocol { POP3, SMTP, Pop3 = POP3, Smtp = SMTP, smtp = SMTP, peSender = SMTP }

        private const string XML_NBSpace = "&nbsp;";
        public const string XML_Comma = "&comma;";
        /// <summary>
        /// With fEncodeDecodeBar true, commas become &amp;comma;; with it false, &amp;comma; turns
        /// back into a comma. When fEncodeComma is false the text is returned untouched either way.
        /// Text must be non-null when fEncodeComma is true.
        /// </summary>
        public static string XML_Encode(string strText, bool fEncodeComma, bool fEncodeDecodeBar)
        {
            if (fEncodeDecodeBar)
            {
                if (fEncodeComma)
                {
                    strText = strText.Replace(",", XML_Comma);
                }
            }
            else
            {
                if (fEncodeComma)
                {
                    strText = strText.Replace(XML_Comma, ",");
                }
            }
            return strText;
        }
        /// <summary>
        /// Two calls are expected. Phase 1 restores commas and replaces &amp;nbsp; with the |/|
        /// surrogate, and phase 2 turns the surrogate into a plain space; any other phase number
        /// throws. A literal |/| already in the text also becomes a space in phase 2.
        /// </summary>
        public static string DecodeFromIni(string strText, int iPhase)
        {
            const string surrogate = "|/|";
            string strDecoded;
            switch (iPhase)
            {
                case 1:
                    strDecoded = strText.Replace(XML_Comma, ",");
                    strDecoded = strDecoded.Replace(XML_NBSpace, surrogate);
                    break;
                case 2:
                    strDecoded = strText.Replace(surrogate, " ");
                    break;
                default:
                    throw new Exception("DecodeFromIni: invalid call");
            }
            return strDecoded;
        }

		public static int StringToInt(string strInt, int intDefault)
		{
			if (string.IsNullOrEmpty(strInt))
			{
				return intDefault;
			}
			int intRet;
			// Quotes and spaces are stripped first, so a quoted 42 parses. Text that is not a
			// number, or is outside the Int32 range, gives intDefault.
			if (Int32.TryParse(NoQuotes(strInt.ToString()), out intRet))
			{
				return intRet;
			}
			return intDefault;
		}

		//CSV file sharing locking/exception
		public enum FILEACCESSRESULT
		{
			/// <summary>
			/// Success is an alias of OK, so the two compare equal.
			/// </summary>
			OK,
			Success = OK,
			ERR_NOTFOUND,
			ERR_LOCKED,
			ERR_UNKNOWN,
		}

		//CSV READING
		public static FileStream GetFileStreamReadCsv( string strFileName )
		{
			//FileAccess.Read allows using readonly file shared with PMG
			//FileShare.Read allows opening the file for reading by another program too
			return new FileStream( strFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
		}
        /// <summary>
        /// FileNotFoundException and DirectoryNotFoundException derive from IOException, so they
        /// are tested before the IOException case, which would otherwise report them as ERR_LOCKED.
        /// Every branch returns the exception message in strMsg.
        /// </summary>
        public static FILEACCESSRESULT HandleCsvReadException(Exception ex, out string strMsg)
        {
            strMsg = string.Empty;
            if (ex is FileNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            if (ex is DirectoryNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            if (ex is UnauthorizedAccessException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            if (ex is IOException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            strMsg = ex.Message;
            return FILEACCESSRESULT.ERR_UNKNOWN;
        }

		//CSV WRITING
        public static FileStream GetFileStreamWriteCsv( string strFileName )
		{
			//FileAccess.Write : to create the file
			//FileShare.None : no file sharing while being written
			return new FileStream( strFileName, FileMode.Create, FileAccess.Write, FileShare.None);
		}
        /// <summary>
        /// Unlike the read handler, this one has no DirectoryNotFoundException branch, so a missing
        /// folder counts as an IOException and is reported as ERR_LOCKED. GetFileStreamWriteCsv
        /// uses FileMode.Create, which replaces any existing content.
        /// </summary>
        public static FILEACCESSRESULT HandleCsvWriteException(Exception ex, out string strMsg)
        {
            strMsg = string.Empty;
            if (ex is FileNotFoundException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_NOTFOUND;
            }
            if (ex is UnauthorizedAccessException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            if (ex is IOException)
            {
                strMsg = ex.Message;
                return FILEACCESSRESULT.ERR_LOCKED;
            }
            strMsg = ex.Message;
            return FILEACCESSRESULT.ERR_UNKNOWN;
        }

        // CSV FILES (GENERAL CONFIGURATION LOCATION, CLUSTER CONFIGURATION LOCATION)
        public static bool BadLineWarning(bool fWarnings, string strLine, int intLineNb, string strTitle, string strMsgModel)
        {
			// Tabs are shown as " | " so the columns stay visible in the message box; strMsgModel
			// receives the line number as {0} and the line as {1}.
			strLine = strLine.Replace(CConfig.SEP_CSVFILE.ToString(), " | ");
			const MessageBoxOptions OPTIONS = MessageBoxOptions.DefaultDesktopOnly;
            DialogResult dlgRes = MessageBox.Show(string.Format(strMsgModel, intLineNb, strLine), strTitle,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                MessageBoxDefaultButton.Button1, OPTIONS);
            // The result depends only on the button pressed: Yes gives true, No gives false.
            fWarnings = (dlgRes == DialogResult.Yes);
            return fWarnings;
        }

        /// <summary>
        /// Stored passwords of the ini file: Base64 of the UTF-8 text. A value that is not Base64
        /// (written by hand) is taken as it stands.
        /// </summary>
        public static string Schluessel(string strIn, bool fEncode)
        {
            // Null or empty gives an empty string in both directions.
            if (string.IsNullOrEmpty(strIn))
            {
                return string.Empty;
            }
            if (fEncode)
            {
                return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strIn));
            }
            try
            {
                // A hand-written value that happens to be valid Base64 is decoded rather than kept
                // as it stands.
                return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strIn));
            }
            catch (FormatException)
            {
                return strIn;
            }
        }

        /// <summary>
        /// Example: a,b&amp;c encodes to a&amp;H2Cb&amp;H26c. Because &amp; is escaped first, a
        /// literal &amp;H2C in the input becomes &amp;H26H2C, and decoding turns that back into
        /// &amp;H2C instead of a comma.
        /// </summary>
        public static string SafeCommaSep(string strIn, bool fEncode)
        {
            if (string.IsNullOrEmpty(strIn))
            {
                return string.Empty;
            }
            //do NOT change sequence - '&' includes ','
            if (fEncode)
            {
                string strOutput = strIn.Replace("&", "&H26");
                return strOutput.Replace(",", "&H2C");
            }
            string strInput = strIn.Replace("&H2C", ",");
            return strInput.Replace("&H26", "&");
        }
        // LOCAL MACHINE SECTION: timestamps used to check for modifications
        public void ParmsChanged()
        {
            // Stores the current DateTime.Now ticks under Options/ParmsChanged, so any instance
            // that calls ParmsChangedGet on the same ini file sees a new value.
            IniReader ini = new IniReader(ConfigIniFile);
            ini.Write("Options", INIPARM_PARMSCHANGED, DateTime.Now.Ticks.ToString());
        }
        public bool ParmsChangedGet()
        {
            IniReader ini = new IniReader(ConfigIniFile);
            string strTimeStamp = ini.ReadString("Options", INIPARM_PARMSCHANGED, string.Empty);
            // The comparison is per instance. A new CConfig takes the current stamp as its
            // baseline in the constructor, so only later writes make this return true.
            if (string.Equals(strTimeStamp, mstrLastConfigModifiedTag))
            {
                return false;    //timestamp has not changed, PMG has read the last updates
            }
            mstrLastConfigModifiedTag = strTimeStamp;
            return true;     //timestamp has changed, PMG has to re-read them
        }

		private const string INIPARM_PARMSCHANGED = "ParmsChanged";

		public string P_RemoteMachineName { get; set; }
        // LOCAL MACHINE SECTION

        public string Get_Localmachine(
            out bool fAlreadyAsService,
            out Nullable<DateTime> datExpiration,
            out string strLicensee,
            out int intNbLicences,
            out bool fAllowOutgoing,
            out bool fAllowRules,
            out bool fAllowSSL,
            out bool fAllowAV,
            out bool fAllowMultitask,
            out string strLicKeyFingerprint,
            out string[] arrIpAddresses)
        {
            IniReader ini = new IniReader(ConfigIniFile);
            // Entry layout: machine name, licence count, service tag, IP list split by ';', flag
            // string, key fingerprint, expiry date, licensee. The defaults below apply when the
            // entry is missing. An entry holding only a name keeps every Allow flag off.
            string strInfo = ini.ReadString("Options", INIPARM_LOCALMACHINE, string.Empty);
            fAlreadyAsService = false;
            datExpiration = null;
            strLicensee = string.Empty;
            intNbLicences = 0;
            fAllowOutgoing = false;
            fAllowRules = false;
            fAllowSSL = false;
            fAllowAV = false;
            fAllowMultitask = false;
            strLicKeyFingerprint = string.Empty;
            arrIpAddresses = null;
            // An absent entry returns an empty machine name, with every output left at the
            // defaults set above.
            if (string.IsNullOrEmpty(strInfo))
            {
                return string.Empty;
            }
            //Machine name
            string strMachineName = CUtil.Token(ref strInfo, ','.ToString());
            // The fields are read in the order Set_Localmachine writes them.
            if (!string.IsNullOrEmpty(strInfo))
            {
                //Nb of licences
                if (!int.TryParse(CUtil.Token(ref strInfo, ','.ToString()), out intNbLicences))
                {
                    intNbLicences = 0;
                }
                //Service is installed
                fAlreadyAsService = string.Equals(SERVICETAG, CUtil.Token(ref strInfo, ','.ToString()), StringComparison.InvariantCultureIgnoreCase);
                //Ip addresses (from version 3.1.1)
                string strIpAddresses = CUtil.Token(ref strInfo, ','.ToString());
                // Each part of the IP field between semicolons becomes one element; an empty field
                // yields a single empty element.
                arrIpAddresses = strIpAddresses.Split(new char[] { ';' });
                //Further information (from 3.4.0)
                string strRules = CUtil.Token(ref strInfo, ','.ToString());
                // An entry with no flag string turns every permission off.
                if (string.IsNullOrEmpty(strRules))
                {
                    fAllowOutgoing = false;
                    fAllowRules = false;
                    fAllowSSL = false;
                    fAllowAV = false;
                    fAllowMultitask = false;
                }
                else
                {
                    // Flags are read by position, and a short string keeps Rules off but turns
                    // SSL, AV and Multitask on. For example, 10 gives Outgoing true, Rules false
                    // and the other three true, while 11000 gives Outgoing and Rules true and the
                    // other three false.
                    fAllowOutgoing = StringToBool(strRules[0]);
                    if (strRules.Length >= 2)
                        fAllowRules = StringToBool(strRules[1]);
                    else
                        fAllowRules = false;
                    if (strRules.Length >= 3)
                        fAllowSSL = StringToBool(strRules[2]);
                    else
                        fAllowSSL = true;
                    if (strRules.Length >= 4)
                        fAllowAV = StringToBool(strRules[3]);
                    else
                        fAllowAV = true;
                    if (strRules.Length >= 5)
                        fAllowMultitask = StringToBool(strRules[4]);
                    else
                        fAllowMultitask = true;
                }
                //License Key Fingerprint
                strLicKeyFingerprint = CUtil.Token(ref strInfo, ','.ToString());
                //Expiration date
                string strExp = CUtil.Token(ref strInfo, ','.ToString());
                if (string.IsNullOrEmpty(strExp))
                {
                    datExpiration = null;
                }
                else
                {
                    // An empty field means no expiration (null), but a field that does not parse
                    // as dd/MM/yyyy becomes DateTime.MaxValue, which does have a value yet never
                    // expires.
                    datExpiration = InternationalDateRead(strExp, false, DateTime.MaxValue);
                }
                //licensee
                strLicensee = CUtil.Token(ref strInfo, ','.ToString());
                // Commas in the licensee are stored as "&comma;" so the comma token split stays
                // aligned.
                strLicensee = strLicensee.Replace(XML_Comma, ','.ToString());
            }
            return strMachineName;
        }

        /// <summary>
        /// Builds the LocalMachine entry in the layout Get_Localmachine reads: this computer's name
        /// (not a parameter), the licence count, the service tag, the local IP addresses joined
        /// with semicolons, five 1/0 flags, the fingerprint, the expiry as dd/MM/yyyy or empty, and
        /// the licensee. All five flags are written, so a reread never falls back to the
        /// short-string defaults.
        /// </summary>
        public void Set_Localmachine(
            Nullable<DateTime> datExpiration, string strLicensee, int intNbLicences,
            bool fAllowOutgoing, bool fAllowRules, bool fAllowSSL, bool fAllowAV, bool fAllowMultitask,
            string strLicKeyFingerprint)
        {
            //from Get_Localmachine() above
            const char SEP_DiskRead = ',';
            const char SEP_ListRead = ';';
            // The tag is always written, so a reread after this call reports the service as
            // already installed.
            string strLocalMachine = Environment.MachineName + SEP_DiskRead + intNbLicences.ToString() + SEP_DiskRead + SERVICETAG;
            //Ip addresses (from version 3.1.1)
            string[] arrIpAddresses = CUtil.IpAddressesForLocalMachine(true, false);
            string strIpAddresses = string.Join(SEP_ListRead.ToString(), arrIpAddresses);
            strLocalMachine += SEP_DiskRead + strIpAddresses;
            //Further information (from 3.4.0)
            strLocalMachine += SEP_DiskRead +
                BoolToString(fAllowOutgoing) + BoolToString(fAllowRules) + BoolToString(fAllowSSL) +
                BoolToString(fAllowAV) + BoolToString(fAllowMultitask);
            // The fingerprint is written without encoding, so it must not contain commas, or the
            // fields after it would shift.
            strLocalMachine += SEP_DiskRead + strLicKeyFingerprint;
            strLocalMachine += SEP_DiskRead + (datExpiration.HasValue ? InternationalDateWrite(datExpiration.Value, false) : string.Empty);
            // strLicensee must not be null; its commas are stored as &comma;, and Get_Localmachine
            // turns them back into commas.
            strLocalMachine += SEP_DiskRead + strLicensee.Replace(SEP_DiskRead.ToString(), XML_Comma);
            IniReader ini = new IniReader(ConfigIniFile);
            ini.Write("Options", INIPARM_LOCALMACHINE, strLocalMachine);
        }

        // SSL and SMTP AUTH helpers: SSLOption is a value with the certificate check as a flag bit.
        public static string SslOptionDisplay(RenroLin.C_SmtpClient.SSLOption enuSsl)
        {
            // Example: SSLImplicit with the check bit gives SSL (certificate checked); any option
            // other than NoSSL and SSLImplicit is labelled STARTTLS.
            RenroLin.C_SmtpClient.SSLOption enuBase = SslOptionWithoutCertifValidation(enuSsl);
            if (enuBase == RenroLin.C_SmtpClient.SSLOption.NoSSL)
            {
                return string.Empty;
            }
            bool fCheck = (enuSsl & RenroLin.C_SmtpClient.SSLOption.SSLCheckCertificate) != 0;
            return (enuBase == RenroLin.C_SmtpClient.SSLOption.SSLImplicit ? "SSL" : "STARTTLS") + (fCheck ? " (certificate checked)" : string.Empty);
        }
        public static RenroLin.C_SmtpClient.SSLOption SslOptionWithoutCertifValidation(RenroLin.C_SmtpClient.SSLOption enuSsl)
        {
            // Clears only the certificate-check bit, leaving the base SSL mode for comparisons.
            return enuSsl & ~RenroLin.C_SmtpClient.SSLOption.SSLCheckCertificate;
        }
        public static int DefaultPort(RenroLin.C_SmtpClient.SSLOption enuSsl, EnumProtocol enuProtocol)
        {
            // The check bit is ignored, so both implicit variants get the secure ports, while
            // STARTTLS and NoSSL both get the plain ones: POP3 uses 995 or 110, SMTP uses 465 or
            // 25.
            bool fImplicit = SslOptionWithoutCertifValidation(enuSsl) == RenroLin.C_SmtpClient.SSLOption.SSLImplicit;
            if (enuProtocol == EnumProtocol.POP3)
            {
                return fImplicit ? 995 : 110;
            }
            return fImplicit ? 465 : 25;
        }
        /// <summary>
        /// No AUTH, or AUTH with the best method the server offers (CRAM-MD5 when allowed), else LOGIN.
        /// </summary>
        public static RenroLin.C_SmtpClient.LannetraSmtpAuthentication BoolToSmtpAuth(bool fAuth, bool? fUseCramMd5IfAvail = null)
        {
            if (!fAuth)
            {
                return RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None;
            }
            // Only an explicit false selects Login; null or true selects Auto.
            return fUseCramMd5IfAvail == false ? RenroLin.C_SmtpClient.LannetraSmtpAuthentication.Login : RenroLin.C_SmtpClient.LannetraSmtpAuthentication.Auto;
        }
        public static bool SmtpAuthToBool(RenroLin.C_SmtpClient.LannetraSmtpAuthentication enuAuth)
        {
            // Login and Auto both map to true, so a round trip through BoolToSmtpAuth does not
            // keep the difference between them.
            return enuAuth != RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None && enuAuth != RenroLin.C_SmtpClient.LannetraSmtpAuthentication.Unknown;
        }
	}//END CConfig
}//END NAMESPACE
