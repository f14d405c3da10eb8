using System.IO;
using System.Threading;
using Xunit;

namespace ChatServer.Tests
{
    public class EchoTests
    {
        [Fact]
        public void EachClientGetsBackItsOwnMessages()
        {
            using var first = Server.Connect();
            using var second = Server.Connect();
            // A long message, then a shorter one, through the same client's reused receive buffer.
            var rounds = new[]
            {
                ("hello", "안녕하세요"),
                (new string('x', 600), "second"),
                ("short", "세 번째"),
            };
            foreach (var (toFirst, toSecond) in rounds)
            {
                Server.Send(first, toFirst);
                Server.Send(second, toSecond);
                Assert.Equal(Server.Packet(toFirst), Server.Receive(first));
                Assert.Equal(Server.Packet(toSecond), Server.Receive(second));
            }
        }

        [Fact]
        public void MessagesSplitOrJoinedAcrossReceivesEachGetTheirEcho()
        {
            using var client = Server.Connect();
            // One round first, so that the server is receiving on this connection.
            Server.Send(client, "one");
            Assert.Equal(Server.Packet("one"), Server.Receive(client));
            var bytes = new MemoryStream();
            var writer = new BinaryWriter(bytes);
            writer.Write(new string('y', 600));
            writer.Write("two");
            var data = bytes.ToArray();
            // The first byte of the long message's length prefix alone, then the rest of it with
            // another message joined on.
            client.GetStream().Write(data, 0, 1);
            Thread.Sleep(200);
            client.GetStream().Write(data, 1, data.Length - 1);
            Assert.Equal(Server.Packet(new string('y', 600)), Server.Receive(client));
            Assert.Equal(Server.Packet("two"), Server.Receive(client));
        }
    }
}
