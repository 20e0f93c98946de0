using System;
using System.IO;

namespace TorriBex.Utility
{
    /// <summary>
    /// Copies a stream to another from its current position, reading the next chunk while the
    /// previous one is written, and hands each written chunk to a callback.
    /// </summary>
    public static class AsyncStreamCopier
    {
        private const int ChunkSize = 81920;

        public static void CopyStream(Stream source, Stream destination, Action<byte[], int> chunkWritten)
        {
            if (source == null)
                throw new ArgumentNullException("source");
            if (destination == null)
                throw new ArgumentNullException("destination");

            byte[] current = new byte[ChunkSize];
            byte[] next = new byte[ChunkSize];
            int read = source.Read(current, 0, ChunkSize);
            while (read > 0)
            {
                IAsyncResult pending = source.BeginRead(next, 0, ChunkSize, null, null);
                destination.Write(current, 0, read);
                if (chunkWritten != null)
                    chunkWritten(current, read);

                read = source.EndRead(pending);
                byte[] swap = current;
                current = next;
                next = swap;
            }
        }
    }
}
