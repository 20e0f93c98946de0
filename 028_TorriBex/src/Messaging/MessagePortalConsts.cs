/*
 * Holds fixed endpoint and socket timeout settings. The port is paired with IPAddress.Loopback, so
 * that endpoint is reachable only from the same machine.
 */
using System;
using System.Net;

namespace TorriBex.Messaging
{
    internal static class MessagePortalConsts
    {
        #region Portal Parameters

        public const int Port = 61717;
        public static readonly IPAddress Address = IPAddress.Loopback;

        #endregion

        #region Socket Parameters

        /// <summary>
        /// These are readonly rather than const because TimeSpan and IPAddress values can't be
        /// compile-time constants.
        /// </summary>
        public static readonly TimeSpan SocketSendTimeout = TimeSpan.FromSeconds(1);
        public static readonly TimeSpan SocketReceiveTimeout = TimeSpan.FromSeconds(60);

        #endregion
    }
}
