using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AsyncClientServerLib.Message;
using AsyncClientServerLib.SocketHandler;
using SocketServerLib.Message;
using SocketServerLib.Server;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib
{
    /// <summary>
    /// The service's side of the link: listens for the remote control and the config program on
    /// TCP port 31754 from construction until MStop, passes each client's command on through
    /// CommandReceived, and sends log lines, status text and the countdown to every connected
    /// client. All members may be called from several threads at once.
    /// </summary>
    public class CRemoteControlServer : AbstractSocketServer
    {
        private const int PORT_RemoteControl = 31754;

        /// <summary>
        /// The remote control drops a link that stays silent for 180 s; the heartbeat keeps it
        /// while the service sends nothing else, e.g. while it is paused.
        /// </summary>
        private const int HEARTBEAT_Interval_ms = 60 * 1000;

        public delegate void EventCommandReceived(object sender, string remoteEndpoint, PmgServiceMessage.MsgType messType);

        /// <summary>
        /// Raised on the client's receive thread, with the client's end point as text.
        /// </summary>
        public event EventCommandReceived CommandReceived;

        private readonly Timer mtimerHeartbeat;

        /// <summary>
        /// Listens on every local address, port 31754, unless listenOn names another end point.
        /// </summary>
        public CRemoteControlServer(IPEndPoint listenOn = null)
        {
            ReceiveMessageEvent += Server_ReceiveMessageEvent;
            StartUp(listenOn ?? new IPEndPoint(IPAddress.Any, PORT_RemoteControl));
            mtimerHeartbeat = new Timer(
                state => SendToAll(new PmgServiceMessage(PmgServiceMessage.MsgType.MTYPE_HEARTBEAT)),
                null, HEARTBEAT_Interval_ms, HEARTBEAT_Interval_ms);
        }

        private void Server_ReceiveMessageEvent(AbstractTcpSocketClientHandler handler, AbstractMessage message)
        {
            PmgServiceMessage msg = (PmgServiceMessage)message;
            msg.MSetMsgProperties();
            CommandReceived?.Invoke(this, handler.RemoteEndPoint.ToString(), msg.PMsgType);
        }

        protected override AbstractTcpSocketClientHandler GetHandler(Socket socket)
        {
            return new PmgServiceSocketHandler(socket);
        }

        /// <summary>
        /// A new line gets the time in front, as the session log writes it; a continuation of the
        /// previous line does not.
        /// </summary>
        public void MSendTextToAll(PmgServiceMessage.MsgType messType, int intTaskNumber, PmgServiceMessage.MessageStyle messStyle, string strMsg, bool fAppendToPrev)
        {
            if (!fAppendToPrev)
                strMsg = string.Format("[{0:HH:mm}] {1}", DateTime.Now, strMsg);
            SendToAll(new PmgServiceMessage(messType, intTaskNumber, messStyle, PmgServiceMessage.ConnState.Idle, strMsg, fAppendToPrev));
        }

        public void MSendStatusToAll(string strStatus)
        {
            SendToAll(new PmgServiceMessage(PmgServiceMessage.MsgType.MTYPE_SBAR_IDLE, 0,
                PmgServiceMessage.MessageStyle.Normal, PmgServiceMessage.ConnState.Idle, strStatus, false));
        }

        public void MSendCountDownToAll(PmgServiceMessage.ConnState connState, string strCountdown)
        {
            SendToAll(new PmgServiceMessage(PmgServiceMessage.MsgType.MTYPE_SBAR_CDOWN, 0,
                PmgServiceMessage.MessageStyle.Normal, connState, strCountdown, false));
        }

        /// <summary>
        /// A client whose send fails is closed and leaves the list.
        /// </summary>
        private void SendToAll(PmgServiceMessage msg)
        {
            foreach (AbstractTcpSocketClientHandler handler in GetConnectedClients())
                handler.Send(msg);
        }

        /// <summary>
        /// Stops listening and the heartbeat, and closes every client.
        /// </summary>
        public void MStop()
        {
            mtimerHeartbeat.Dispose();
            Shutdown();
        }
    }
}
