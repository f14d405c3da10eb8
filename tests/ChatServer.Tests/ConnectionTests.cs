/*
 * Tests that ending or breaking one client's connection leaves the server serving others, using
 * Server's helpers to connect, send length-prefixed strings and compare replies with padded
 * packets.
 */
using Xunit;

namespace ChatServer.Tests
{
    public class ConnectionTests
    {
        [Fact]
        public void ExitEndsOnlyThatConnection()
        {
            // Many times over, since closing after the exit echo races the receive that
            // ReadCallback re-arms.
            for (int i = 0; i < 60; i++)
            {
                using var client = Server.Connect();
                Server.Send(client, "EXIT");
                Assert.Equal(Server.Packet("EXIT"), Server.Receive(client));
                Server.Send(client, "exit");
                Assert.Equal(Server.Packet("exit"), Server.Receive(client));
                // An empty read means the server closed this connection after echoing lowercase
                // exit, while uppercase EXIT left it open.
                Assert.Empty(Server.Receive(client));
            }
            // A fresh client still gets its echo after sixty closed connections.
            using var after = Server.Connect();
            Server.Send(after, "hello");
            Assert.Equal(Server.Packet("hello"), Server.Receive(after));
        }

        [Fact]
        public void LengthPastTheBufferClosesOnlyThatConnection()
        {
            using var broken = Server.Connect();
            using var other = Server.Connect();
            // A length prefix of 2000 runs past the 1024-byte receive buffer.
            broken.GetStream().Write(new byte[] { 0xD0, 0x0F, (byte)'a' });
            // 0xD0 gives 80 plus a continuation bit and 0x0F adds 15×128, making 2000; the empty
            // read shows this socket closed.
            Assert.Empty(Server.Receive(broken));
            Server.Send(other, "hello");
            Assert.Equal(Server.Packet("hello"), Server.Receive(other));
        }
    }
}
