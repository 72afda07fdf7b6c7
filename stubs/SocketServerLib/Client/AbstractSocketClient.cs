// Stand-in for SocketServerLib.Client.AbstractSocketClient of the third-party socket library
// SocketServerLib, written from the project's callers: the client end of one TCP connection.
using System;
using System.Net;
using System.Net.Sockets;
using SocketServerLib.Message;
using SocketServerLib.SocketHandler;

namespace SocketServerLib.Client
{
    public abstract class AbstractSocketClient : IDisposable
    {
        protected AbstractTcpSocketClientHandler Handler { get; private set; }

        public event SocketConnectionDelegate ConnectionEvent;
        public event SocketConnectionDelegate CloseConnectionEvent;
        public event ReceiveMessageDelegate ReceiveMessageEvent;

        /// <summary>
        /// Wraps the connected socket in the derived library's own handler.
        /// </summary>
        protected abstract AbstractTcpSocketClientHandler GetHandler(Socket socket);

        /// <summary>
        /// Connects before it returns: a refused or unreachable end point throws its SocketException
        /// to the caller. ConnectionEvent is raised on the calling thread, and receiving starts after
        /// it, so the handler of that event may already Send.
        /// </summary>
        public void Connect(IPEndPoint remoteEndPoint)
        {
            Socket socket = new Socket(remoteEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            try
            {
                socket.Connect(remoteEndPoint);
            }
            catch (Exception)
            {
                socket.Close();
                throw;
            }
            Handler = GetHandler(socket);
            Handler.ReceiveMessageEvent += (handler, message) => ReceiveMessageEvent?.Invoke(handler, message);
            Handler.CloseConnectionEvent += handler => CloseConnectionEvent?.Invoke(handler);
            ConnectionEvent?.Invoke(Handler);
            Handler.StartReceive();
        }

        public bool Send(AbstractMessage message)
        {
            return Handler != null && Handler.Send(message);
        }

        public void Close()
        {
            Handler?.Close();
        }

        public void Dispose()
        {
            Close();
        }
    }
}
