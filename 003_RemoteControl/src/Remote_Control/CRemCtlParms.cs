using System;
using System.Windows.Forms;
using System.Net;
using System.Net.Sockets;

using TalneFen;
using GenUtilC;
using Microsoft.Win32;

namespace Remote_Control
{
    /// <summary>
    /// Holds the remote control settings. The constructor reads them from HKCU under
    /// REMCONTROL_REG_KEY, taking the host from the command line when one is given. MParmsToReg
    /// writes back only the values that changed.
    /// </summary>
    public class CRemCtlParms
    {
        private const string SPECIALSECTION = "BELBEDOR MailGate";
        public const string PMG_REG_KEY = @"Software\Belbedor\BELBEDOR MailGate";
        private const string REMCONTROL_REG_KEY = @"Software\Belbedor\BELBEDOR MailGate\Remotecontrol";
        private const string ONE      = "1";
        private const string ZERO     = "0";
        private const string REMCONTROL_MACHINE_VALUE = "Communication Task running on";
        private const string REMCONTROL_SysTray       = "Put icon in SysTray";
        private const string REGPARM_UI_LangID        = "UI Language";
        private const string REGPARM_CloseMinimizes   = "Close button minimizes";
        private const string REGPARM_MaxLines         = "MaxLinesPerPage";

        public const string LOCALHOST_Name = "localhost";
        /// <summary>
        /// True when the host came from the command line. MParmsToReg then leaves the stored host
        /// alone, so a one-off host never replaces the saved one.
        /// </summary>
        private bool        mfGotHostFromCmdLine;

        // Initialize the parameters. We will always write the parameters back 
        // to the registry when leaving the program.
        public CRemCtlParms(string strPmgServiceAddrFromCmdLine, 
                            bool   fStartSession, 
                            bool   fExitAuto)
        {
            // Did the user pass in a server name on the command line?
            // Otherwise read the server name from the registry
            if (String.IsNullOrEmpty(strPmgServiceAddrFromCmdLine))
            {
                // Empty string; get value of Communication Task Server 
                // PMG Service address from registry
                PHost = GetRegValue2x(REMCONTROL_MACHINE_VALUE,
                                      string.Empty   // strDefault
                                      );
            }
            else
            {
                PHost = strPmgServiceAddrFromCmdLine;
                mfGotHostFromCmdLine = true;
            }

            // Always listen on 31754
            PStartSession = fStartSession;
            PExitAuto     = fExitAuto;
            PPort         = 31754;

            // An empty result means the value is missing or empty, and the next step takes that as
            // a first start.
            string strSysTray = GetRegValue2x(REMCONTROL_SysTray,
                                              string.Empty   // strDefault
                                              );

            // First start and not on the comm task PC? Show the preferences
            PShowPreferences = String.IsNullOrEmpty(strSysTray) && 
                               !CUtil.RunsOnCommtaskMachine(string.Empty,  // hostname
                                                            "PMailGat.exe"
                                                            );

            // Must run after PShowPreferences is set, because it overwrites the empty marker that
            // test relies on.
            if (String.IsNullOrEmpty(strSysTray))
            {
                // With no stored value, the icon setting defaults to on.
                strSysTray = ONE;
            }

            // Only the exact text "1" counts as true; any other stored text gives false.
            PInTaskbar = String.Equals(ONE,
                                       strSysTray
                                       );

            // A missing value reads as "0", so the close button does not minimize until the user
            // turns it on.
            PCloseMinimizes = String.Equals(ONE,
                                            GetRegValue2x(REGPARM_CloseMinimizes,  ZERO)
                                            );   

            // Clamped to 2500..25000. For example, a stored 100 becomes 2500 and 40000 becomes
            // 25000; a missing value gives 2500.
            PMaxLines = GetRegValue2x(REGPARM_MaxLines, 2500 /*intDefault*/);
            if (PMaxLines > 25000)
            {
                PMaxLines = 25000;
            }
            if (PMaxLines < 2500)
            {
                PMaxLines = 2500;
            }
            P_UI_Language = CConfig.StringToLangId(GetRegValue2x(REGPARM_UI_LangID,
                                                                 string.Empty  // strDefault
                                                                 ));

            PDebug = false;
        }

        public bool PStartSession
        {
            get;
            set;
        }
        public bool PExitAuto
        {
            get;
            private set;
        }
        public string PHost
        {
            get;
            set;
        }
        public int PPort
        {
            get;
            set;
        }
        public bool PInTaskbar
        {
            get;
            set;
        }
        public bool PCloseMinimizes
        {
            get;
            set;
        }
        public int PMaxLines
        {
            get;
            set;
        }
        public CConfig.LangID P_UI_Language
        {
            get;
            set;
        }
        public bool PDebug
        {
            get;
            private set;
        }
        // Should the preferences dialog be shown at startup?
        // Show the preferences dialog if
        // - the registry entry "Put icon in SysTray" does not exist, and
        // - the application does not run on the comm task PC
        public bool PShowPreferences
        {
            get;
            set;
        }

