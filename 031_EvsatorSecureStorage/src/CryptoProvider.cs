using System;
using System.Security.Cryptography;
using System.Text;

namespace Evsator.SecureStorage
{
    /// <summary>
    /// Encrypts data with a random AES-256 secret key in counter mode, so the output has the length
    /// of the input. The secret key travels wrapped with an RSA-1024 key (EncryptedSecretKey, 128 bytes).
    /// </summary>
    public class CryptoProvider
    {
        private const int RSA_BITS = 1024;

        private readonly RSACryptoServiceProvider _rsa;
        private readonly bool _publicKeyOnly;
        private byte[] _secretKey;
        private byte[] _encryptedSecretKey;

        /// <summary>
        /// A new RSA key pair and a new secret key.
        /// </summary>
        public CryptoProvider()
        {
            _rsa = new RSACryptoServiceProvider(RSA_BITS);
            NewSecretKey();
        }

        /// <summary>
        /// A provider over a key made by ToByteArray: the server's public key when
        /// isServerPublicKey is true (encryption only), else a key pair such as main.key.
        /// </summary>
        public CryptoProvider(byte[] key, bool isServerPublicKey)
        {
            _rsa = new RSACryptoServiceProvider(RSA_BITS);
            _rsa.FromXmlString(Encoding.UTF8.GetString(key));
            _publicKeyOnly = isServerPublicKey || _rsa.PublicOnly;
            NewSecretKey();
        }

        private void NewSecretKey()
        {
            _secretKey = new byte[32];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(_secretKey);
            }
            _encryptedSecretKey = null;
        }

        /// <summary>
        /// The RSA key as bytes; publicKeyOnly leaves the private part out.
        /// </summary>
        public byte[] ToByteArray(bool publicKeyOnly)
        {
            return Encoding.UTF8.GetBytes(_rsa.ToXmlString(!publicKeyOnly && !_publicKeyOnly));
        }

        /// <summary>
        /// The secret key wrapped with the RSA public key. Setting it unwraps it with the private key,
        /// which fails with a CryptographicException under another key.
        /// </summary>
        public byte[] EncryptedSecretKey
        {
            get
            {
                if (_encryptedSecretKey == null)
                {
                    _encryptedSecretKey = _rsa.Encrypt(_secretKey, true);
                }
                return _encryptedSecretKey;
            }
            set
            {
                if (_publicKeyOnly)
                {
                    throw new CryptographicException("A public key cannot unwrap a secret key");
                }
                _secretKey = _rsa.Decrypt(value, true);
                _encryptedSecretKey = value;
            }
        }

        public byte[] Encrypt(byte[] data)
        {
            return Encrypt(data, 0, data.Length);
        }

        public byte[] Encrypt(byte[] data, int index, int count)
        {
            return Transform(data, index, count);
        }

        public byte[] Decrypt(byte[] data)
        {
            return Decrypt(data, 0, data.Length);
        }

        public byte[] Decrypt(byte[] data, int index, int count)
        {
            if (_publicKeyOnly)
            {
                throw new CryptographicException("A public key cannot decrypt");
            }
            return Transform(data, index, count);
        }

        /// <summary>
        /// AES counter mode, the counter starting at zero for every call.
        /// </summary>
        private byte[] Transform(byte[] data, int index, int count)
        {
            var output = new byte[count];
            var counter = new byte[16];
            var keyStream = new byte[16];
            using (var aes = Aes.Create())
            {
                aes.Mode = CipherMode.ECB;
                aes.Padding = PaddingMode.None;
                aes.Key = _secretKey;
                using (var encryptor = aes.CreateEncryptor())
                {
                    for (int pos = 0; pos < count; pos += 16)
                    {
                        encryptor.TransformBlock(counter, 0, 16, keyStream, 0);
                        for (int i = 0; i < 16 && pos + i < count; i++)
                        {
                            output[pos + i] = (byte)(data[index + pos + i] ^ keyStream[i]);
                        }
                        for (int i = 15; i >= 0 && ++counter[i] == 0; i--)
                        {
                        }
                    }
                }
            }
            return output;
        }
    }
}
