using System.IO;
using System.Text;
using SocketServerLib.Message;

namespace AsyncClientServerLib.Message
{
    /// <summary>
    /// One message between the service and its clients: a command from a client (type only), or a
    /// log line, status text, countdown or heartbeat from the service. The service, the config
    /// program and the remote control name the same values differently, so each enum carries every
    /// name as an alias of the value that goes over the wire.
    /// </summary>
    public class PmgServiceMessage : AbstractMessage
    {
        /// <summary>
        /// The four log kinds are the remote control's four kinds of log page and the session log's
        /// four lists (CLogMsg.MAdd). The service's other names log to one of them: its own lines
        /// go to the control log, POP3 task lines (with the task index) to the inbound log, queue
        /// maintenance to the outgoing queue log and send task lines to the outgoing send log.
        /// </summary>
        public enum MsgType
        {
            MTYPE_HELLO = 0,
            ControlLog = MTYPE_HELLO,
            General = MTYPE_HELLO,
            Fatal = MTYPE_HELLO,
            Info = MTYPE_HELLO,
            Pop3 = MTYPE_HELLO,
            toCmdLine = MTYPE_HELLO,
            None = MTYPE_HELLO,

            MTYPE_INBOUND = 1,
            InboundLog = MTYPE_INBOUND,
            Normal = MTYPE_INBOUND,
            toLog = MTYPE_INBOUND,

            MTYPE_OUTQ = 2,
            OutQueueLog = MTYPE_OUTQ,
            log = MTYPE_OUTQ,

            MTYPE_OUTSEND = 3,
            OutSendLog = MTYPE_OUTSEND,
            Outgoing = MTYPE_OUTSEND,

            MTYPE_SBAR_IDLE = 4,
            MTYPE_SBAR_CDOWN = 5,
            MTYPE_HEARTBEAT = 6,

            MTYPE_DOSESSION = 7,
            RequestSessionStart = MTYPE_DOSESSION,
            ConnectNow = MTYPE_DOSESSION,

            MTYPE_KILLSESSION = 8,
            RequestSessionStop = MTYPE_KILLSESSION,
        }

        /// <summary>
        /// The remote control's seven colours; the service's names are sorted by the lines they
        /// are used with (errors, warnings, debug lines, plain lines of the queue and send tasks).
        /// </summary>
        public enum MessageStyle
        {
            MTYPESTYLE_INFO = 0,
            Normal = MTYPESTYLE_INFO,

            MTYPESTYLE_WARNING = 1,
            Warning = MTYPESTYLE_WARNING,
            Conditional = MTYPESTYLE_WARNING,
            Ignore = MTYPESTYLE_WARNING,
            important = MTYPESTYLE_WARNING,

            MTYPESTYLE_ERROR = 2,
            Error = MTYPESTYLE_ERROR,
            Highlight = MTYPESTYLE_ERROR,
            Explosion = MTYPESTYLE_ERROR,
            Stop = MTYPESTYLE_ERROR,
            standard = MTYPESTYLE_ERROR,

            MTYPESTYLE_DEBUG = 3,
            Debug = MTYPESTYLE_DEBUG,
            Action = MTYPESTYLE_DEBUG,
            Trace = MTYPESTYLE_DEBUG,
            Null3 = MTYPESTYLE_DEBUG,
            error = MTYPESTYLE_DEBUG,

            MTYPESTYLE_OUTQ = 4,
            info = MTYPESTYLE_OUTQ,

            MTYPESTYLE_OUTSEND = 5,
            Success = MTYPESTYLE_OUTSEND,
            None = MTYPESTYLE_OUTSEND,

            MTYPESTYLE_OUTQMAINT = 6,
            detail = MTYPESTYLE_OUTQMAINT,
        }

        /// <summary>
        /// The service's state as the countdown carries it. The remote control starts in the
        /// default value, listening, until the first countdown arrives.
        /// </summary>
        public enum ConnState
        {
            CONNSTATE_LISTEN = 0,
            Idle = CONNSTATE_LISTEN,

            CONNSTATE_CONNECTED = 1,
            Active = CONNSTATE_CONNECTED,

            CONNSTATE_LPOLLUNACK = 2,

            CONNSTATE_CONNECTING = 3,
            Connecting = CONNSTATE_CONNECTING,

            CONNSTATE_SERVERWAITCHECK = 4,

            CONNSTATE_WAIT_TIL_SESSION_FINISHED = 5,
            msg_CountDownDone = CONNSTATE_WAIT_TIL_SESSION_FINISHED,

            CONNSTATE_CLOSING = 6,
            WantToStop = CONNSTATE_CLOSING,
        }

        private ConnState menumConnState;
        private string mstrText;
        private bool mfAppendToPrevious;

        /// <summary>
        /// A command from a client: only the type counts.
        /// </summary>
        public PmgServiceMessage(MsgType messType)
            : this(messType, 0, MessageStyle.Normal, ConnState.Idle, string.Empty, false)
        {
        }

        internal PmgServiceMessage(MsgType messType, int intTaskIndex, MessageStyle messStyle, ConnState connState, string strText, bool fAppendToPrevious)
        {
            PMsgType = messType;
            PTaskIndex = intTaskIndex;
            PMsgStyle = messStyle;
            menumConnState = connState;
            mstrText = strText ?? string.Empty;
            mfAppendToPrevious = fAppendToPrevious;
            using (MemoryStream stream = new MemoryStream())
            using (BinaryWriter writer = new BinaryWriter(stream, Encoding.UTF8))
            {
                writer.Write((int)messType);
                writer.Write(intTaskIndex);
                writer.Write((int)messStyle);
                writer.Write((int)connState);
                writer.Write(fAppendToPrevious);
                writer.Write(mstrText);
                writer.Flush();
                Body = stream.ToArray();
            }
        }

        /// <summary>
        /// A received message: its properties are read by MSetMsgProperties.
        /// </summary>
        internal PmgServiceMessage(byte[] body)
            : base(body)
        {
        }

        /// <summary>
        /// Reads the received body into the properties.
        /// </summary>
        public void MSetMsgProperties()
        {
            using (BinaryReader reader = new BinaryReader(new MemoryStream(Body), Encoding.UTF8))
            {
                PMsgType = (MsgType)reader.ReadInt32();
                PTaskIndex = reader.ReadInt32();
                PMsgStyle = (MessageStyle)reader.ReadInt32();
                menumConnState = (ConnState)reader.ReadInt32();
                mfAppendToPrevious = reader.ReadBoolean();
                mstrText = reader.ReadString();
            }
        }

        public MsgType PMsgType { get; private set; }

        public int PTaskIndex { get; private set; }

        public MessageStyle PMsgStyle { get; private set; }

        /// <summary>
        /// The text, and whether it continues the previous line.
        /// </summary>
        public string PMsgText(out bool fAppendToPrevious)
        {
            fAppendToPrevious = mfAppendToPrevious;
            return mstrText;
        }

        /// <summary>
        /// The countdown text, and the service's state that came with it.
        /// </summary>
        public string PMsgText(ref ConnState connState)
        {
            connState = menumConnState;
            return mstrText;
        }
    }
}
