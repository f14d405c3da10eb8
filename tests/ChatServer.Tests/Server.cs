using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace ChatServer.Tests
{
    /// <summary>
    /// Starts the server once for all tests through Program.Main on 127.0.0.1, and talks to it
    /// as a client does.
    /// </summary>
    static class Server
    {
        static Server()
        {
            new Thread(() => Program.Main(new[] { "127.0.0.1" })) { IsBackground = true }.Start();
        }

        public static TcpClient Connect()
        {
            for (int tries = 0; ; tries++)
            {
                try
                {
                    return new TcpClient("127.0.0.1", 8888) { ReceiveTimeout = 5000 };
                }
                catch (SocketException) when (tries < 50)
                {
                    Thread.Sleep(100);
                }
            }
        }

        /// <summary>
        /// Sends the message as BinaryWriter.Write(string) writes it, in one write.
        /// </summary>
        public static void Send(TcpClient client, string message)
        {
            var bytes = new MemoryStream();
            new BinaryWriter(bytes).Write(message);
            client.GetStream().Write(bytes.ToArray());
        }

        /// <summary>
        /// What the server must send back for a message: the length-prefixed UTF-8 string,
        /// zero-padded to 1024 bytes.
        /// </summary>
        public static byte[] Packet(string message)
        {
            var packet = new byte[1024];
            new BinaryWriter(new MemoryStream(packet)).Write(message);
            return packet;
        }

        /// <summary>
        /// Reads up to one 1024-byte packet; fewer bytes mean the server closed the connection.
        /// </summary>
        public static byte[] Receive(TcpClient client)
        {
            var packet = new byte[1024];
            int read = 0, n;
            while (read < packet.Length && (n = client.GetStream().Read(packet, read, packet.Length - read)) > 0)
            {
                read += n;
            }
            return packet[..read];
        }
    }
}
