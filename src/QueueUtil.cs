using ChatServer.util;
using System;
using System.Collections.Concurrent;
using System.Threading;

namespace ChatServer
{
    /// <summary>
    /// Static holder for the message queue; all pending echoes from every client share one queue
    /// and one polling thread.
    /// </summary>
    class QueueUtil
    {
        private static ConcurrentQueue<Item> cq = new ConcurrentQueue<Item>();
        
        public static void Enqueue(Item item)
        {
            Console.WriteLine("enqueue state...");
            cq.Enqueue(item); 
        }

        public static void StartDetecting()
        {
            Thread t = new Thread(() =>
            {
                Console.WriteLine("Run Detecting queue...");
                while (true)
                {
                    // Spins without waiting when the queue is empty, so this thread keeps a core
                    // busy even when idle.
                    if (cq.TryDequeue(out Item item))
                    {
                        // Sent on this thread, so each client gets its echoes in the order they
                        // were queued, one whole packet at a time.
                        ProcessItem(item);
                    }
                }
            });
            t.Start();
        }

        private static void ProcessItem(Item item)
        {
            var socket = item.State.workSocket;
            var message = item.Message;
            try
            {
                Console.WriteLine("<Dequeued Item>: {0}", message);
                if (socket.Connected)
                {
                    socket.Send(item.Packet);
                }
                // The echo is sent before the exit check, so the client receives its own exit
                // message before the socket closes.
                if (item.Message.Equals(Constants.EXIT))
                {
                    Console.WriteLine("연결 종료 요청...");
                    socket.Shutdown(System.Net.Sockets.SocketShutdown.Both);
                    socket.Close();
                }
            } catch (Exception e)
            {
                Console.WriteLine(e);
                // Close alone, as in ReadCallback's catch: the socket may be closed already.
                socket.Close();
            }
        }
    }
}
