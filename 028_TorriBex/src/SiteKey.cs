using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Security.AccessControl;
using System.Reflection;

namespace TorriBex
{

    /// <summary>
    /// Contains methods to manage encrypting and storing the Site Key
    /// </summary>
    public static class SiteKey
    {

        /// <summary>
        /// The size in bytes of the Site Key
        /// </summary>
        private const int SitekeyLength = 16;


        /// <summary>
        /// Gets the Site Key from the executing assembly's directory, creating it first if it does not exist
        /// </summary>
        /// <returns>A byte sequence of the Site Key</returns>
        [Obsolete]
        public static byte[] GetSiteKey()
        {
            string sitekeyFile = GetSiteKeyFile();

            if (!File.Exists(sitekeyFile))
            {
                WriteSiteKey(sitekeyFile);
            }

            byte[] sitekey = new byte[SitekeyLength];
            using (FileStream readStream = File.OpenRead(sitekeyFile))
            {
                readStream.Read(sitekey, 0, SitekeyLength);
            }
            return sitekey;
        }


        /// <summary>
        ///  Gets a string representation of the Site Key.
        /// </summary>
        /// <returns>A string representation of the Site Key</returns>
        [Obsolete]
        public static string GetSiteKeyString()
        {
            return ByteToString(GetSiteKey());
        }


        /// <summary>
        /// Encrypts the Site Key with a key seed using Triple DES.
        /// </summary>
        /// <param name="siteKey">The Site Key to encrypt</param>
        /// <param name="keySeed">A client ID or other pseudo-random byte sequence used in encryption and decryption</param>
        /// <returns>A byte sequence of the encrypted Site Key</returns>
        public static byte[] EncryptSiteKey(byte[] siteKey, byte[] keySeed)
        {
            if (siteKey.Length != SitekeyLength)
            {
                throw new ArgumentOutOfRangeException("siteKey");
            }

            if (keySeed.Length != 6)
            {
                throw new ArgumentOutOfRangeException("keySeed");
            }


            TripleDESCryptoServiceProvider crypto = new TripleDESCryptoServiceProvider();

            // compute key
            int keySize = crypto.KeySize / 8;
            var keySeedList = new List<byte>();
            keySeedList.AddRange(keySeed);
            while (keySeedList.Count < keySize)
            {
                keySeedList.AddRange(keySeed);
            }
            var key = keySeedList.ToArray();
            Array.Resize(ref key, keySize);

            // compute IV
            byte[] IV = new byte[crypto.BlockSize / 8];
            var reversedSeed = keySeed.Reverse().ToArray();
            if (reversedSeed.Length < IV.Length)
            {
                Array.Resize(ref reversedSeed, IV.Length);
            }
            Array.Copy(reversedSeed, 0, IV, 0, IV.Length);

            using (MemoryStream memoryStream = new MemoryStream())
            {
                CryptoStream cryptoStream = new CryptoStream(memoryStream, crypto.CreateEncryptor(key, IV), CryptoStreamMode.Write);
                cryptoStream.Write(siteKey, 0, SitekeyLength);
                cryptoStream.Close();

                return memoryStream.ToArray();
            }
        }


        /// <summary>
        /// Decrypts an encrypted Site Key with a key seed using Triple DES.
        /// </summary>
        /// <param name="encryptedSiteKey">An encrypted Site Key to decrypt</param>
        /// <param name="keySeed">A client ID or other pseudo-random byte sequence used in encryption and decryption</param>
        /// <returns>A byte sequence of the decrypted Site Key</returns>
        public static byte[] DecryptSiteKey(byte[] encryptedSiteKey, byte[] keySeed)
        {

            if (keySeed.Length != 6)
            {
                throw new ArgumentOutOfRangeException("keySeed");
            }

            TripleDESCryptoServiceProvider crypto = new TripleDESCryptoServiceProvider();

            // compute key
            int keySize = crypto.KeySize / 8;
            var keySeedList = new List<byte>();
            keySeedList.AddRange(keySeed);
            while (keySeedList.Count < keySize)
            {
                keySeedList.AddRange(keySeed);
            }
            var key = keySeedList.ToArray();
            Array.Resize(ref key, keySize);

            // compute IV
            byte[] IV = new byte[crypto.BlockSize / 8];
            var reversedSeed = keySeed.Reverse().ToArray();
            if (reversedSeed.Length < IV.Length)
            {
                Array.Resize(ref reversedSeed, IV.Length);
            }
            Array.Copy(reversedSeed, 0, IV, 0, IV.Length);


            using (MemoryStream memoryStream = new MemoryStream(encryptedSiteKey))
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, crypto.CreateDecryptor(key, IV), CryptoStreamMode.Read))
                {
                    byte[] decryptedSiteKey = new byte[SitekeyLength];
                    cryptoStream.Read(decryptedSiteKey, 0, SitekeyLength);
                    return decryptedSiteKey;
                }
            }

        }


        /// <summary>
        /// Creates a GUID-based Site Key and writes it to a read-only, hidden file
        /// </summary>
        /// <param name="siteKeyFile">The location and name of the file to create for the Site Key</param>
        private static void WriteSiteKey(string siteKeyFile)
        {
            byte[] sitekey = CreateSiteKey();

            FileInfo file = new FileInfo(siteKeyFile);

            using (FileStream writeStream = file.OpenWrite())
            {
                writeStream.Write(sitekey, 0, sitekey.Length);
            }
            file.Attributes = FileAttributes.ReadOnly | FileAttributes.Hidden | file.Attributes;
        }


        /// <summary>
        /// Generates a random GUID-based Site Key
        /// </summary>
        /// <returns>The Site Key</returns>
        public static byte[] CreateSiteKey()
        {
            Guid guid = Guid.NewGuid();
            byte[] sitekey = guid.ToByteArray();
            return sitekey;
        }


        /// <summary>
        /// Gets the name and location of the sitekey file
        /// </summary>
        /// <returns>The name and location of the site key file</returns>
        private static string GetSiteKeyFile()
        {
            string path = Assembly.GetExecutingAssembly().GetName().CodeBase;
            if (path.StartsWith("file://", StringComparison.InvariantCultureIgnoreCase))
            {
                path = new Uri(path).LocalPath;
            }
            string pathName = Path.GetDirectoryName(path);
            return Path.Combine(pathName, "sitekey");
        }


        /// <summary>
        /// Converts a Site Key byte array to a string representation
        /// </summary>
        /// <param name="bytes">An array of bytes to convert</param>
        /// <returns>A string-based representation of the Site Key</returns>
        private static string ByteToString(byte[] bytes)
        {
            StringBuilder sb = new StringBuilder();
            if (bytes != null)
            {
                foreach (byte bytevalue in bytes)
                {
                    sb.AppendFormat("{0:X2}", bytevalue);
                }
            }
            return sb.ToString();
        }

    }
}
