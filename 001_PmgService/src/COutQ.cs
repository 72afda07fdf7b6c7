using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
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
    /// LannoLix.CSmtpServer on the configured address and port ([Outgoing mail] "Listen on IP
    /// address" and "Listen for outgoing mail on port"); each message received is saved in the
    /// queue folder by the server and listed here in the out-queue, which the dequeuers send.
    /// </summary>
    public class COutQ
    {
        private CServiceHost moServiceHost;
        private CPmgConfig moPmgConfig;
        private CSmtpServer moSmtpServer;
        private CSmtpClientConnParms moParms;
        private IPAddress mListenOnAddr;
        private int mintListenOnPort;
        /// <summary>The address of each client by its index (1, 2, or 3 beyond the server's limit).</summary>
        private string[] marrClientAddr = new string[4];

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
                moParms = new CSmtpClientConnParms(oOutgoing) { P_fSaveToDisk = true };
                MUpdateParms();
                moSmtpServer = new CSmtpServer(moParms);
                moSmtpServer.ESMTPConnectionRequest += moSmtpServer_ESMTPConnectionRequest;
                moSmtpServer.ESMTPConnectionClosed += moSmtpServer_ESMTPConnectionClosed;
                moSmtpServer.ESMTPError += moSmtpServer_ESMTPError;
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
        /// Each connection reads the server's parameters, so the refreshed settings (size limit,
        /// priority header, trace) apply from the next connection; an address or port change
        /// restarts the listener instead (CServiceHost.QOutgoingCheckForPortChange).
        /// </summary>
        public void MUpdateParms()
        {
            COptions oOptions = moPmgConfig.POptions;
            moParms.P_intMaxSize = Math.Max(PMaxSize, 0);
            moParms.P_HeaderPriority = moPmgConfig.POutgoing.P_strHeaderPriority;
            moParms.PDebug = oOptions.PfDebug;
            moParms.P_strTraceFile = oOptions.PfInboundSmtpTrace ? string.Format(oOptions.PstrInboundSmtpTraceFile, string.Empty) : null;
            moParms.P_strLicKeyID = moPmgConfig.PLicensePmg.P_ShortLicKey;
        }

        /// <summary>
        /// The largest message accepted: the manual limit, or with the automatic setting the limit
        /// the ISP's relay announced (0: none).
        /// </summary>
        private int PMaxSize
        {
            get
            {
                COutgoing oOutgoing = moPmgConfig.POutgoing;
                return oOutgoing.P_fUseAutomaticSizeLimit ? oOutgoing.P_IspSizeLimit : oOutgoing.P_intManualSizeLimit;
            }
        }

        /// <summary>
        /// True when the sender is one of the known SMTP addresses.
        /// </summary>
        public static bool MValidateSender(CSmtpAddresses oSmtpAddresses, string strSender)
        {
            return oSmtpAddresses != null && !string.IsNullOrEmpty(strSender) && oSmtpAddresses.FindItem(strSender) != null;
        }

        /// <summary>
        /// Unless relaying from any address is set, only the addresses in "Accept to relay from IP
        /// address" (comma separated) may hand in mail.
        /// </summary>
        private void moSmtpServer_ESMTPConnectionRequest(CSmtpServer sender, int intClientIndex, EndPoint remoteEndpoint, out bool fAccept)
        {
            COutgoing oOutgoing = moPmgConfig.POutgoing;
            string strAddr = remoteEndpoint is IPEndPoint ? ((IPEndPoint)remoteEndpoint).Address.ToString() : remoteEndpoint.ToString();
            marrClientAddr[intClientIndex % marrClientAddr.Length] = strAddr;
            fAccept = oOutgoing.P_fRelayFromAnyIP || string.IsNullOrEmpty(oOutgoing.P_strAcceptFromIP)
                || oOutgoing.P_strAcceptFromIP.Split(',').Any(s => string.Equals(s.Trim(), strAddr.Replace("::ffff:", string.Empty)));
            AddToLog(fAccept ? string.Format(Resources.OUTQ_ConnectionAccepted, strAddr)
                : Resources.GEN_Error + string.Format("Connection from {0} refused: not in the addresses accepted to relay.", strAddr),
                fAccept ? PmgServiceMessage.MessageStyle.Normal : PmgServiceMessage.MessageStyle.Stop);
        }

        private void moSmtpServer_ESMTPConnectionClosed(CSmtpServer sender, int intClientIndex, bool fHasBeenRefused, string strRefusedAddr)
        {
            if (moPmgConfig.POptions.PfDebug)
                AddToLog(Resources.GEN_Debug + string.Format(Resources.OUTQ_ConnectionClosed, marrClientAddr[intClientIndex % marrClientAddr.Length]), PmgServiceMessage.MessageStyle.Debug);
        }

        private void moSmtpServer_ESMTPError(CSmtpServer sender, int intClientIndex, string strContext, int intNumber, string strDescr, int intSCode, string strSource)
        {
            AddToLog(Resources.GEN_Error + string.Format("{0}: {1}", strContext, CUtil.RemoveAllCrLf(strDescr)), PmgServiceMessage.MessageStyle.Stop);
            moServiceHost.PSmtpQErrorOccurred = true;
        }

        /// <summary>
        /// Refuses a message above the size limit, a sender that must log into the relay with its
        /// POP3 account and has none, and, when only known senders are allowed, an unknown sender.
        /// </summary>
        private void moSmtpServer_EMailFromReceived(CSmtpServer sender, int intClientIndex, string strOrig, int intSize, out bool fAccept, out CSmtpServer.MsgRefusedReason enumReason, out int intMaxSize)
        {
            COutgoing oOutgoing = moPmgConfig.POutgoing;
            string strSender = COblavikSmtpMsg.MCleanAddr(strOrig);
            CSmtpAddress oAddr = string.IsNullOrEmpty(strSender) ? null : moPmgConfig.PSmtpAddresses.FindItem(strSender);
            intMaxSize = PMaxSize;
            enumReason = CSmtpServer.MsgRefusedReason.Undefined;
            string strReason = null;
            if (intMaxSize > 0 && intSize > intMaxSize)
            {
                enumReason = CSmtpServer.MsgRefusedReason.TooBig;
                strReason = Resources.OUTQ_MailFromRefused_TooBig;
            }
            else if (oAddr != null && (oAddr.P_SmtpCredStatus == CSmtpAddress.SmtpCred.NoAccount || oAddr.P_SmtpCredStatus == CSmtpAddress.SmtpCred.NoPassword))
            {
                enumReason = CSmtpServer.MsgRefusedReason.NoSmtpLogin;
                strReason = Resources.OUTQ_MailFromRefused_NoCredentials;
            }
            else if (oAddr == null && !string.IsNullOrEmpty(strSender) && oOutgoing.P_AllowIdentifiedOnly)
            {
                enumReason = CSmtpServer.MsgRefusedReason.Forbidden;
                strReason = Resources.OUTQ_MailFromRefused_NotAllowed + ", " + Resources.OUTQ_KnownAddressesOnly;
            }
            fAccept = strReason == null;
            if (!fAccept)
            {
                AddToLog(string.Format(Resources.OUTQ_MailFromRefused, strOrig, strReason), PmgServiceMessage.MessageStyle.Stop);
            }
            else if (oAddr == null && oOutgoing.P_Warn4NotIdentified)
            {
                AddToLog(Resources.GEN_Warning + string.Format(Resources.OUTQ_ReceivedFromUnknown, strOrig), PmgServiceMessage.MessageStyle.Highlight);
            }
        }

        /// <summary>
        /// Lists the saved message in the out-queue, or drops it silently when its subject starts
        /// with one of the silent-drop prefixes; the new queue index is written shortly after.
        /// </summary>
        private void moSmtpServer_EMessageReceived(CSmtpServer sender, int intClientIndex, COblavikSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued)
        {
            fSuccessfullyQueued = false;
            try
            {
                string[] arrDrop = moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix;
                string strSubject = (oSmtpMsg.P_MessageSubject ?? string.Empty).Trim().ToLowerInvariant();
                if (arrDrop != null && arrDrop.Any(s => strSubject.StartsWith(s, StringComparison.Ordinal)))
                {
                    File.Delete(oSmtpMsg.P_FileName);
                    AddToLog(string.Format(Resources.OUTQ_DroppedMessage, oSmtpMsg.P_MailFrom, oSmtpMsg.P_MessageSubject), PmgServiceMessage.MessageStyle.Normal);
                    fSuccessfullyQueued = true;
                    return;
                }
                Tasks.COutgoingTemp oOutgoingTemp = moPmgConfig.PServiceData.POutgoingTemp;
                oOutgoingTemp.PQueuedSmtpMsgs.MAdd(oSmtpMsg);
                switch (oSmtpMsg.P_MsgPriority)
                {
                    case COblavikSmtpMsg.MsgPriority.High: oOutgoingTemp.PPriorityHighReceived = true; break;
                    case COblavikSmtpMsg.MsgPriority.Low: oOutgoingTemp.PPriorityLowReceived = true; break;
                    default: oOutgoingTemp.PPriorityNormalReceived = true; break;
                }
                moServiceHost.MWriteOutQXML(true);
                AddToLog(string.Format(Resources.OUTQ_MailFrom, oSmtpMsg.P_MailFrom, oSmtpMsg.P_SizeToString), PmgServiceMessage.MessageStyle.Normal);
                fSuccessfullyQueued = true;
            }
            catch (Exception ex)
            {
                AddToLog(Resources.GEN_Error + string.Format("Queueing message from {0}: {1}", oSmtpMsg.P_MailFrom, CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.Stop);
                moServiceHost.PSmtpQErrorOccurred = true;
            }
        }

        private void AddToLog(string strMsg, PmgServiceMessage.MessageStyle messStyle)
        {
            moServiceHost.MAddToLog(this, PmgServiceMessage.MsgType.OutQueueLog, 0, strMsg, false, messStyle);
        }
    }
}