        // If any parameters have changed, rewrite them to the registry.
        // With fAlert set, only the first problem writing to the registry is reported.
        public void MParmsToReg(bool fAlert)
        {
            // A host given on the command line is never saved.
            if (!mfGotHostFromCmdLine)
            {
                SetRegValue2x(REMCONTROL_MACHINE_VALUE,
                              PHost,
                              string.Empty,  // strDefault
                              ref fAlert
                              );
            }
            // Each default here only stands in for a missing value in the compare inside
            // SetRegValue2x. For example, a missing "Put icon in SysTray" compares "" with the
            // new value, so it is always written.
            SetRegValue2x(REMCONTROL_SysTray,
                          PInTaskbar     ? ONE : ZERO,
                          string.Empty,   // strDefault
                          ref fAlert
                          );
            SetRegValue2x(REGPARM_CloseMinimizes,
                          PCloseMinimizes  ? ONE : ZERO,
                          string.Empty,  // strDefault
                          ref fAlert
                          );
            // The compare default 0 is below the 2500 minimum the constructor enforces, so a
            // clamped value with nothing stored always gets written.
            SetRegValue2x(REGPARM_MaxLines,
                          PMaxLines,
                          0,  // intDefault
                          ref fAlert
                          );
            SetRegValue2x(REGPARM_UI_LangID,
                          CConfig.LangIdToString(P_UI_Language),
                          string.Empty, // strDefault
                          ref fAlert
                          );
        }

        // *************************************
        // Get the remote control listen address from the ini file
        // *************************************
        public static string GetRemctlListenAddr()
        {
            CConfig        cfg = new CConfig(string.Empty,  // strDummyPathThatWillNeverExist,
                                             string.Empty,  // strCallerDir,
                                             PMG_REG_KEY,
                                             false          // writable
                                             );
            IniReader        ini = new IniReader(cfg.ConfigIniFile);
    
            // GetCorrectLocalhostAddress takes an empty result to mean no listen address is
            // configured.
            return ini.ReadString("Options",
                                  "Listen for Remote Control on",
                                  string.Empty   // strDefault
                                  );
        }
        /// <summary>
        /// Resolves strHost to its first IPv4 address. Both error strings are format patterns:
        /// errDnsResolutionError gets the lookup exception's message as {0}, and errNoIpv4 gets the
        /// host name actually looked up as {0}. Each failure throws a plain Exception with that
        /// text.
        /// </summary>
        public static IPAddress GetIpAddressForHost(string strHost,
                                                    string errDnsResolutionError,
                                                    string errNoIpv4)
        {
            // An empty host or "localhost" becomes the ini listen address when one is set, so the
            // lookup targets the address the service listens on.
            strHost = GetCorrectLocalhostAddress(strHost);
            IPAddress[] IPaddrs;
            try
            {
                IPaddrs = Dns.GetHostAddresses(strHost);
            }
            catch (Exception eh)
            {
                throw new Exception(String.Format(errDnsResolutionError,
                                                  eh.Message
                                                  )
                                    );
            }
            // The first IPv4 address in the order DNS returns wins; IPv6 addresses are skipped.
            IPAddress IPaddr = null;
            // Only IPv4 for now
            foreach (IPAddress thisIP in IPaddrs)
            {
                if (thisIP.AddressFamily == AddressFamily.InterNetwork)
                {
                    IPaddr = thisIP;
                    break;
                }
            }
            if (IPaddr == null)
            {
                // We did not find any IPv4 address
                throw new Exception(String.Format(errNoIpv4,
                                                  strHost
                                                  )
                                    );
            }
            return IPaddr;
        }

        /// <summary>
        /// Maps null, empty or any casing of "localhost" (for example "LocalHost") to the ini
        /// listen address, or to "localhost" if none is configured. Any other name passes through
        /// unchanged.
        /// </summary>
        private static string GetCorrectLocalhostAddress(string strHost)
        {
            if (String.IsNullOrEmpty(strHost) || 
                String.Equals(strHost,
                              LOCALHOST_Name,
                              StringComparison.InvariantCultureIgnoreCase
                              )
                )
            {
                string strListenAddr = GetRemctlListenAddr();
                // Was there a "listen for remotecontrol on" in the ini file?
                if (!String.IsNullOrEmpty(strListenAddr))
                {
                    return strListenAddr;
                }
                return LOCALHOST_Name;
            }
            return strHost;
        }

