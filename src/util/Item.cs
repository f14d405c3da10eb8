using ChatServer.util;

namespace ChatServer.util
{
    class Item
    {
        private readonly NetUtil.StateObject state;
        private readonly string message;
        private readonly byte[] packet;

        /// <summary>
        /// Decodes and re-encodes immediately, then clears the shared receive buffer so the next
        /// receive starts from zeros.
        /// </summary>
        public Item(NetUtil.StateObject _state)
        {
            state = _state;
            message = MessageUtil.ConvertToMessage(_state.buffer);
            packet = MessageUtil.ConvertToPacket(message);
            // Must come after decoding: state.buffer is reused by the next BeginReceive.
            state.ClearBuffer();
        }

        public NetUtil.StateObject State => state;

        public string Message => message;

        public byte[] Packet => packet;
    }
}
