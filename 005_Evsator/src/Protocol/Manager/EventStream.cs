using System;
using System.IO;

namespace Evsator.Protocol.Manager
{
    /// <summary>
    /// Passes reads and writes to another stream and reports the bytes moved so far against
    /// TotalLength, the length of the message in transit (set by ProtocolMessage).
    /// </summary>
    internal class EventStream : Stream
    {
        private readonly Stream _inner;
        private readonly TransferProgress _progress;
        private int _sent;
        private int _received;

        public EventStream(Stream inner, TransferProgress progress)
        {
            _inner = inner;
            _progress = progress;
        }

        public int TotalLength { get; set; }

        public override int Read(byte[] buffer, int offset, int count)
        {
            int read = _inner.Read(buffer, offset, count);
            _received += read;
            // The length prefix is read before TotalLength is known; nothing is reported until then.
            if (_progress != null && TotalLength > 0)
                _progress(false, TotalLength, _received);
            return read;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            _inner.Write(buffer, offset, count);
            _sent += count;
            if (_progress != null)
                _progress(true, TotalLength, _sent);
        }

        public override void Flush() { _inner.Flush(); }
        public override bool CanRead { get { return _inner.CanRead; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return _inner.CanWrite; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }
}
