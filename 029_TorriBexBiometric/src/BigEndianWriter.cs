using System;
using System.Text;
using System.IO;

namespace TorriBex.Biometric
{
    /// <summary>
    /// Wraps a BinaryWriter and writes integers most significant byte first. Byte arrays pass
    /// through unchanged.
    /// </summary>
    public class BigEndianWriter :IDisposable
    {
        private BinaryWriter mBaseWriter;
        private bool ownReader = true; // true if the writer should close it's `underlying stream upon close/dispose.
        public BigEndianWriter(Stream s, bool ownStream)
        {
            this.mBaseWriter = new BinaryWriter(s, Encoding.ASCII);
            this.ownReader = ownStream;
        }

        /// <summary>
        /// Owns the stream, so Dispose closes the BinaryWriter and with it the stream.
        /// </summary>
        public BigEndianWriter(Stream s)
        {
            this.mBaseWriter = new BinaryWriter(s, Encoding.ASCII);
            this.ownReader = true;
        }

        public BigEndianWriter(BinaryWriter baseReader, bool ownReader)
        {
            this.mBaseWriter = baseReader;
            this.ownReader = ownReader;
        }

        public BigEndianWriter(BinaryWriter baseReader)
        {
            this.mBaseWriter = baseReader;
            this.ownReader = true;
        }

        public void Write(byte data)
        {
            this.mBaseWriter.Write(data);
        }

        public void Write(Int16 data)
        {
            // Network Order is big endian
            WriteBigEndianBytes(BitConverter.GetBytes(data));
        }

        public void Write(UInt16 data)
        {
            // Network Order is big endian
            WriteBigEndianBytes(BitConverter.GetBytes(data));
        }

        public void Write(UInt32 data)
        {
            WriteBigEndianBytes(BitConverter.GetBytes(data));
        }

        // Class to write Endian Neutral data out to the mBaseReader.
        // Takes a byte[] array of data that is assumed to be in Windows-Intel order.  (LSB first)
        // Then writes it to the mBaseReader in Big-Endian order.  This allows you to take a 
        // C++ created value and save it out in a Endian Neutral way.
        // This function takes the InputByteArray and writes out the pieces and parts of it
        // in reverse order (the MSB is stored first, the LSB last).
        public void WriteBigEndianBytes(byte[] bytes)
        {
            var size = bytes.Length;
            // Reverses the host-order bytes from BitConverter, which assumes a little-endian host.
            // UInt16 300 comes in as 0x2C 0x01 and is written as 0x01 0x2C.
            for(int j=size-1; j>=0; j--)
                this.mBaseWriter.Write(bytes[j]);
        }

        public void Write(byte[] data, Int32 index, Int32 count)
        {
            this.mBaseWriter.Write(data, index, count);
        }
        
        public void Write(byte[] data)
        {
            this.mBaseWriter.Write(data);
        }

        /// <summary>
        /// Closes the base writer even when it is not owned.
        /// </summary>
        public void Close()
        {
            this.mBaseWriter.Close();
        }

        public Stream BaseStream
        {
            get
            {
                return this.mBaseWriter.BaseStream;
            }
        }

        /// <summary>
        /// Dispose(false) never touches the base writer, so finalizing does not close it.
        /// </summary>
        ~BigEndianWriter()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected void Dispose(bool disposing)
        {
            // Only an explicit Dispose on an owning instance releases the base writer.
            if (disposing && this.ownReader)
            {
                this.mBaseWriter.Dispose();
            }
        }
    }
}
