using System;
using System.IO;
using Microsoft.Win32;
using GenUtilC;

namespace GenUtilB
{
    /// <summary>Licence of a product: where it is read from, and the values every licence has.</summary>
    public class C_License
    {
        public enum GetLicenseFrom { Registry, AppPath, FromFile, FromText }

        public enum EnumLicCompany { BELBEDOR }

        /// <summary>Result of the last key read: no key, wrong file format (ECOdeTyp), key refused.</summary>
        public enum EnumLicErrCode { ECOdeOK, ECOdeNoKey, ECOdeTyp, ECOdeRefused }

        public const string CONST_Never = "never";
        public const string CONST_NoLimit = "no limit";

        /// <summary>Registry key of the products; key name in a licence file; licence file in the program folder.</summary>
        protected const string REG_Company = @"SOFTWARE\Belbedor\";
        protected const string INI_LicKey = "LICSTR";
        protected const string LicenceFileName = "license.ini";

        /// <summary>Number of POP3 accounts and recipients allowed; 0 means no limit.</summary>
        public int P_NombreLicences { get; set; }
    }

    /// <summary>
    /// The gateway's licence. The format of the licence keys is not part of this code, so no key can
    /// be checked: every key that is read (registry, licence file, pasted text) is refused with the
    /// reason in P_strErrMsg, P_LicenseOK stays false and the options stay off. Only a caller
    /// that holds the values from elsewhere (the ini of a remote machine, a test) sets the options.
    /// </summary>
    public class CLicensePmg : C_License
    {
        private const string PRODUCT = "BELBEDOR MailGate";
        private const string REG_ActVal = "ActVal";
        private string mstrFingerPrintOnRemote;

        public bool P_LicenseOK { get; private set; }
        public bool PInitResult { get; private set; }
        public string P_strErrMsg { get; private set; } = "No licence key has been loaded.";
        public EnumLicErrCode P_enumErrCode { get; private set; } = EnumLicErrCode.ECOdeNoKey;
        public EnumLicCompany P_enumCompany { get; set; } = EnumLicCompany.BELBEDOR;
        public string P_strSection { get; set; } = PRODUCT;
        /// <summary>Raw licence code.</summary>
        public string P_strLCode { get; set; } = string.Empty;
        public string P_Proprio { get; set; } = string.Empty;
        /// <summary>DateTime.MinValue: never expires.</summary>
        public DateTime P_datExpiration { get; set; } = DateTime.MinValue;
        public bool P_Expires { get { return P_datExpiration != DateTime.MinValue; } }

        public bool P_AllowOutgoing { get; set; }
        public bool P_AllowRules { get; set; }
        public bool P_AllowSSL { get; set; }
        public bool P_AllowVCheck { get; set; }
        public bool P_AllowMultitask { get; set; }

        /// <summary>Fingerprint of an accepted key (or the one a remote machine reported); empty without one.</summary>
        public string P_LicenseFingerPrintV2
        {
            get
            {
                if (!string.IsNullOrEmpty(mstrFingerPrintOnRemote)) return mstrFingerPrintOnRemote;
                if (!P_LicenseOK) return string.Empty;
                using (var sha = System.Security.Cryptography.SHA256.Create())
                    return BitConverter.ToString(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(P_strLCode))).Replace("-", string.Empty).Substring(0, 16);
            }
        }

        public string P_LicenseFingerPrintV2_OnRemote { set { mstrFingerPrintOnRemote = value; } }

        /// <summary>Short form of an accepted key for the Received: header; empty without one.</summary>
        public string P_ShortLicKey
        {
            get { return P_LicenseOK && P_strLCode.Length > 0 ? " " + P_LicenseFingerPrintV2.Substring(0, 6) : string.Empty; }
        }

        /// <summary>The licensed options, for display (after M_AnalyzeExtra).</summary>
        public string P_OptionsLabel { get; private set; } = string.Empty;

        /// <summary>Loads the licence from the registry (HKLM, then HKCU) or from the licence file in the program folder.</summary>
        public void M_Init(GetLicenseFrom source, bool fSilent)
        {
            string strKey = null;
            if (source == GetLicenseFrom.AppPath)
            {
                strKey = ReadKeyFromFile(Path.Combine(CUtil.AppPath(), LicenceFileName), P_strSection);
            }
            else
            {
                strKey = CUtil.GetRegValue(Registry.LocalMachine, REG_Company + P_strSection, INI_LicKey, null)
                      ?? CUtil.GetRegValue(Registry.CurrentUser, REG_Company + P_strSection, INI_LicKey, null);
                if (strKey == null) Refuse(EnumLicErrCode.ECOdeNoKey, "No licence key is installed for " + P_strSection + ".");
            }
            CheckKey(strKey);
            PInitResult = P_LicenseOK;
        }

        /// <summary>Reads a key from a licence file (section strSection) or from P_strLCode, and checks it.</summary>
        public void M_NichtMogeln(GetLicenseFrom source, string strFile, string strSection, int intProductCode, bool fSilent)
        {
            string strKey;
            if (source == GetLicenseFrom.FromText)
            {
                strKey = P_strLCode;
                if (string.IsNullOrEmpty(strKey)) Refuse(EnumLicErrCode.ECOdeNoKey, "No licence key was given.");
            }
            else
            {
                strKey = ReadKeyFromFile(strFile, strSection);
            }
            CheckKey(strKey);
        }

        /// <summary>Labels the licensed options (all off after a refused key) for P_OptionsLabel.</summary>
        public void M_AnalyzeExtra()
        {
            var lst = new System.Collections.Generic.List<string>();
            if (P_AllowOutgoing) lst.Add("outgoing mail");
            if (P_AllowRules) lst.Add("rules");
            if (P_AllowSSL) lst.Add("SSL");
            if (P_AllowVCheck) lst.Add("virus check");
            if (P_AllowMultitask) lst.Add("multitasking");
            P_OptionsLabel = lst.Count == 0 ? "none" : string.Join(", ", lst);
        }

