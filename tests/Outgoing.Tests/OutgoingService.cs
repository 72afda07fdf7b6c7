using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using ConfigProg;
using Pmg.Service;
using TalneFen;

namespace Outgoing.Tests
{
    /// <summary>
    /// The service's outgoing side as CServiceHost.OpenHost joins it (StartOutQ, then OutDeQStart),
    /// on a configuration folder whose internal mail server and relay are on 127.0.0.1. No licence
    /// key can be made, so the configuration's own licence object gets the outgoing option, as
    /// CPmgConfig does after reading a licence that holds it.
    /// </summary>
    public sealed class OutgoingService : IDisposable
    {
        public const string SENDER = "alice@corp.local";
        private readonly string mstrFolder = Path.Combine(Path.GetTempPath(), "OutgoingTests_" + Guid.NewGuid().ToString("N"));
        private readonly CServiceHost moHost = new CServiceHost();

        public OutgoingService(int intInternalPort, int intRelayPort, bool fDequeue)
        {
            Directory.CreateDirectory(mstrFolder);
            int intListenPort = FreePort();
            File.WriteAllText(Path.Combine(mstrFolder, "PMailGat.ini"),
                "[Internal mail server]\r\nSend incoming to=127.0.0.1\r\nPort=" + intInternalPort + "\r\n" +
                "[Options]\r\nOutgoing message log=1111\r\n" +
                "[Outgoing mail]\r\nTake care of outgoing mail=1\r\nListen on IP address=127.0.0.1\r\nListen for outgoing mail on port=" + intListenPort + "\r\n" +
                "ISP Mailserver IP Name=127.0.0.1\r\nISP Mailserver SocketNumber=" + intRelayPort + "\r\nFreeze in case of temporary error (min)=1\r\n");
            File.WriteAllText(Path.Combine(mstrFolder, "PmgPop3Accounts.csv"), string.Empty);
            File.WriteAllText(Path.Combine(mstrFolder, "PmgRecipients.csv"), SENDER + "\t\t" + SENDER + "\r\n");
            bool fSuccess;
            string strLogMsgIdSource;
            System.Collections.Generic.List<string> lstErr;
            PConfig = new CPmgConfig(Path.Combine(mstrFolder, "PMailGat.ini"), mstrFolder, false, out fSuccess, out strLogMsgIdSource, out lstErr);
            if (!fSuccess)
                throw new InvalidOperationException(string.Join("\n", lstErr));
            PConfig.PLicensePmg.P_AllowOutgoing = true;
            PConfig.POutgoing.P_fLic = PConfig.PLicensePmg.P_AllowOutgoing;

            Set("moPmgConfig", PConfig);
            Call("SetConnectionTimeout");
            Call("StartScheduler");
            if (!(bool)Call("StartOutQ") || Get("mOutQ") == null)
                throw new InvalidOperationException("the out-queue listener did not start");
            if (fDequeue)
                Call("OutDeQStart");
        }

        public CPmgConfig PConfig { get; private set; }
        public int PListenPort { get { return PConfig.POutgoing.P_intListenOnPort; } }
        public string PLogFolder { get { return Path.Combine(mstrFolder, "Log"); } }

        public COblavikSmtpMsg[] PQueue { get { return PConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.MMakeArrayFromList(); } }

        /// <summary>Hands a message to the listener as the internal mail server does.</summary>
        public void Send(string strSubject, params string[] arrTo)
        {
            var oMsg = new MailMessage(SENDER, string.Join(",", arrTo), strSubject, "Hello from inside.");
            using (var oClient = new SmtpClient("127.0.0.1", PListenPort))
                oClient.Send(oMsg);
        }

        public CServiceHost PHost { get { return moHost; } }

        /// <summary>Starts the senders on what is queued, as the service does.</summary>
        public void Dequeue()
        {
            Call("OutDeQStart");
        }

        /// <summary>One pass of the queue maintenance, as the service's timer starts it on each tick.</summary>
        public void QueueMaintenance()
        {
            ((COutQMaint)Get("mOutQMaint")).MCheckQueueMaint();
        }

        /// <summary>Waits up to intSeconds for the condition, running the queue maintenance meanwhile.</summary>
        public bool Wait(Func<bool> condition, int intSeconds)
        {
            DateTime datUntil = DateTime.Now.AddSeconds(intSeconds);
            while (!condition())
            {
                if (DateTime.Now > datUntil)
                    return false;
                QueueMaintenance();
                Thread.Sleep(500);
            }
            return true;
        }

        /// <summary>
        /// What CServiceHost.ReadParms does with the outgoing side after a reload (the reload itself
        /// reads the licence from the registry again, where none can be).
        /// </summary>
        public void ApplyRefreshedOutgoing()
        {
            Call("QOutgoingCheckForPortChange");
            ((COutQ)Get("mOutQ")).MUpdateParms();
        }

        public static int FreePort()
        {
            var oListener = new TcpListener(IPAddress.Loopback, 0);
            oListener.Start();
            int intPort = ((IPEndPoint)oListener.LocalEndpoint).Port;
            oListener.Stop();
            return intPort;
        }

        /// <summary>
        /// Starts answering on 127.0.0.1:intPort by passing each connection on to intTargetPort: a
        /// relay that was down and comes back on its address.
        /// </summary>
        public static TcpListener Forward(int intPort, int intTargetPort)
        {
            var oListener = new TcpListener(IPAddress.Loopback, intPort);
            oListener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        TcpClient oIn = oListener.AcceptTcpClient();
                        var oOut = new TcpClient("127.0.0.1", intTargetPort);
                        Task.WhenAny(oIn.GetStream().CopyToAsync(oOut.GetStream()), oOut.GetStream().CopyToAsync(oIn.GetStream()))
                            .ContinueWith(t => { oIn.Close(); oOut.Close(); });
                    }
                }
                catch (SocketException) { }
            }) { IsBackground = true }.Start();
            return oListener;
        }

        private object Call(string strMethod)
        {
            return typeof(CServiceHost).GetMethod(strMethod, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(moHost, null);
        }

        private object Get(string strField)
        {
            return typeof(CServiceHost).GetField(strField, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(moHost);
        }

        private void Set(string strField, object oValue)
        {
            typeof(CServiceHost).GetField(strField, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(moHost, oValue);
        }

        public void Dispose()
        {
            Call("OutDeQStop");
            var oOutQ = (COutQ)Get("mOutQ");
            if (oOutQ != null)
                oOutQ.MStopServer();
            try { Directory.Delete(mstrFolder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }
    }
}
