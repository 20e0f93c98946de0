// Stand-in for the COM object "CommonVMO.Velocity": encrypts and decrypts the application-role password.
// AES-256-CBC with a fixed stand-in key; the result is Base64 of IV + ciphertext.
using System;
using System.Security.Cryptography;
using System.Text;

namespace CommonVMO
{
    public class Velocity
    {
        static readonly byte[] s_key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("CommonVMO stand-in key"));

        public string EncryptApplicationRole(object value)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = s_key;
                aes.GenerateIV();
                byte[] plain = Encoding.UTF8.GetBytes(Convert.ToString(value) ?? "");
                byte[] cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length);
                byte[] all = new byte[aes.IV.Length + cipher.Length];
                aes.IV.CopyTo(all, 0);
                cipher.CopyTo(all, aes.IV.Length);
                return Convert.ToBase64String(all);
            }
        }

        public string DecryptApplicationRole(object value)
        {
            byte[] all = Convert.FromBase64String(Convert.ToString(value) ?? "");
            using (var aes = Aes.Create())
            {
                aes.Key = s_key;
                byte[] iv = new byte[16];
                Array.Copy(all, iv, 16);
                aes.IV = iv;
                return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16));
            }
        }
    }
}
