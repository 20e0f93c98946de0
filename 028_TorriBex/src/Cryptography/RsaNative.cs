using System;
using System.Runtime.InteropServices;

namespace TorriBex.Cryptography
{
    /// <summary>
    /// Calls into the RSA BSAFE Crypto-C ME library of the device. Where the library can't be
    /// loaded, CryptoUtility's first call fails and it uses BouncyCastle instead.
    /// </summary>
    internal static class RsaNative
    {
        private const string Library = "cryptocme.dll";

        internal enum R_RES_FLAG : int
        {
            R_RES_FLAG_DEF = 0,
        }

        internal enum R_FLAG_SHARE : int
        {
            R_FLAG_SHARE_DATA = 1,
        }

        internal enum R_CERT_TYPE : int
        {
            R_CERT_TYPE_X509 = 1,
        }

        internal enum R_CR_ALG_TYPE : int
        {
            R_CR_TYPE_DIGEST = 2,
            R_CR_TYPE_ASYM = 3,
            R_CR_TYPE_SIGNATURE = 4,
        }

        internal enum R_CR_ALG_SUB : int
        {
            R_CR_SUB_NONE = 0,
            R_CR_SUB_PUB_DEC = 4,
            R_CR_SUB_VERIFY = 6,
        }

        [DllImport(Library)]
        internal static extern IntPtr RSA_MES_get_default_resource_list();

        [DllImport(Library)]
        internal static extern int RSA_LIB_CTX_new(IntPtr resourceList, R_RES_FLAG flag, ref IntPtr libraryContext);

        [DllImport(Library)]
        internal static extern int RSA_LIB_CTX_free(IntPtr libraryContext);

        [DllImport(Library)]
        internal static extern int RSA_CR_CTX_new(IntPtr libraryContext, R_RES_FLAG flag, ref IntPtr cryptoContext);

        [DllImport(Library)]
        internal static extern int RSA_CR_CTX_free(IntPtr cryptoContext);

        [DllImport(Library)]
        internal static extern int RSA_CR_ID_from_string(byte[] name, ref int id);

        [DllImport(Library)]
        internal static extern int RSA_CR_new(IntPtr cryptoContext, R_CR_ALG_TYPE type, int algorithmId, R_CR_ALG_SUB sub, ref IntPtr algorithm);

        [DllImport(Library)]
        internal static extern int RSA_CR_free(IntPtr algorithm);

        [DllImport(Library)]
        internal static extern int RSA_CR_asym_decrypt_init(IntPtr algorithm, IntPtr publicKey);

        [DllImport(Library)]
        internal static extern int RSA_CR_asym_decrypt(IntPtr algorithm, byte[] data, uint dataLength, byte[] output, ref uint outputLength);

        [DllImport(Library)]
        internal static extern int RSA_CR_verify_init(IntPtr algorithm, IntPtr publicKey);

        [DllImport(Library)]
        internal static extern int RSA_CR_verify(IntPtr algorithm, byte[] data, uint dataLength, byte[] signature, uint signatureLength, ref int result);

        [DllImport(Library)]
        internal static extern int RSA_CR_digest_init(IntPtr algorithm);

        [DllImport(Library)]
        internal static extern int RSA_CR_digest(IntPtr algorithm, byte[] data, uint dataLength, byte[] digest, ref uint digestLength);

        [DllImport(Library)]
        internal static extern int RSA_CERT_CTX_new(IntPtr libraryContext, R_RES_FLAG flag, R_CERT_TYPE type, ref IntPtr certificateContext);

        [DllImport(Library)]
        internal static extern int RSA_CERT_CTX_free(IntPtr certificateContext);

        [DllImport(Library)]
        internal static extern int RSA_CERT_from_binary(IntPtr certificateContext, R_FLAG_SHARE flag, R_CERT_TYPE type, uint length, byte[] data, ref uint usedLength, ref IntPtr certificate);

        [DllImport(Library)]
        internal static extern int RSA_CERT_free(IntPtr certificate);

        [DllImport(Library)]
        internal static extern int RSA_CERT_public_key_to_R_PKEY(IntPtr certificate, R_FLAG_SHARE flag, ref IntPtr publicKey);

        [DllImport(Library)]
        internal static extern int RSA_CERT_verify(IntPtr certificate, IntPtr publicKey, ref int result);

        [DllImport(Library)]
        internal static extern int RSA_PKEY_free(IntPtr publicKey);
    }
}
