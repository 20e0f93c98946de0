/*
 * A tagged byte payload and a plain List of such payloads form the element model that messages and
 * nested sets are built from. Value and CalculateLength are virtual, so the set and stream
 * subclasses compute their bytes on demand.
 */
using System;
using System.Collections.Generic;

namespace TorriBex.Messaging
{
    public class ProtocolData : IDisposable
    {
        private bool disposed = false;

        ~ProtocolData()
        {
            Dispose(false);
        }

        public UInt16 Tag { get; set; }
        public virtual byte[] Value { get; set; }

        public virtual long CalculateLength()
        {
            // A null payload counts as zero bytes instead of failing.
            return Value == null ? 0 : Value.Length;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only records disposal. Subclasses override it to release their own resources.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
            }
        }
    }


    public class ProtocolDataCollection : List<ProtocolData>
    {
        public ProtocolDataCollection()
        {
        }

        public ProtocolDataCollection(IEnumerable<ProtocolData> collection)
            : base(collection)
        {
        }
    }
}
