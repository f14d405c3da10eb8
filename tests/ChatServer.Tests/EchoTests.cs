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
    }
}
