using ChatServer.util;

namespace ChatServer.util
{
    class Item
    {
        private readonly NetUtil.StateObject state;
        private readonly string message;
        private readonly byte[] packet;

        /// <summary>
        /// Decodes and re-encodes immediately, then drops the message from the front of the shared
        /// receive buffer.
        /// </summary>
        public Item(NetUtil.StateObject _state)
        {
            state = _state;
            message = MessageUtil.ConvertToMessage(_state.buffer, out int size);
            packet = MessageUtil.ConvertToPacket(message);
            // Must come after decoding: state.buffer is reused by the next BeginReceive.
            state.ClearBuffer(size);
        }

        public NetUtil.StateObject State => state;

        public string Message => message;

        public byte[] Packet => packet;
    }
}
