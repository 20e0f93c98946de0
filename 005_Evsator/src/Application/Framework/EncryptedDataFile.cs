using System.Collections.Generic;
using System.IO;
using Evsator.SecureStorage;
using CompactFormatter.Attributes;
using CompactFormatter;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Holds named values that are each serialized and then encrypted on their own. CryptoProvider
    /// must be set before Set or Save is called.
    /// </summary>
    public class EncryptedDataFile
    {
        // These variables are intentionally not serialized:
        // - _serial because it is a shared helper, not part of the data
        // - _crypto for security reasons so we can never share the unwrapped data encryption key
        //           or its wrapped representation, which would allow someone to decrypt the data.

        [NotSerialized]
        private static readonly Serializer _serial = new Serializer();

        [NotSerialized]
        private CryptoProvider _crypto;

        private byte[] _secretKey;

        private readonly IDictionary<string, byte[]> _data = new Dictionary<string, byte[]>();

       

        public void Set(string name, object data)
        {
            _data[name] = _crypto.Encrypt(_serial.Serialize(data));
        }

        public byte[] Get(string name)
        {
            // Returns the stored ciphertext, not the decrypted value. An unknown name gives null.
            return !_data.ContainsKey(name) ? null : _data[name];
        }

        public ICollection<string> KeyNames
        {
            get { return _data.Keys; }
        }

        public CryptoProvider CryptoProvider
        {
            get { return _crypto; }
            set { _crypto = value; }
        }

        public byte[] SecretKey
        {
            get { return _secretKey; }
            set { _secretKey = value; }
        }

        public void Save(string filename)
        {
            // The wrapped key from the provider is stored with the file, so that a loaded instance
            // can get its key back.
            _secretKey = _crypto.EncryptedSecretKey;
            var data = _serial.Serialize(this);
            using (var f = File.Create(filename))
            {
                f.Write(data, 0, data.Length);
            }
        }

        public static EncryptedDataFile Load(string filename)
        {
            var bytes = new byte[new FileInfo(filename).Length];
            using (var f = File.OpenRead(filename))
            {
                // A single Read call is trusted to fill the buffer.
                f.Read(bytes, 0, bytes.Length);
            }
            // The loaded instance has no CryptoProvider, so it must be given one before Set or
            // Save is used.
            return _serial.Deserialize<EncryptedDataFile>(bytes);
        }
    }
}
