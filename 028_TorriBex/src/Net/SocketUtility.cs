using System.Net.Sockets;

namespace TorriBex.Net
{
    /// <summary>
    /// Provides additional methods and property to the <see cref="Socket"/> class
    /// </summary>
    public static class SocketUtility
    {
        /// <summary>
        /// Determines whether the specified <see cref="Socket"/> is connected
        /// </summary>
        /// <param name="socket">the <see cref="Socket"/> to be checked</param>
        /// <returns><see lang="true"/> if the specified <see cref="Socket"/> is connected; <see lang="false"/> otherwise.</returns>
        public static bool SocketConnected(this System.Net.Sockets.Socket socket)
        {
            // Poll waits up to 1000 microseconds (1 ms) and reports readable when data is waiting
            // or when the peer has closed the connection.
            bool part1 = socket.Poll(1000, SelectMode.SelectRead);
            // A readable socket with zero bytes available means the peer closed, not that data
            // arrived.
            bool part2 = (socket.Available == 0);
            // Only the combination of readable and empty counts as disconnected; a socket that is
            // not readable, or that has unread data, is reported as connected.
            if (part1 && part2)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Determines whether the specified <see cref="Socket"/> supports <see cref="SocketOptionName.SendTimeout"/> option
        /// </summary>
        /// <param name="socket">the <see cref="Socket"/> to be checked</param>
        /// <returns><see lang="true"/> if the specified <see cref="Socket"/> supports <see cref="SocketOptionName.SendTimeout"/> option; <see lang="false"/> otherwise.</returns>
        public static bool SendTimeoutSupported(this System.Net.Sockets.Socket socket)
        {
            // Any SocketException from reading or writing the option is taken to mean the option
            // is unsupported; other exception types still propagate.
            try
            {
                // The current value is read and written back unchanged, so a successful probe
                // leaves the socket's timeout as it was.
                int value = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout);
                socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, value);
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }

        /// <summary>
        /// Determines whether the specified <see cref="Socket"/> supports <see cref="SocketOptionName.ReceiveTimeout"/> option
        /// </summary>
        /// <param name="socket">the <see cref="Socket"/> to be checked</param>
        /// <returns><see lang="true"/> if the specified <see cref="Socket"/> supports <see cref="SocketOptionName.ReceiveTimeout"/> option; <see lang="false"/> otherwise.</returns>
        public static bool ReceiveTimeoutSupported(this System.Net.Sockets.Socket socket)
        {
            // Works the same way as the send probe, but for the receive timeout.
            try
            {
                // The value read here is written back unchanged, so the socket's receive timeout
                // is not altered.
                int value = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout);
                socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, value);
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }

        
    }
}