        // ***********************************
        // Reg entries remotecontrol
        // ***********************************
        private string GetRegValue(RegistryKey hkey,
                                   string      strSubkey,
                                   string      strValueName,
                                   string      strDefault)
        {
            RegistryKey key = hkey.OpenSubKey(strSubkey,
                                              false  // writable 
                                              );
            if (key == null)
            {
                return strDefault;
            }
            // A missing value gives strDefault. A value stored as a non-string kind gives null
            // through the "as" cast.
            return key.GetValue(strValueName,
                                strDefault) as string;
        }
        private int GetRegValue(RegistryKey hkey,
                                string      strSubkey,
                                string      strValueName,
                                int         intDefault)
        {
            RegistryKey key = hkey.OpenSubKey(strSubkey,
                                              false  // writable 
                                              );
            if (key == null)
            {
                return intDefault;
            }
            // The stored value must be a DWORD; unboxing any other kind to int throws
            // InvalidCastException.
            return (int) key.GetValue(strValueName,
                                      intDefault);
        }
        // Get string value from registry
        private string GetRegValue2x(string strValueName,
                                     string strDefault)
        {
            string strReturn = GetRegValue(Registry.CurrentUser,
                                           REMCONTROL_REG_KEY,
                                           strValueName,
                                           strDefault);
            return strReturn;
        }
        // Get int value from registry
        private int GetRegValue2x(string strValueName,
                                  int intDefault)
        {
            int intReturn = GetRegValue(Registry.CurrentUser,
                                        REMCONTROL_REG_KEY,
                                        strValueName,
                                        intDefault);
            return intReturn;
        }

        // Write string into registry. 
        private bool SetRegValue(RegistryKey hkey,
                                 string      strSubkey,
                                 string      strValueName,
                                 string      strValue)
        {
            RegistryKey key;
            // Opens the subkey writable and creates it when absent. Any exception while opening,
            // creating or writing returns false instead of propagating.
            try
            {
                key = hkey.OpenSubKey(strSubkey,
                                      true   // writable
                                      );
                if (key == null)
                {
                    // It didn't exist; create it.
                    key = hkey.CreateSubKey(strSubkey);
                }
            }
            catch (Exception)
            {
                return false;
            }

            try
            {
                // Without a value kind, a string is stored as REG_SZ.
                key.SetValue(strValueName, strValue);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        // Write DWORD value (int) into registry. 
        private bool SetRegValue(RegistryKey hkey,
                                 string      strSubkey,
                                 string      strValueName,
                                 int         intValue)
        {
            RegistryKey key;
            try
            {
                key = hkey.OpenSubKey(strSubkey,
                                      true   // writable
                                      );
                if (key == null)
                {
                    // It didn't exist; create it.
                    key = hkey.CreateSubKey(strSubkey);
                }
            }
            catch (Exception)
            {
                return false;
            }

            try
            {
                // Written as REG_DWORD so that the int unboxing in GetRegValue can read it back.
                key.SetValue(strValueName,
                             intValue,
                             RegistryValueKind.DWord);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Writes only when the current value differs from strValue, using an ordinal,
        /// case-sensitive compare and reading with strDefault in place of a missing value. fAlert
        /// is shared across calls: after the first failure it turns false, so later failures in the
        /// same MParmsToReg run stay silent. A caller passing false gets no message at all.
        /// </summary>
        private void SetRegValue2x(string strValueName, 
                                   string strValue,
                                   string strDefault,
                                   ref bool fAlert)
        {
            bool fOkay = false;
            string strOldRegValue = GetRegValue2x(strValueName,
                                                  strDefault);
            if (String.Equals(strOldRegValue,
                              strValue))
            {
                // The value in the registry is the same as we want; don't change
                fOkay = true;
            }
            else
            {
                // Write the new value
                fOkay = SetRegValue(Registry.CurrentUser,
                                    REMCONTROL_REG_KEY,
                                    strValueName,
                                    strValue
                                    );
            }

            // Do we have an error writing the registry value?
            if (!fOkay)
            {
                // Only display 1 "cannot write" message even if there are more problems
                if (fAlert)
                {
                    AutoClosingMessageBox.Show("Error writing paramter value to registry: HKCU/" + strValueName,
                                               "Save parameters", // caption
                                               MessageBoxIcon.Error,
                                               30 // intTimout  
                                               );
                    fAlert = false;
                }
            }
        }
        // OVERLOAD with integer value
        private void SetRegValue2x(string strValueName, 
                                   int    intValue,
                                   int    intDefault,
                                   ref bool fAlert)
        {
            // Same rules as the string overload, but with an int compare and a DWORD write.
            bool fOkay = false;
            int intOldRegValue = GetRegValue2x(strValueName,
                                               intDefault);
            if (intOldRegValue == intValue)
            {
                // The value in the registry is the same as we want; don't change
                fOkay = true;
            }
            else
            {
                // Write the new value
                fOkay = SetRegValue(Registry.CurrentUser,
                                    REMCONTROL_REG_KEY,
                                    strValueName,
                                    intValue
                                    );
            }

            // Do we have an error writing the registry value?
            if (!fOkay)
            {
                // Only display 1 "cannot write" message even if there are more problems
                if (fAlert)
                {
                    AutoClosingMessageBox.Show("Error writing paramter value to registry: HKCU/" + strValueName,
                                               "Save parameters", // caption
                                               MessageBoxIcon.Error,
                                               30 // intTimout  
                                               );
                    fAlert = false;
                }
            }
        }
    }
}
