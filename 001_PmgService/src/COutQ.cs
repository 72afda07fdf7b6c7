using System;
using System.Diagnostics;
using System.Net;
using ConfigProg;
using GenUtilC;
using LannoLix;
using TalneFen;
using AsyncClientServerLib.Message;
using Pmg.Service.Properties;

namespace Pmg.Service
{
    /// <summary>
    /// The SMTP listener for outgoing mail: the internal mail server hands its outgoing messages to
    /// LannoLix.CSmtpServer on the configured address and port ([Outgoing mail] listen address and
    /// port), and each message received is put into the out-queue.
    /// (A first, minimal form written with the service's build; the out-queue's own work is issue 7's.)
    /// </summary>
    public class COutQ
    {
        private CServiceHost moServiceHost;
        private CPmgConfig moPmgConfig;
        private CSmtpServer moSmtpServer;
        private IPAddress mListenOnAddr;
        private int mintListenOnPort;

        public COutQ(CServiceHost oServiceHost, CPmgConfig oPmgConfig, out bool fServerListening)
        {
            moServiceHost = oServiceHost;
            moPmgConfig = oPmgConfig;
            fServerListening = MStartServer();
        }

        private bool MStartServer()
        {
            COutgoing oOutgoing = moPmgConfig.POutgoing;
            mintListenOnPort = oOutgoing.P_intListenOnPort;
            string strListenOn = oOutgoing.P_strListenOn;
            try
            {
                mListenOnAddr = string.IsNullOrEmpty(strListenOn) ? IPAddress.Any : IPAddress.Parse(strListenOn);
                moSmtpServer = new CSmtpServer(new CSmtpClientConnParms(oOutgoing));
                moSmtpServer.EMailFromReceived += moSmtpServer_EMailFromReceived;
                moSmtpServer.EMessageReceived += moSmtpServer_EMessageReceived;
                moSmtpServer.MServerStart(mListenOnAddr, mintListenOnPort);
                AddToLog(string.Format(Resources.SMTP_Queue_ConnectionWillBeAccepted, strListenOn + ":" + mintListenOnPort), PmgServiceMessage.MessageStyle.Normal);
                return true;
            }
            catch (Exception ex)
            {
                CServiceHost.WriteToConsoleOrEventlog(
                    string.Format("Cannot listen for outgoing mail on {0}:{1}: {2}", strListenOn, mintListenOnPort, CUtil.RemoveAllCrLf(ex.Message)),
                    false,
                    EventLogEntryType.Error,
                    CServiceHost.EVENTLOG_GENERAL_PROBLEM);
                moSmtpServer = null;
                return false;
            }
        }

        public bool MIpAddressOrPortChanged()
        {
            string strListenOn = moPmgConfig.POutgoing.P_strListenOn;
            IPAddress addr;
            if (!string.IsNullOrEmpty(strListenOn) && !IPAddress.TryParse(strListenOn, out addr))
                return true;
            addr = string.IsNullOrEmpty(strListenOn) ? IPAddress.Any : IPAddress.Parse(strListenOn);
            return !addr.Equals(mListenOnAddr) || moPmgConfig.POutgoing.P_intListenOnPort != mintListenOnPort;
        }

        public void MStopServer()
        {
            if (moSmtpServer != null)
                moSmtpServer.MServerStop(false);
            moSmtpServer = null;
        }

        /// <summary>
        /// The listener reads the outgoing settings on each connection, so there is nothing to
        /// rebind here; an address or port change restarts it (CServiceHost.QOutgoingCheckForPortChange).
        /// </summary>
        public void MUpdateParms()
        {
        }

        /// <summary>
        /// True when the sender is one of the known SMTP addresses.
        /// </summary>
        public static bool MValidateSender(CSmtpAddresses oSmtpAddresses, string strSender)
        {
            return oSmtpAddresses != null && !string.IsNullOrEmpty(strSender) && oSmtpAddresses.FindItem(strSender) != null;
        }

        private void moSmtpServer_EMailFromReceived(CSmtpServer sender, int intClientIndex, string strOrig, int intSize, out bool fAccept, out CSmtpServer.MsgRefusedReason enumReason, out int intMaxSize)
        {
            fAccept = true;
            enumReason = CSmtpServer.MsgRefusedReason.Undefined;
            intMaxSize = 0;
        }

        private void moSmtpServer_EMessageReceived(CSmtpServer sender, int intClientIndex, COblavikSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued)
        {
            moPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.MAdd(oSmtpMsg);
            moPmgConfig.PServiceData.POutgoingTemp.PPriorityNormalReceived = true;
            moServiceHost.MWriteOutQXML(false);
            AddToLog(string.Format(Resources.OUTQ_MailFrom, oSmtpMsg.P_MailFrom, oSmtpMsg.P_SizeToString), PmgServiceMessage.MessageStyle.Normal);
            fSuccessfullyQueued = true;
        }

        private void AddToLog(string strMsg, PmgServiceMessage.MessageStyle messStyle)
        {
            moServiceHost.MAddToLog(this, PmgServiceMessage.MsgType.OutQueueLog, 0, strMsg, false, messStyle);
        }
    }
}
