// Stand-in for SocketServerLib.SocketHandler.AbstractTcpSocketClientHandler of the third-party socket
// library SocketServerLib, written from the project's callers: one connected TCP socket. Each message
// travels as a frame of a 4-byte little-endian body length followed by the body.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SocketServerLib.Message;

namespace SocketServerLib.SocketHandler
{
    public delegate void SocketConnectionDelegate(AbstractTcpSocketClientHandler handler);
    public delegate void ReceiveMessageDelegate(AbstractTcpSocketClientHandler handler, AbstractMessage message);

    /// <summary>
    /// Receives on a background thread of its own and raises ReceiveMessageEvent there, once per
    /// frame. Send may be called from any thread. CloseConnectionEvent is raised once, when either
    /// side closes the connection or it breaks.
    /// </summary>
    public abstract class AbstractTcpSocketClientHandler : IDisposable
    {
        private readonly Socket mSocket;
        private readonly object mSendLock = new object();
        private int mintClosed;

        protected AbstractTcpSocketClientHandler(Socket socket)
        {
            mSocket = socket;
            RemoteEndPoint = (IPEndPoint)socket.RemoteEndPoint;
        }

        public IPEndPoint RemoteEndPoint { get; private set; }

        public event ReceiveMessageDelegate ReceiveMessageEvent;
        public event SocketConnectionDelegate CloseConnectionEvent;

        /// <summary>
        /// Builds the message of the derived library's own type from a received frame body.
        /// </summary>
        protected abstract AbstractMessage GetMessageInstance(byte[] body);

        public void StartReceive()
        {
            new Thread(ReceiveLoop) { IsBackground = true, Name = "SocketServerLib receive" }.Start();
        }

        private void ReceiveLoop()
        {
            try
            {
                byte[] header = new byte[4];
                while (ReadFully(header))
                {
                    byte[] body = new byte[BitConverter.ToInt32(header, 0)];
                    if (!ReadFully(body))
                        break;
                    ReceiveMessageEvent?.Invoke(this, GetMessageInstance(body));
                }
            }
            catch (Exception)
            {
                // A broken connection, or a frame that cannot be read, ends the connection.
            }
            Close();
        }

        /// <summary>
        /// False when the peer closed the connection before the buffer was full.
        /// </summary>
        private bool ReadFully(byte[] buffer)
        {
            int intRead = 0;
            while (intRead < buffer.Length)
            {
                int intCount = mSocket.Receive(buffer, intRead, buffer.Length - intRead, SocketFlags.None);
                if (intCount == 0)
                    return false;
                intRead += intCount;
            }
            return true;
        }

        /// <summary>
        /// Writes the whole frame under a lock, so that frames sent from several threads do not mix.
        /// A failed send closes the connection and returns false.
        /// </summary>
        public bool Send(AbstractMessage message)
        {
            byte[] frame = new byte[4 + message.Body.Length];
            BitConverter.GetBytes(message.Body.Length).CopyTo(frame, 0);
            message.Body.CopyTo(frame, 4);
            try
            {
                lock (mSendLock)
                {
                    mSocket.Send(frame);
                }
                return true;
            }
            catch (Exception ex) when (ex is SocketException || ex is ObjectDisposedException)
            {
                Close();
                return false;
            }
        }

        public void Close()
        {
            if (Interlocked.Exchange(ref mintClosed, 1) != 0)
                return;
            try
            {
                // Shutdown wakes the receive thread, which is blocked in Receive.
                mSocket.Shutdown(SocketShutdown.Both);
            }
            catch (SocketException)
            {
            }
            mSocket.Close();
            CloseConnectionEvent?.Invoke(this);
        }

        public void Dispose()
        {
            Close();
        }
    }
}
