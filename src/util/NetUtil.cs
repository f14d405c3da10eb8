using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace ChatServer.util
{
    class NetUtil
    {
        /// <summary>
        /// Signalled by AcceptCallback so the listen loop issues the next BeginAccept only after
        /// the previous one completes.
        /// </summary>
        public static ManualResetEvent allDone = new ManualResetEvent(false);

        public class StateObject
        {
            // Size of receive buffer.
            public const int BufferSize = 1024;

            /// <summary>
            /// Drops the first size bytes, moves the bytes received after them to the front and
            /// zeroes the rest, so leftover bytes from a longer earlier message cannot follow a
            /// shorter one.
            /// </summary>
            public void ClearBuffer(int size)
            {
                received -= size;
                Array.Copy(buffer, size, buffer, 0, received);
                Array.Clear(buffer, received, BufferSize - received);
            }

            /// <summary>
            /// Tells whether the received bytes start with a whole message. The buffer is zero past
            /// them, so a message that has come only in part decodes past them; a length past the
            /// buffer throws.
            /// </summary>
            public bool HoldsMessage()
            {
                MessageUtil.ConvertToMessage(buffer, out int size);
                return size <= received;
            }

            // Receive buffer.
            public byte[] buffer = new byte[BufferSize];
            // Bytes of the buffer that hold received data.
            public int received;
            // Received data string.
            public StringBuilder sb = new StringBuilder();

            // Client socket
            public Socket workSocket = null;

        }

        public static void StartListening(string address)
        {
            var serverEndPoint = new IPEndPoint(IPAddress.Parse(address ?? "172.16.10.197"), 8888);
            var serverSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

            try
            {
                serverSocket.Bind(serverEndPoint);
                serverSocket.Listen(100);
                Console.WriteLine("Waiting for a connection...");
                while (true)
                {
                    // Reset before BeginAccept; resetting after could erase a Set from an accept
                    // that already completed.
                    allDone.Reset();
                    serverSocket.BeginAccept(new AsyncCallback(AcceptCallback), serverSocket);
                    allDone.WaitOne();
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }

        }

        public static void AcceptCallback(IAsyncResult ar)
        {

            Console.WriteLine("accept request...");
            // Set before EndAccept so the next accept is posted even if handling this client
            // throws.
            allDone.Set();
            // Get the socket that handles the client request
            var serverSocket = (Socket)ar.AsyncState;

            var clientSocket = serverSocket.EndAccept(ar);

            // Get the remote endpoint
            IPEndPoint clientep = (IPEndPoint)clientSocket.RemoteEndPoint;
            Console.WriteLine("I am connected to " + clientep.Address + "on port number " + clientep.Port);

            //receiving data
            var state = new StateObject();
            state.workSocket = clientSocket;
            // One StateObject per client; the same buffer is reused for every receive on this
            // socket.
            clientSocket.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, new AsyncCallback(ReadCallback), state);
        }

        public static void ReadCallback(IAsyncResult ar)
        {
            // Retrieve the state object and the handler socket
            // from the asynchronous state object.
            var state = (StateObject)ar.AsyncState;
            var handler = state.workSocket;

            try
            {
                int bytesRead = handler.EndReceive(ar);
                // Zero bytes means the peer closed its side, so no further receive is posted.
                if (bytesRead == 0)
                {
                    handler.Close();
                    return;
                }
                // A receive may hold part of a message or several: each whole one is queued, and a
                // part waits at the front of the buffer for the rest.
                state.received += bytesRead;
                while (state.HoldsMessage())
                {
                    QueueUtil.Enqueue(new Item(state));
                }
                // ProcessItem may already have closed the socket after an exit message, so
                // Connected is checked before re-arming; a close between the check and the
                // receive ends in the catch below.
                if (handler.Connected)
                {
                    handler.BeginReceive(state.buffer, state.received,
                               StateObject.BufferSize - state.received, 0,
                               new AsyncCallback(ReadCallback), state);
                }
            }
            catch (Exception e1)
            {
                Console.WriteLine("예외 발생...");
                // Close alone: ProcessItem may have closed the socket already, and Shutdown
                // would then throw on this pool thread and end the process.
                handler.Close();
            }
        }


    }

}
