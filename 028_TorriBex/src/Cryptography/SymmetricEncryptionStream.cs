/*
 * Wraps a stream so that bytes written are encrypted and bytes read are decrypted with one
 * symmetric algorithm, key and IV. A separate CryptoStream is built over the same inner stream for
 * each direction the inner stream supports. Close decides which of them to close, so a final
 * padded block is written only when needed. Position, length and seeking pass straight to the
 * inner stream and therefore count ciphertext bytes.
 */
using System.IO;
using System.Security.Cryptography;

namespace TorriBex.Cryptography
{
    /// <summary>
    /// Wraps a stream and provides symmetric encryption algorithm encryption and decryption.
    /// </summary>
    public class SymmetricEncryptionStream : Stream
    {
        private SymmetricAlgorithm encryptionAlgorithm;
        private CryptoStream outStream;
        private CryptoStream inStream;
        private Stream innerStream;
        private bool written;

        /// <summary>
        /// Uses SymmetricAlgorithm.Create(), the framework's configured default algorithm, so the
        /// key and IV sizes must suit that algorithm.
        /// </summary>
        public SymmetricEncryptionStream(Stream innerStream, byte[] key, byte[] iv) :
            this(innerStream, SymmetricAlgorithm.Create(), key, iv)
        {
            
        }

        public SymmetricEncryptionStream(Stream innerStream, SymmetricAlgorithm algorithm, byte[] key, byte[] iv)
            : base()
        {
            encryptionAlgorithm = algorithm;
            
            this.innerStream = innerStream;
            // A direction the inner stream lacks gets null, so Read needs a readable inner stream
            // and Write a writable one.
            outStream = this.innerStream.CanWrite ? new CryptoStream(this.innerStream, encryptionAlgorithm.CreateEncryptor(key, iv), CryptoStreamMode.Write) : null;
            inStream = this.innerStream.CanRead ? new CryptoStream(this.innerStream, encryptionAlgorithm.CreateDecryptor(key, iv), CryptoStreamMode.Read) : null;
        }

        #region Inherited methods and properties

        public override bool CanRead
        {
            get { return innerStream.CanRead; }
        }

        public override bool CanSeek
        {
            get { return innerStream.CanSeek; }
        }

        public override bool CanWrite
        {
            get { return innerStream.CanWrite; }
        }

        public override long Length
        {
            get { return innerStream.Length; }
        }

        public override long Position
        {
            get
            {
                return innerStream.Position;
            }
            set
            {
                innerStream.Position = value;
            }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return inStream.Read(buffer, offset, count);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // Recorded so that Close knows whether a final block has to be written.
            written = true;
            outStream.Write(buffer, offset, count);
        }

        public override void Close()
        {
            Flush();
            // Closing the encrypting CryptoStream writes the final padded block and closes the
            // inner stream. On a read-write stream this is skipped when nothing was written, so
            // reading alone appends no padding.
            if (outStream != null && (written || inStream == null))
                outStream.Close();
            if (inStream != null)
                inStream.Close();
            
            base.Close();
        }

        public override void Flush()
        {
            if (inStream != null)
                inStream.Flush();
            if (outStream != null)
                outStream.Flush();
            innerStream.Flush();
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return innerStream.Seek(offset, origin);
        }

        public override void SetLength(long value)
        {
            innerStream.SetLength(value);
        }

        #endregion
    }
}
