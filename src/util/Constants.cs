/*
 * Holds the exact message text after which the server echoes it, then shuts down and closes that
 * client's socket.
 */
namespace ChatServer.util
{
    class Constants
    {
        public const string EXIT = "exit";        
    }
}
