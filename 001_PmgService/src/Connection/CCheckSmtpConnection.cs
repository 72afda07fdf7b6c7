using System;
using ConfigProg;
using GenUtilC;
using RenroLin;
using TalneFen;

namespace Pmg.Service.Connection
{
    /// <summary>
    /// Tries the SMTP connection to the internal mail server before a download session starts:
    /// connects (with SSL and login as configured), reads the maximum message size the server
    /// advertises, and disconnects.
    /// </summary>
    public class CCheckSmtpConnection
    {
        private const int TIMEOUT_Connect_secs = 60;
        private CPmgConfig moPmgConfig;

        public CCheckSmtpConnection(CPmgConfig oPmgConfig)
        {
            moPmgConfig = oPmgConfig;
        }

        /// <summary>
        /// True when the server accepted the connection. intMaxMsgSize is the size limit it
        /// advertises (SIZE), 0 or less when it names none.
        /// </summary>
        public bool MCheckToInternalMailServer(out string strErrMessage, out int intMaxMsgSize)
        {
            intMaxMsgSize = 0;
            CInternalMailServer oMailServer = moPmgConfig.PInternalMailServer;
            try
            {
                C_SmtpClient oSmtpClient = new C_SmtpClient();
                CRebexSync oSync = new CRebexSync(oSmtpClient);
                string strLoginMethod;
                if (!oSync.M_Connect(
                        CInetMail.GetFQDN(),
                        oMailServer.P_strSendIncomingTo,
                        oMailServer.P_intSendIncomingToPort,
                        oMailServer.P_enumUseSSL,
                        oMailServer.P_strSmtpLogin,
                        oMailServer.P_strSmtpPwd,
                        oMailServer.P_enumSmtpAuth,
                        TIMEOUT_Connect_secs,
                        out strLoginMethod,
                        out strErrMessage))
                {
                    return false;
                }
                intMaxMsgSize = oSmtpClient.PintMaxMessageSize;
                string strDisconnectMsg;
                oSync.M_Disconnect(out strDisconnectMsg);
                strErrMessage = string.Empty;
                return true;
            }
            catch (Exception ex)
            {
                strErrMessage = CUtil.RemoveAllCrLf(ex.Message);
                return false;
            }
        }
    }
}
