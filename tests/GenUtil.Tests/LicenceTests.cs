/*
 * Checks that CLicensePmg refuses each licence source tried here, a licence file, the trial order
 * and a stored licence, and that after a refusal no option is granted.
 */
using System;
using System.IO;
using GenUtilB;
using Xunit;

namespace GenUtil.Tests
{
    public class LicenceTests
    {
        private static void AssertRefused(CLicensePmg oLic)
        {
            Assert.False(oLic.P_LicenseOK);
            Assert.False(oLic.M_LicKeyValid());
            Assert.False(string.IsNullOrEmpty(oLic.P_strErrMsg));
            // A refused licence grants none of these five options and leaves the short key empty.
            Assert.False(oLic.P_AllowOutgoing || oLic.P_AllowRules || oLic.P_AllowSSL || oLic.P_AllowVCheck || oLic.P_AllowMultitask);
            Assert.Equal(string.Empty, oLic.P_ShortLicKey);
        }

        [Fact]
        public void LicenceFileIsRefusedAndAWrongFormatAsksForTheOldSection()
        {
            string strFile = Path.Combine(Path.GetTempPath(), "lic_" + Guid.NewGuid().ToString("N") + ".ini");
            try
            {
                File.WriteAllText(strFile, "[OctoMailGate]\r\nLICSTR=ABCDEF-123456\r\n");
                var oLic = new CLicensePmg();
                // The name passed does not match the file's section, which yields a type error
                // code rather than a refusal.
                oLic.M_NichtMogeln(C_License.GetLicenseFrom.FromFile, strFile, "BELBEDOR MailGate", 900, false);
                Assert.Equal(C_License.EnumLicErrCode.ECOdeTyp, oLic.P_enumErrCode);
                // Called again with the file's own section name and the last argument true, the
                // key is refused outright.
                oLic.M_NichtMogeln(C_License.GetLicenseFrom.FromFile, strFile, "OctoMailGate", 900, true);
                Assert.Equal(C_License.EnumLicErrCode.ECOdeRefused, oLic.P_enumErrCode);
                AssertRefused(oLic);
            }
            finally
            {
                File.Delete(strFile);
            }
        }

        [Fact]
        public void TrialOrderAndStoredLicenceAreRefused()
        {
            string strErr = string.Empty;
            // The trial call fails and reports the refusal through strErr.
            Assert.False(CLicensePmg.EinbauZumAusprob("BELBEDOR MailGate", 900, ref strErr));
            Assert.Contains("refused", strErr);

            var oLic = new CLicensePmg();
            // Reading from the registry fails, as PInitResult shows, and leaves the object
            // refused.
            oLic.M_Init(C_License.GetLicenseFrom.Registry, false);
            Assert.False(oLic.PInitResult);
            AssertRefused(oLic);
        }
    }
}
