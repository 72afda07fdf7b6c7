// Stand-in for SocketServerLib.Message.AbstractMessage of the third-party socket library SocketServerLib,
// written from the project's callers: a message is the body of one frame on the wire.
namespace SocketServerLib.Message
{
    /// <summary>
    /// Base of every message sent over a connection. A derived class encodes its content into Body
    /// before it is sent, and is rebuilt from a received Body by its connection handler.
    /// </summary>
    public abstract class AbstractMessage
    {
        protected AbstractMessage()
        {
        }

        protected AbstractMessage(byte[] body)
        {
            Body = body;
        }

        public byte[] Body { get; protected set; }
    }
}
