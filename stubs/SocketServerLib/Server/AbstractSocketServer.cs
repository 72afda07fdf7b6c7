// Stand-in for SocketServerLib.Server.AbstractSocketServer of the third-party socket library
// SocketServerLib, written from the project's callers: a TCP listener that keeps its connected clients.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SocketServerLib.SocketHandler;

namespace SocketServerLib.Server
{
    /// <summary>
    /// Accepts on a background thread of its own. Each client gets its handler, which receives on
    /// its own thread and raises ReceiveMessageEvent there; a closed client leaves the list.
    /// </summary>
    public abstract class AbstractSocketServer : IDisposable
    {
        private Socket mListener;
        private readonly List<AbstractTcpSocketClientHandler> mClients = new List<AbstractTcpSocketClientHandler>();

        public event ReceiveMessageDelegate ReceiveMessageEvent;

        /// <summary>
        /// Wraps an accepted socket in the derived library's own handler.
        /// </summary>
        protected abstract AbstractTcpSocketClientHandler GetHandler(Socket socket);

        /// <summary>
        /// Binds before it returns, so a port in use throws its SocketException to the caller.
        /// </summary>
        public void StartUp(IPEndPoint localEndPoint)
        {
            mListener = new Socket(localEndPoint.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            // A restarted server may bind again while connections it closed are still in TIME_WAIT.
            mListener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            mListener.Bind(localEndPoint);
            mListener.Listen(16);
            new Thread(AcceptLoop) { IsBackground = true, Name = "SocketServerLib accept" }.Start();
        }

        private void AcceptLoop()
        {
            while (true)
            {
                Socket socket;
                try
                {
                    socket = mListener.Accept();
                }
                catch (Exception ex) when (ex is SocketException || ex is ObjectDisposedException)
                {
                    return;   // the listener was shut down
                }
                AbstractTcpSocketClientHandler handler = GetHandler(socket);
                handler.ReceiveMessageEvent += (h, message) => ReceiveMessageEvent?.Invoke(h, message);
                handler.CloseConnectionEvent += h => { lock (mClients) mClients.Remove(h); };
                lock (mClients) mClients.Add(handler);
                handler.StartReceive();
            }
        }

        public AbstractTcpSocketClientHandler[] GetConnectedClients()
        {
            lock (mClients) return mClients.ToArray();
        }

        /// <summary>
        /// Stops listening and closes every connected client.
        /// </summary>
        public void Shutdown()
        {
            mListener?.Close();
            foreach (AbstractTcpSocketClientHandler handler in GetConnectedClients())
                handler.Close();
        }

        public void Dispose()
        {
            Shutdown();
        }
    }
}