        /// <summary>True if the key allows this version: never without an accepted key.</summary>
        public bool M_LicKeyValid()
        {
            return P_LicenseOK;
        }

        /// <summary>Stores an accepted key in the registry; a refused key is not stored.</summary>
        public bool M_UpdateLicenceReg()
        {
            if (!P_LicenseOK)
            {
                P_strErrMsg = "The licence key was refused and is not stored.";
                return false;
            }
            try
            {
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(REG_Company + P_strSection))
                    key.SetValue(INI_LicKey, P_strLCode);
                return true;
            }
            catch (Exception ex)
            {
                P_strErrMsg = ex.Message;
                return false;
            }
        }

        /// <summary>Writes the activation value of the product; true when written.</summary>
        public static bool M_SchrActVal(bool fActivated)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(REG_Company + PRODUCT))
                    key.SetValue(REG_ActVal, fActivated ? 1 : 0);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>The activation value of the product; fDefault when none was written.</summary>
        public static bool M_ActVal(bool fDefault)
        {
            string strValue = CUtil.GetRegValue(Registry.CurrentUser, REG_Company + PRODUCT, REG_ActVal, null);
            return strValue == null ? fDefault : strValue != "0";
        }

        /// <summary>
        /// Orders a trial key from the licence server. The server here is the stand-in in
        /// stubs/LicenceServer, which always refuses; strErrMsg then holds its answer.
        /// </summary>
        public static bool EinbauZumAusprob(string strProduct, int intProductCode, ref string strErrMsg)
        {
            var oServer = new LicenceServer.CLicenceServer();
            if (oServer.OrderTrialKey(strProduct, intProductCode, Environment.MachineName, out string strReply))
                return true;
            strErrMsg = strReply;
            return false;
        }

        private string ReadKeyFromFile(string strFile, string strSection)
        {
            if (string.IsNullOrEmpty(strFile) || !File.Exists(strFile))
            {
                Refuse(EnumLicErrCode.ECOdeNoKey, "The licence file " + strFile + " was not found.");
                return null;
            }
            string strKey = new IniReader(strFile).ReadString(strSection, INI_LicKey, null);
            if (strKey == null)
                Refuse(EnumLicErrCode.ECOdeTyp, string.Format("The licence file {0} holds no key for {1}.", strFile, strSection));
            return strKey;
        }

        /// <summary>
        /// Checks a key that was read. Its format is not known to this build, so a key is always
        /// refused; no key leaves the reason that reading gave.
        /// </summary>
        private void CheckKey(string strKey)
        {
            if (strKey == null) return;
            P_strLCode = strKey;
            Refuse(EnumLicErrCode.ECOdeRefused, "The licence key is not valid for " + P_strSection + ".");
        }

        private void Refuse(EnumLicErrCode code, string strMsg)
        {
            P_enumErrCode = code;
            P_strErrMsg = strMsg;
            P_LicenseOK = false;
            PInitResult = false;
            P_Proprio = string.Empty;
            P_datExpiration = DateTime.MinValue;
            P_AllowOutgoing = P_AllowRules = P_AllowSSL = P_AllowVCheck = P_AllowMultitask = false;
        }
    }

    /// <summary>
    /// Support contract of a product. The contract code is kept in the registry; its format is not
    /// part of this code, so a stored code is shown but never counts as a valid contract.
    /// </summary>
    public class CProductSupport
    {
        private const string REG_SupportId = "SupportContract";
        private readonly string mstrProduct;

        public CProductSupport(string strProduct)
        {
            mstrProduct = strProduct;
        }

        public string P_strProductSupportIdFromReg { get; private set; } = string.Empty;
        public string P_ShowContractSupportID { get { return P_strProductSupportIdFromReg; } }
        public bool P_IsValid { get; private set; }
        public bool P_IsExpired { get; private set; }
        /// <summary>Expiry date of a valid contract as text; empty without one.</summary>
        public string P_ExpirationLabel { get; private set; } = string.Empty;

        /// <summary>Loads the stored contract.</summary>
        public void M_AboutSupport()
        {
            P_strProductSupportIdFromReg = CUtil.GetRegValue(Registry.CurrentUser, @"SOFTWARE\Belbedor\" + mstrProduct, REG_SupportId, string.Empty);
            P_IsValid = false;
            P_IsExpired = false;
            P_ExpirationLabel = string.Empty;
        }

        /// <summary>Contract code of a licence file (key SUPPORT in the product's section), or "".</summary>
        public string M_GetCodeFromIniFile(string strFile)
        {
            if (string.IsNullOrEmpty(strFile) || !File.Exists(strFile)) return string.Empty;
            return new IniReader(strFile).ReadString(mstrProduct, "SUPPORT", string.Empty);
        }

        /// <summary>Stores the contract code.</summary>
        public void M_UpdateAboutSupport(string strCode)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\Belbedor\" + mstrProduct))
                key.SetValue(REG_SupportId, strCode ?? string.Empty);
        }
    }

    /// <summary>Small WinForms helpers.</summary>
    public static class C_Util
    {
        private const int EM_SETCUEBANNER = 0x1501;

        /// <summary>Grey hint in an empty text box (Windows; Mono's TextBox has no cue banner).</summary>
        public static void SetCueText(System.Windows.Forms.TextBox box, string strCue)
        {
            if (CUtil.IsWindows) NativeMethods.SendMessage(box.Handle, EM_SETCUEBANNER, (IntPtr)1, strCue);
        }
    }
}
