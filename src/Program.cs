using ChatServer.util;

namespace ChatServer
{
    class Program
    {
        /// <summary>
        /// Starts the queue thread, then the listener; the first argument, when given, is the
        /// address to listen on.
        /// </summary>
        public static void Main(string[] args)
        {
            QueueUtil.StartDetecting();
            NetUtil.StartListening(args.Length > 0 ? args[0] : null);
        }
    }
}
