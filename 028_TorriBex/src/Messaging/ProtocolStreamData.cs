/*
 * A protocol element whose payload lives in a Stream, so it is held as a byte array only while
 * Value is read. Reading Value copies the whole stream into a new array. Writing Value replaces
 * the stream's content. Both need a seekable stream and restore or reset its position. The element
 * owns the stream and closes it on Dispose.
 */
using System;
using System.IO;

namespace TorriBex.Messaging
{
    public class ProtocolStreamData : ProtocolData
    {
        private bool disposed = false;

        public Stream Stream { get; set; }

        public override byte[] Value
        {
            get
            {
                // Disposal is checked before the null stream, so a disposed element reports
                // InvalidOperationException either way.
                if (disposed)
                    throw new InvalidOperationException();
                if (Stream == null)
                    throw new InvalidOperationException();
                if (!Stream.CanSeek)
                    throw new NotSupportedException();
                if (!Stream.CanRead)
                    throw new NotSupportedException();

                byte[] bytes = new byte[Stream.Length];
                long curPosition = Stream.Position;

                Stream.Position = 0;
                int offset = 0;
                int read;
                // Read may return fewer bytes than requested, so the loop runs until the array is
                // full or Read returns 0.
                while (offset < bytes.Length && (read = Stream.Read(bytes, offset, bytes.Length - offset)) > 0)
                    offset += read;
                // Restores the caller's position, so reading Value doesn't move other readers of
                // the stream.
                Stream.Position = curPosition;
                
                return bytes;
            }
            set
            {
                if (disposed)
                    throw new InvalidOperationException();
                if (Stream == null)
                    throw new InvalidOperationException();
                if (!Stream.CanSeek)
                    throw new NotSupportedException();
                if (!Stream.CanWrite)
                    throw new NotSupportedException();

                Stream.Position = 0;
                Stream.Write(value, 0, value.Length);
                // Truncates after writing, so a shorter value leaves no old bytes at the end.
                // Position is then rewound to the start.
                Stream.SetLength(value.Length);
                Stream.Position = 0;
            }
        }

        public override long CalculateLength()
        {
            // Uses Stream.Length without reading any data.
            return Stream == null ? 0 : Stream.Length;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (Stream != null)
                    Stream.Close();
                Stream = null;
                disposed = true;
            }

            base.Dispose(disposing);
        }
    }
}
