using System.Net;
using System.Net.Sockets;
using AsyncClientServerLib.SocketHandler;
using SocketServerLib.Client;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib.Client
{
    /// <summary>
    /// The remote control's and the config program's connection to the service.
    /// </summary>
    public class PmgServiceSocketClient : AbstractSocketClient
    {
        /// <summary>
        /// The service's end point once connected, else null.
        /// </summary>
        public IPEndPoint PRemoteEndPoint
        {
            get { return Handler?.RemoteEndPoint; }
        }

        protected override AbstractTcpSocketClientHandler GetHandler(Socket socket)
        {
            return new PmgServiceSocketHandler(socket);
        }
    }
}
