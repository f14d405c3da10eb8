using System;
using System.IO;

namespace ChatServer.util
{
    class MessageUtil
    {
        /// <summary>
        /// Expects a 7-bit length prefix followed by UTF-8 bytes, as BinaryWriter.Write(string)
        /// produces; trailing buffer bytes are ignored, and size is set to the bytes the message
        /// takes, its prefix included.
        /// </summary>
        public static string ConvertToMessage(byte[] packet, out int size)
        {
            MemoryStream ms = new MemoryStream(packet);
            BinaryReader br = new BinaryReader(ms);
            var message = br.ReadString();
            size = (int)ms.Position;
            ms.Close();
            br.Close();
            return message;
        }

        /// <summary>
        /// Always returns 1024 bytes, zero-padded after the encoded string; a message whose
        /// encoding exceeds 1024 bytes makes the fixed-size MemoryStream throw.
        /// </summary>
        public static byte[] ConvertToPacket(string message)
        {
            Byte[] data = new Byte[NetUtil.StateObject.BufferSize];
            MemoryStream ms = new MemoryStream(data);
            BinaryWriter bw = new BinaryWriter(ms);
            bw.Write(message);
            bw.Close();
            ms.Close();
            return data;
        }
    }
}
