/*
 * A protocol message carries sender and destination ids, a two-character version, a UTC timestamp,
 * a numeric id and an ordered collection of tagged data elements. The constructor fills in
 * defaults, so a message can be populated without setting every field. Disposing the message
 * disposes each element and drops the collection, so elements added to it belong to the message.
 */
using System;

using MacAddress = TorriBex.Net.MacAddress;
using TorriBex.Properties;

namespace TorriBex.Messaging
{
    public class ProtocolMessage : IDisposable
    {
        #region Private Data

        private bool disposed = false;

        private MacAddress senderId;
        private MacAddress destinationId;
        private string version;
        private DateTime timestamp;

        #endregion

        #region Constructor

        public ProtocolMessage()
        {
            this.DataElements = new ProtocolDataCollection();
            this.Version = "01";
            // Assigned through the property, so the value passes the UTC check.
            this.Timestamp = DateTime.UtcNow;

            this.SenderId = MacAddress.Empty;
            this.DestinationId = MacAddress.Empty;
        }

        ~ProtocolMessage()
        {
            Dispose(false);
        }

        #endregion

        #region Public Variables

        /// <summary>
        /// Unique Message ID.
        /// </summary>
        public UInt32 MessageId { get; set; }

        public DateTime Timestamp
        {
            get { return timestamp; }
            set
            {
                // Local and Unspecified values both go through ToUniversalTime, which treats
                // Unspecified as local time.
                if (value.Kind != DateTimeKind.Utc) // assume local
                    timestamp = value.ToUniversalTime();
                else
                    timestamp = value;
            }
        }

        /// <summary>
        /// Should be two characters.
        /// </summary>
        public string Version
        {
            get { return version; }
            set
            {
                // Only a length of exactly two is accepted, so "1" and "001" both throw. A null
                // value fails on Length with NullReferenceException.
                if (value.Length != 2)
                    throw new NotSupportedException(Resource.MesssageVersionStringTooLong);
                version = value;
            }
        }

        public MacAddress SenderId
        {
            get { return senderId; }
            set { senderId = value; }
        }

        public MacAddress DestinationId
        {
            get { return destinationId; }
            set { destinationId = value; }
        }

        public ProtocolDataCollection DataElements { get; set; }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // The finalizer passes false and skips the elements, since they may already have
                // been finalized.
                if (disposing)
                {
                    foreach (var element in DataElements)
                    {
                        element.Dispose();
                    }

                    // After disposal DataElements is null, so using the collection through this
                    // message throws NullReferenceException.
                    DataElements = null;
                }

                disposed = true;
            }
        }
        #endregion
    }
}
