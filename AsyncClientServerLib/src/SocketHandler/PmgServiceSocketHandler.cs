using System.Net.Sockets;
using AsyncClientServerLib.Message;
using SocketServerLib.Message;
using SocketServerLib.SocketHandler;

namespace AsyncClientServerLib.SocketHandler
{
    /// <summary>
    /// A connection of the service link, on either side: every frame is a PmgServiceMessage.
    /// </summary>
    internal class PmgServiceSocketHandler : AbstractTcpSocketClientHandler
    {
        public PmgServiceSocketHandler(Socket socket)
            : base(socket)
        {
        }

        protected override AbstractMessage GetMessageInstance(byte[] body)
        {
            return new PmgServiceMessage(body);
        }
    }
}
