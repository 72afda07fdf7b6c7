/*
 * A base for small fake network servers used in tests. The constructor binds a loopback listener
 * on a port chosen by the system and starts a background accept loop. Each accepted client gets
 * its own thread, which wraps the socket in a reader and a writer and hands them to the subclass's
 * Session. Stop sets the volatile flag and closes the listener, which ends the accept loop.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace TestServers
{
    /// <summary>A line-based TCP server on 127.0.0.1 and a free port; each client is served on its own thread.</summary>
    public abstract class LineServer : IDisposable
    {
        /// <summary>
        /// Code page 28591 maps every byte to exactly one char and back, so any 8-bit content
        /// passes through ReadLine and WriteLine unchanged.
        /// </summary>
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private readonly TcpListener mListener;
        private volatile bool mStopped;

        protected LineServer()
        {
            // Port 0 asks the system for a free port. The port it actually chose is read back from
            // LocalEndpoint on the next lines.
            mListener = new TcpListener(IPAddress.Loopback, 0);
            mListener.Start();
            Port = ((IPEndPoint)mListener.LocalEndpoint).Port;
            // Background threads do not keep the test process alive if a server is never disposed.
            new Thread(AcceptLoop) { IsBackground = true }.Start();
        }

        public string Host { get { return "127.0.0.1"; } }
        public int Port { get; private set; }

        private void AcceptLoop()
        {
            while (!mStopped)
            {
                TcpClient client;
                // Once Stop closes the listener, AcceptTcpClient throws, and returning here is how
                // the loop ends.
                try { client = mListener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            {
                var reader = new StreamReader(stream, Latin1);
                // CRLF line ends follow the mail protocols, and AutoFlush sends every reply at
                // once, before the server blocks on the client's next line.
                var writer = new StreamWriter(stream, Latin1) { NewLine = "\r\n", AutoFlush = true };
                // A client that hangs up mid-session raises these exceptions, and they just end
                // that one connection.
                try { Session(reader, writer); }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
            }
        }

        /// <summary>Talks to one client; return ends the connection.</summary>
        protected abstract void Session(TextReader reader, TextWriter writer);

        public void Stop()
        {
            mStopped = true;
            mListener.Stop();
        }

        public void Dispose() { Stop(); }
    }

    /// <summary>Accepts connections and never answers: a server that does not respond.</summary>
    public sealed class SilentServer : LineServer
    {
        protected override void Session(TextReader reader, TextWriter writer)
        {
            // Reads and discards lines until the client closes, so the connection stays open but
            // never gets a greeting or a reply.
            while (reader.ReadLine() != null) { }
        }
    }
}
