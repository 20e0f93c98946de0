namespace TorriBex.Messaging.RalleTix2
{
    using System.Net;
    using TorriBex.Net;

    /// <summary>
    /// Base class for a RalleTix2 message handler.
    /// This class is considered to be a communication command dispatcher.
    /// </summary>
    public abstract class MessageHandler
    {
        /// <summary>
        /// Initializes a new instance of the MessageHandler class.
        /// </summary>
        public MessageHandler()
        {
            var ethernetAdapter = NetworkUtilityCE.GetEthernetAdapterInfo("SMSC91181");

            if (ethernetAdapter == null)
            {
                SenderId = MacAddress.Empty;
                return;
            }

            SenderId = ethernetAdapter.Address;
        }

        /// <summary>
        /// Gets or sets the ID of this communication node.
        /// </summary>
        public MacAddress SenderId { get; set; }

        /// <summary>
        /// Synced IPAddress for ActiveSyncConnection
        /// </summary>
        public static IPAddress ActiveSyncAddress
        {
            get
            {
                lock (activeSyncLock)
                {
                    if (activeSync == null) {
                        activeSync = IPAddress.Parse("192.168.55.101");
                    }
                }

                return activeSync;
            }
        }

        private static object activeSyncLock = new object();
        private static IPAddress activeSync = null;
	}
}
