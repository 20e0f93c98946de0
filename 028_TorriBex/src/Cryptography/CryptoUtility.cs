/*
 * Verifies certificate, data and detached CMS signatures, decrypts with a certificate's public key
 * and computes digests, each through one of two backends: native calls via RsaNative, or Bouncy
 * Castle. The static constructor fills two OID lookup tables, then tries to create a native
 * library context and a trial crypto context; only if both succeed does useRsa become true. Every
 * native path then creates its own short-lived contexts from the shared ctxLibrary and frees them
 * in a finally block. The three VerifyDetachedSignature overloads parse the CMS structure, pick
 * the first signer and a certificate, and hand off to RSAVerifyCMS or to SignerInformation.Verify.
 * Failures surface as CryptographicException with resource messages, and the native paths write
 * numbered step logs when the debug marker file exists.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Collections;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.X509.Store;
using Org.BouncyCastle.Crypto.Digests;
using System.Runtime.InteropServices;
using System.IO;
using TorriBex.Utility;

namespace TorriBex.Cryptography
{
    /// <summary>
    /// All members are static, and the static constructor runs before first use, so the backend
    /// choice is made once and holds for every later call.
    /// </summary>
    public sealed class CryptoUtility
    {
        /// <summary>
        /// True only when both native context creations in the static constructor return 0; every
        /// public method branches on it to pick the native or the Bouncy Castle path.
        /// </summary>
        static bool useRsa = false;
        /// <summary>
        /// Parent library context that each native path passes to RSA_CR_CTX_new or
        /// RSA_CERT_CTX_new to get its own per-call context; those per-call contexts are freed,
        /// this one is kept.
        /// </summary>
        static IntPtr ctxLibrary = IntPtr.Zero;

        /// <summary>
        /// Maps an OID string to a digest name. Both combined signature OIDs and plain digest OIDs
        /// are keys, so either kind found in a signer's digest OID resolves; several keys share one
        /// name.
        /// </summary>
        static Dictionary<string, string> DigestAlgorithms = new Dictionary<string, string>();
        /// <summary>
        /// Maps an OID string to a signature key family such as "RSA" or "ECDSA"; RSAVerifyCMS
        /// joins it with the digest name, e.g. "SHA256" and "RSA" give "SHA256_RSA".
        /// </summary>
        static Dictionary<string, string> EncryptionAlgorithms = new Dictionary<string, string>();
        /// <summary>
        /// Set once at type initialization; when true, native failures are written through
        /// FileLogger with a step number identifying the failing call.
        /// </summary>
        static bool isDebug = false;


        /// <summary>
        /// Constructor.
        /// </summary>
        static CryptoUtility()
        {
            // Checked only here, so creating or deleting the marker file later has no effect until
            // the type is loaded again.
            if (File.Exists("\\Storage Card\\Debug.txt"))
            {
                isDebug = true;
            }

            // check if RSA is enabled
            useRsa = false;
            // Both fields start from a known state, so any early exit below leaves the managed
            // fallback selected.
            ctxLibrary = IntPtr.Zero;

            // Dictionary.Add throws ArgumentException on a repeated key; such an entry would jump
            // straight to the catch, skip native setup and leave useRsa false, so new keys must
            // stay unique.
            try
            {
                // Digest table entries: combined signature OIDs first, then plain digest OIDs;
                // each value must be a name the native id lookup and Bouncy Castle both recognize.
                DigestAlgorithms.Add("2.16.840.1.101.3.4.3.1", "SHA224");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.3.2", "SHA256");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.3.3", "SHA384");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.3.4", "SHA512");
                DigestAlgorithms.Add("1.3.14.3.2.27", "SHA1");
                DigestAlgorithms.Add("1.3.14.3.2.2", "MD4");
                DigestAlgorithms.Add("1.3.14.3.2.4", "MD4");
                DigestAlgorithms.Add("1.3.14.3.2.3", "MD5");
                DigestAlgorithms.Add("1.3.14.3.2.29", "SHA1");
                DigestAlgorithms.Add("1.2.840.113549.1.1.2", "MD2");
                DigestAlgorithms.Add("1.2.840.113549.1.1.3", "MD4");
                DigestAlgorithms.Add("1.2.840.113549.1.1.4", "MD5");
                DigestAlgorithms.Add("1.2.840.113549.1.1.5", "SHA1");
                DigestAlgorithms.Add("1.2.840.113549.1.1.14", "SHA224");
                DigestAlgorithms.Add("1.2.840.113549.1.1.11", "SHA256");
                DigestAlgorithms.Add("1.2.840.113549.1.1.12", "SHA384");
                DigestAlgorithms.Add("1.2.840.113549.1.1.13", "SHA512");
                DigestAlgorithms.Add("1.2.840.10045.4.1", "SHA1");
                DigestAlgorithms.Add("1.2.840.10045.4.3.1", "SHA224");
                DigestAlgorithms.Add("1.2.840.10045.4.3.2", "SHA256");
                DigestAlgorithms.Add("1.2.840.10045.4.3.3", "SHA384");
                DigestAlgorithms.Add("1.2.840.10045.4.3.4", "SHA512");
                DigestAlgorithms.Add("1.2.840.10040.4.3", "SHA1");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.1", "SHA1");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.2", "SHA224");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.3", "SHA256");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.4", "SHA384");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.5", "SHA512");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.1", "SHA1");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.2", "SHA256");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.3", "SHA1");
                DigestAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.4", "SHA256");
                DigestAlgorithms.Add("1.2.840.113549.2.2", "MD2");
                DigestAlgorithms.Add("1.2.840.113549.2.4", "MD4");
                DigestAlgorithms.Add("1.2.840.113549.2.5", "MD5");
                DigestAlgorithms.Add("1.3.14.3.2.26", "SHA1");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.2.4", "SHA224");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.2.1", "SHA256");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.2.2", "SHA384");
                DigestAlgorithms.Add("2.16.840.1.101.3.4.2.3", "SHA512");
                DigestAlgorithms.Add("1.3.36.3.2.2", "RIPEMD128");
                DigestAlgorithms.Add("1.3.36.3.2.1", "RIPEMD160");
                DigestAlgorithms.Add("1.3.36.3.2.3", "RIPEMD256");
                DigestAlgorithms.Add("1.2.643.2.2.9", "GOST3411");
                DigestAlgorithms.Add("1.3.6.1.4.1.5849.1.2.1", "GOST3411");

                // Key family entries repeat the combined OIDs from the digest table, then add
                // key-only OIDs that have no digest entry, so a key-only encryption OID still
                // resolves here.
                EncryptionAlgorithms.Add("2.16.840.1.101.3.4.3.1", "DSA");
                EncryptionAlgorithms.Add("2.16.840.1.101.3.4.3.2", "DSA");
                EncryptionAlgorithms.Add("2.16.840.1.101.3.4.3.3", "DSA");
                EncryptionAlgorithms.Add("2.16.840.1.101.3.4.3.4", "DSA");
                EncryptionAlgorithms.Add("1.3.14.3.2.27", "DSA");
                EncryptionAlgorithms.Add("1.3.14.3.2.2", "RSA");
                EncryptionAlgorithms.Add("1.3.14.3.2.4", "RSA");
                EncryptionAlgorithms.Add("1.3.14.3.2.3", "RSA");
                EncryptionAlgorithms.Add("1.3.14.3.2.29", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.2", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.3", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.4", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.5", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.14", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.11", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.12", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.13", "RSA");
                EncryptionAlgorithms.Add("1.2.840.10045.4.1", "ECDSA");
                EncryptionAlgorithms.Add("1.2.840.10045.4.3.1", "ECDSA");
                EncryptionAlgorithms.Add("1.2.840.10045.4.3.2", "ECDSA");
                EncryptionAlgorithms.Add("1.2.840.10045.4.3.3", "ECDSA");
                EncryptionAlgorithms.Add("1.2.840.10045.4.3.4", "ECDSA");
                EncryptionAlgorithms.Add("1.2.840.10040.4.3", "DSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.1", "ECDSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.2", "ECDSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.3", "ECDSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.4", "ECDSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.2.5", "ECDSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.1", "RSA");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.2", "RSA");
                // These entries yield "RSAandMGF1", so the joined native name becomes e.g.
                // "SHA256_RSAandMGF1" and the Bouncy Castle name "SHA256withRSAandMGF1".
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.3", "RSAandMGF1");
                EncryptionAlgorithms.Add("0.4.0.127.0.7.2.2.2.1.4", "RSAandMGF1");
                EncryptionAlgorithms.Add("1.2.840.10040.4.1", "DSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.1", "RSA");
                EncryptionAlgorithms.Add("1.3.36.3.3.1", "RSA");
                EncryptionAlgorithms.Add("2.5.8.1.1", "RSA");
                EncryptionAlgorithms.Add("1.2.840.113549.1.1.10", "RSAandMGF1");
                EncryptionAlgorithms.Add("1.2.643.2.2.20", "GOST3410");
                EncryptionAlgorithms.Add("1.2.643.2.2.19", "ECGOST3410");
                EncryptionAlgorithms.Add("1.3.6.1.4.1.5849.1.6.2", "ECGOST3410");
                EncryptionAlgorithms.Add("1.3.6.1.4.1.5849.1.1.5", "GOST3410");

                // Used only as a trial handle to prove a crypto context can be created; it is
                // released right away.
                IntPtr ctxCertificate = IntPtr.Zero;

                // Native calls here return 0 on success; any non-zero code keeps useRsa false
                // without throwing.
                if (RsaNative.RSA_LIB_CTX_new(RsaNative.RSA_MES_get_default_resource_list(), RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxLibrary) == 0)
                {
                    // A crypto context built from the new library context is the last check before
                    // enabling the native backend.
                    if (RsaNative.RSA_CR_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxCertificate) == 0)
                    {
                        useRsa = true;

                        // The trial context is released at once; later methods create their own
                        // from ctxLibrary.
                        if (ctxCertificate != IntPtr.Zero)
                        {
                            RsaNative.RSA_CR_CTX_free(ctxCertificate);
                        }
                    }
                }
            }
            catch
            {
                // Reached on any exception from the table setup or the native calls; useRsa is
                // still false here, so every method uses the Bouncy Castle path.
                if (ctxLibrary != IntPtr.Zero)
                    RsaNative.RSA_LIB_CTX_free(ctxLibrary);
            }
        }

        /// <summary>
        /// Returns the flag to tell if the Safenet RSA is used or not.
        /// </summary>
        /// <returns></returns>
        public static bool IsRsaEnabled()
        {
            // Reports the choice made by the static constructor; callers can use it to know which
            // backend the other methods will use.
            return useRsa;
        }

        /// <summary>
        /// Decrypts the given data using the public key.
        /// </summary>
        /// <param name="cert">Certificate</param>
        /// <param name="data">Data to decrypt</param>
        /// <returns>Returns the decrypted data.</returns>
        public static byte[] DecryptData(X509Certificate cert, byte[] data)
        {
            // Replaced by both branches before return, or an exception is thrown first.
            byte[] decryptedData = new byte[0];

            if (useRsa)
            {
                // Every handle starts as zero so the finally block frees only those that were
                // actually created, whichever step throws.
                IntPtr ctxCertificate = IntPtr.Zero;
                IntPtr ctxCertificateAttributes = IntPtr.Zero;
                IntPtr ctxPublicKey = IntPtr.Zero;
                IntPtr ctxAlgorithm = IntPtr.Zero;
                IntPtr ctxLib = IntPtr.Zero;

                uint decryptedDataLength = 0;
                // Native output buffer of 4096 bytes; tempDataLength goes in as its capacity and
                // comes back as the number of bytes written.
                byte[] tempData = new byte[4096];
                uint tempDataLength = 4096;

                // The certificate's DER encoding is what the native parser consumes.
                byte[] encodedCert = cert.GetEncoded();

                try
                {
                    // Per-call crypto context from the shared library context; the decryption
                    // object is created from it below.
                    if (RsaNative.RSA_CR_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxLib) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    //Create a new certificate
                    if (RsaNative.RSA_CERT_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, ref ctxCertificate) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    //Extract the certificate from the binary
                    if (RsaNative.RSA_CERT_from_binary(ctxCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, (uint)encodedCert.Length, encodedCert, ref decryptedDataLength, ref ctxCertificateAttributes) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    // The public key is taken from the parsed certificate attributes, not from the
                    // certificate context.
                    if (RsaNative.RSA_CERT_public_key_to_R_PKEY(ctxCertificateAttributes, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, ref ctxPublicKey) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    // Asymmetric decryption with the public key; the numeric algorithm argument is
                    // passed as it stands.
                    if (RsaNative.RSA_CR_new(ctxLib, RsaNative.R_CR_ALG_TYPE.R_CR_TYPE_ASYM, 19, RsaNative.R_CR_ALG_SUB.R_CR_SUB_PUB_DEC, ref ctxAlgorithm) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    if (RsaNative.RSA_CR_asym_decrypt_init(ctxAlgorithm, ctxPublicKey) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    // The whole input is decrypted in one call into the 4096-byte buffer.
                    if (RsaNative.RSA_CR_asym_decrypt(ctxAlgorithm, data, (uint)data.Length, tempData, ref tempDataLength) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDecryptionException);
                    }

                    // Skips leading zero bytes of the output. Example: with tempDataLength 5 and
                    // output 00 00 41 42 43, i ends at 2 and the result is the three bytes 41 42
                    // 43.
                    int i = 0;
                    for (; tempData[i] == 0; i++) ;
                    
                    decryptedData = new byte[tempDataLength - i];

                    Array.Copy(tempData, i, decryptedData, 0, decryptedData.Length);
                }
                finally
                {
                    // Handles are freed in roughly the reverse order of creation, the crypto
                    // context last since the decryption object was created from it.
                    if (ctxAlgorithm != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_free(ctxAlgorithm);
                    }

                    if (ctxPublicKey != IntPtr.Zero)
                    {
                        RsaNative.RSA_PKEY_free(ctxPublicKey);
                    }

                    if (ctxCertificateAttributes != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_free(ctxCertificateAttributes);
                    }

                    if (ctxCertificate != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_CTX_free(ctxCertificate);
                    }

                    if (ctxLib != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_CTX_free(ctxLib);
                    }
                }
            }
            else
            {
                // Managed fallback: Init(false, key) sets the raw RSA engine to the decrypting
                // direction with the certificate's public key, and the whole input is processed as
                // one block.
                RsaEngine engine = new RsaEngine();
                engine.Init(false, cert.GetPublicKey());
                decryptedData = engine.ProcessBlock(data, 0, data.Length);
            }

            return decryptedData;
        }

        /// <summary>
        /// Checks only that rawCertToVerify carries a valid signature under rawIssuerCert's public
        /// key; it returns normally on success and throws CryptographicException on any failure in
        /// the native path.
        /// </summary>
        public static void VerifyCertificateSignature(byte[] rawCertToVerify, byte[] rawIssuerCert)
        {
            if (useRsa)
            {
                IntPtr ctxCertificate = IntPtr.Zero;
                IntPtr ctxIssuerCertificate = IntPtr.Zero;
                IntPtr ctxCertToVerify = IntPtr.Zero;
                IntPtr ctxPublicKey = IntPtr.Zero;

                // Filled by RSA_CERT_verify; this method accepts only the value 1 as a valid
                // signature.
                int result = 0;
                
                // Out-length filled by each RSA_CERT_from_binary call; both calls reuse it and its
                // value is not read afterwards.
                uint decryptedDataLength = 0;
                
                // Both certificates are parsed under the same certificate context, which is freed
                // last in the finally block.
                try
                {
                    //Create a new certificate
                    if (RsaNative.RSA_CERT_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, ref ctxCertificate) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }

                    //Extract the certificate from the binary
                    if (RsaNative.RSA_CERT_from_binary(ctxCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, (uint)rawIssuerCert.Length, rawIssuerCert, ref decryptedDataLength, ref ctxIssuerCertificate) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }

                    // The certificate being checked is parsed second; which one is which matters
                    // because only the issuer's public key is extracted.
                    if (RsaNative.RSA_CERT_from_binary(ctxCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, (uint)rawCertToVerify.Length, rawCertToVerify, ref decryptedDataLength, ref ctxCertToVerify) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }

                    // Get issuer cert's public key and verify this cert's signature with the issuer's public key.
                    if (RsaNative.RSA_CERT_public_key_to_R_PKEY(ctxIssuerCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, ref ctxPublicKey) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }

                    // Two separate checks: a non-zero return means the call itself failed, while
                    // result reports the signature outcome.
                    if (RsaNative.RSA_CERT_verify(ctxCertToVerify, ctxPublicKey, ref result) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }

                    if (result != 1)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedCertificateValidationException);
                    }
                }
                finally
                {
                    // Key and parsed certificates are freed before the certificate context they
                    // were created under.
                    if (ctxPublicKey != IntPtr.Zero)
                    {
                        RsaNative.RSA_PKEY_free(ctxPublicKey);
                    }

                    if (ctxCertToVerify != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_free(ctxCertToVerify);
                    }

                    if (ctxIssuerCertificate != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_free(ctxIssuerCertificate);
                    }

                    if (ctxCertificate != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_CTX_free(ctxCertificate);
                    }
                }
            }
            else
            {
                //verify the certificate
                X509CertificateParser parser = new X509CertificateParser();

                // Managed fallback parses both DER certificates with Bouncy Castle.
                Org.BouncyCastle.X509.X509Certificate cert = parser.ReadCertificate(rawCertToVerify);
                Org.BouncyCastle.X509.X509Certificate issuer = parser.ReadCertificate(rawIssuerCert);

                // Verify throws on a bad signature rather than returning false, so both branches
                // share one contract: returning normally means the signature checked out.
                cert.Verify(issuer.GetPublicKey());
            }
        }

        /// <summary>
        /// Verifies the signature for the given data signature.
        /// </summary>
        /// <param name="rawCertToVerify">Byte array representing the X.509 certificate that signed the data.</param>
        /// <param name="encryptionAlgorithm">String representing the encryption algorithm that should be used to verify the signature.</param>
        /// <param name="digestAlgorithm">String representing the digest algorithm that was used to sign the data.</param>
        /// <param name="data">The actual, unsigned data.</param>
        /// <param name="dataSignature">The signature of the unsigned data.</param>
        public static void VerifyDataSignature(byte[] rawCertToVerify, string encryptionAlgorithm, string digestAlgorithm, byte[] data, byte[] dataSignature)
        {
            // Native path; the caller's digest and encryption names are turned into native numeric
            // ids before any context is created.
            if (useRsa)
            {
                IntPtr ctxCertificate = IntPtr.Zero;
                IntPtr ctxLib = IntPtr.Zero;
                IntPtr ctxCertToVerify = IntPtr.Zero;
                IntPtr ctxPublicKey = IntPtr.Zero;
                IntPtr ctxAlgorithm = IntPtr.Zero;
                int digestAlgorithmId = 0;
                int algorithmId = 0;


                uint decryptedDataLength = 0;
                int retVal = 0;

                try
                {
                    // Joins the names with an underscore for the native id lookup, e.g. "SHA256"
                    // and "RSA" give "SHA256_RSA"; the managed branch joins with "with" instead.
                    var algorithmName = digestAlgorithm + "_" + encryptionAlgorithm;

                    // Buffer is one byte longer than the ASCII text and that last byte stays zero,
                    // giving a null-terminated string; "SHA256" becomes 7 bytes.
                    byte[] tempDataDigestAlgorithm = new byte[digestAlgorithm.Length + 1];
                    System.Text.Encoding.ASCII.GetBytes(digestAlgorithm, 0, digestAlgorithm.Length, tempDataDigestAlgorithm, 0);
                    RsaNative.RSA_CR_ID_from_string(tempDataDigestAlgorithm, ref digestAlgorithmId);

                    // Same null-terminated conversion for the joined name; "SHA256_RSA" becomes 11
                    // bytes.
                    byte[] tempDataAlgorithm = new byte[algorithmName.Length+1];
                    System.Text.Encoding.ASCII.GetBytes(algorithmName, 0, algorithmName.Length, tempDataAlgorithm, 0);
                    RsaNative.RSA_CR_ID_from_string(tempDataAlgorithm, ref algorithmId);

                    //Create a new certificate
                    if (RsaNative.RSA_CERT_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, ref ctxCertificate) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    //Extract the certificate from the binary
                    if (RsaNative.RSA_CERT_from_binary(ctxCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, (uint)rawCertToVerify.Length, rawCertToVerify, ref decryptedDataLength, ref ctxCertToVerify) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    if (RsaNative.RSA_CERT_public_key_to_R_PKEY(ctxCertToVerify, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, ref ctxPublicKey) != 0)
                    {
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }
                    
                    // The crypto context is created only after the certificate and its public key
                    // were obtained, and it is freed before them in the finally block.
                    if ((retVal = RsaNative.RSA_CR_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxLib)) != 0)
                    {
                        // Each debug log line starts with a step number from 1 to 5 so the log
                        // shows which native call failed and its return code.
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("1 RsaNative.RSA_CR_CTX_new " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    // Creates a signature-verify object for the combined algorithm id, so
                    // digesting and key checking happen under one id.
                    if ((retVal = RsaNative.RSA_CR_new(ctxLib, RsaNative.R_CR_ALG_TYPE.R_CR_TYPE_SIGNATURE, algorithmId, RsaNative.R_CR_ALG_SUB.R_CR_SUB_VERIFY, ref ctxAlgorithm)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("2 RsaNative.RSA_CR_new " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    // Binds the certificate's public key to the verify object; this must precede
                    // RSA_CR_verify.
                    if ((retVal = RsaNative.RSA_CR_verify_init(ctxAlgorithm, ctxPublicKey)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("3 RsaNative.RSA_CR_verify_init " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    int result = 0;
                    // Passes the raw data and the signature; result receives the verification
                    // outcome separately from the return code.
                    if ((retVal = RsaNative.RSA_CR_verify(ctxAlgorithm, data, (uint)data.Length, dataSignature, (uint)dataSignature.Length, ref result)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("4 RsaNative.RSA_CR_verify " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }

                    // Here result 0 is accepted and any other value fails.
                    if (result != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("5 result " + result);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                    }
                }
                finally
                {
                    // Frees the verify object before the crypto context it came from, and the key
                    // and parsed certificate before the certificate context.
                    if (ctxAlgorithm != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_free(ctxAlgorithm);
                    }

                    if (ctxLib != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_CTX_free(ctxLib);
                    }

                    if (ctxPublicKey != IntPtr.Zero)
                    {
                        RsaNative.RSA_PKEY_free(ctxPublicKey);
                    }

                    if (ctxCertToVerify != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_free(ctxCertToVerify);
                    }

                    if (ctxCertificate != IntPtr.Zero)
                    {
                        RsaNative.RSA_CERT_CTX_free(ctxCertificate);
                    }
                }
            }
            else
            {
                // Managed path: every exception inside, from certificate parsing, an unknown
                // signer name or a bad key, is turned into the same CryptographicException.
                try
                {
                    X509CertificateParser parser = new X509CertificateParser();
                    Org.BouncyCastle.X509.X509Certificate cert = parser.ReadCertificate(rawCertToVerify);

                    // Bouncy Castle mechanism names take the form digest + "with" + key family,
                    // e.g. "SHA256withRSA".
                    ISigner verifier = SignerUtilities.GetSigner(digestAlgorithm + "with" + encryptionAlgorithm);
                    verifier.Init(false, cert.GetPublicKey());
                    // The whole data buffer is fed before checking the signature.
                    verifier.BlockUpdate(data, 0, data.Length);

                    if (!verifier.VerifySignature(dataSignature))
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                }
                catch
                {
                    // This also catches the exception thrown just above for a false result, and
                    // replaces it with an exception carrying the same message.
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.FailedDataValidationException);
                }
            }
        }

        /// <summary>
        /// Verifies a detached signature against LRA-stored content.
        /// </summary>
        /// <param name="content">The original signed document.</param>
        /// <param name="signature">The DER-encoded signature block.</param>
        public static void VerifyDetachedSignature(byte[] content, byte[] signature)
        {
            // Wraps the separately stored content so the detached CMS signature can be checked
            // against it.
            CmsProcessableByteArray envelope = new CmsProcessableByteArray(content);
            // signature must be the encoded CMS signed-data; parsing errors throw from this
            // constructor.
            CmsSignedData signedData = new CmsSignedData(envelope, signature);
            
            // Only one signer
            ArrayList signerList = new ArrayList(signedData.GetSignerInfos().GetSigners());
            // Only the first signer is checked; with no signers the ArrayList indexer throws
            // ArgumentOutOfRangeException.
            SignerInformation signer = (SignerInformation)signerList[0];

            // Reads the certificates embedded in the CMS structure.
            IX509Store certStore = signedData.GetCertificates("Collection");
            // A selector with no criteria matches every embedded certificate.
            ArrayList certs = new ArrayList(certStore.GetMatches(new X509CertStoreSelector()));
            if (certs.Count <= 0)
            {
                // No embedded certificate means nothing to verify with; the exception names the
                // missing signer certificate.
                throw new ArgumentNullException("signature.DocumentSignerCertificate");
            }

            // The first embedded certificate is used without matching it to the signer's
            // identifier.
            X509Certificate cert = (X509Certificate)certs[0];

            //check if RSA is enabled
            if (useRsa)
            {
                // If the first call throws, the identical call is made once more; an exception
                // from the second attempt goes to the caller.
                try
                {
                    RSAVerifyCMS(signer, cert, content);
                }
                catch
                {
                    RSAVerifyCMS(signer, cert, content);
                }
            }
            else
            {
                // SignerInformation.Verify returns false rather than throwing on a mismatch, so
                // the false result is turned into an exception here.
                if (!signer.Verify(cert))
                {
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }
            }
        }

        /// <summary>
        /// Verifies a detached signature against LRA-stored content.
        /// </summary>
        /// <param name="content">The original signed document.</param>
        /// <param name="signature">The DER-encoded signature block.</param>
        /// <param name="getSignerCertCallback">This callback function should return the certificate corresponding 
        /// to the signer info that is being verified</param>
        public static void VerifyDetachedSignature(byte[] content, byte[] signature, Func<byte[]> getSignerCertCallback)
        {
            CmsProcessableByteArray envelope = new CmsProcessableByteArray(content);
            CmsSignedData signedData = new CmsSignedData(envelope, signature);

            // Only one signer
            ArrayList signerList = new ArrayList(signedData.GetSignerInfos().GetSigners());
            SignerInformation signer = (SignerInformation)signerList[0];

            // Certificate source order: embedded certificate first, then the callback, otherwise
            // an exception.
            X509Certificate cert = null;
            // First get the certificate from the detached signature
            IX509Store certStore = signedData.GetCertificates("Collection");
            ArrayList certs = new ArrayList(certStore.GetMatches(new X509CertStoreSelector()));
            // The callback is consulted only when the CMS structure carries no certificate.
            if ((certs != null) && (certs.Count > 0))
            {
                cert = (X509Certificate)certs[0];
            }
            // Then get the certificate that is returned by the caller's callback function
            else if (getSignerCertCallback != null)
            {
                // The callback must return a DER certificate; it is parsed with Bouncy Castle and
                // then used by either backend.
                byte[] rawCert = getSignerCertCallback();
                X509CertificateParser parser = new X509CertificateParser();
                cert = parser.ReadCertificate(rawCert);
            }
            // Finally, there's no ceritficate to verify, throw an exception
            else
            {
                // Reached when there is neither an embedded certificate nor a callback.
                throw new ArgumentNullException("signature.DocumentSignerCertificate");
            }

            //check if RSA is enabled
            if (useRsa)
            {
                try
                {
                    // Same two-attempt pattern as the other overloads: a failure on the second
                    // call propagates.
                    RSAVerifyCMS(signer, cert, content);
                }
                catch
                {
                    RSAVerifyCMS(signer, cert, content);
                }
            }
            else
            {
                // Managed check with the chosen certificate; false becomes a
                // CryptographicException.
                if (!signer.Verify(cert))
                {
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }
            }
        }

        /// <summary>
        /// Verifies a detached signature using the given certificate
        /// </summary>
        /// <param name="content"></param>
        /// <param name="signature"></param>
        /// <param name="rawCert"></param>
        public static void VerifyDetachedSignature(byte[] content, byte[] signature, byte[] rawCert)
        {
            CmsProcessableByteArray envelope = new CmsProcessableByteArray(content);
            CmsSignedData signedData = new CmsSignedData(envelope, signature);

            // Only one signer
            ArrayList signerList = new ArrayList(signedData.GetSignerInfos().GetSigners());
            SignerInformation signer = (SignerInformation)signerList[0];

            X509CertificateParser parser = new X509CertificateParser();
            // The caller's certificate is always used here; certificates embedded in the signature
            // are ignored.
            X509Certificate cert = parser.ReadCertificate(rawCert);

            //check if RSA is enabled
            if (useRsa)
            {
                try
                {
                    // Native verification with the caller's certificate, repeated once if the
                    // first call throws.
                    RSAVerifyCMS(signer, cert, content);
                }
                catch
                {
                    RSAVerifyCMS(signer, cert, content);
                }
            }
            else
            {
                if (!signer.Verify(cert))
                {
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }
            }
        }

        /// <summary>
        /// Generates digest for the given data.
        /// </summary>
        /// <param name="algorithm">Algorithm string representation.</param>
        /// <param name="data">Data to use for the digest creation.</param>
        /// <returns>Digest value.</returns>
        public static byte[] GenerateDigest(string algorithm, byte[] data)
        {
            // Set by one branch or left unset when an exception is thrown.
            byte[] digest = null;

            if (useRsa)
            {
                IntPtr ctxLib = IntPtr.Zero;
                IntPtr ctxAlgorithm = IntPtr.Zero;
                int algorithmId = 0;
                int retVal = 0;

                try
                {
                    // Null-terminated ASCII name for the native id lookup; "SHA1" becomes 5 bytes
                    // with a trailing zero.
                    byte[] tempData = new byte[algorithm.Length + 1];
                    System.Text.Encoding.ASCII.GetBytes(algorithm, 0, algorithm.Length, tempData, 0);
                    RsaNative.RSA_CR_ID_from_string(tempData, ref algorithmId);

                    // Per-call crypto context from the shared library context; freed in the
                    // finally block after the digest object.
                    if ((retVal = RsaNative.RSA_CR_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxLib)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("1 RsaNative.RSA_CR_CTX_new " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                    }

                    // Digest objects use the digest type with no sub-operation.
                    if ((retVal = RsaNative.RSA_CR_new(ctxLib, RsaNative.R_CR_ALG_TYPE.R_CR_TYPE_DIGEST, algorithmId, RsaNative.R_CR_ALG_SUB.R_CR_SUB_NONE, ref ctxAlgorithm)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("2 RsaNative.RSA_CR_new " + retVal);
                            logger.LogMessage("2 Digest Algorithm = " + algorithm + ", RSA ID = " + algorithmId);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                    }

                    // Initialization must come before RSA_CR_digest, which hashes the whole buffer
                    // in one call.
                    if ((retVal = RsaNative.RSA_CR_digest_init(ctxAlgorithm)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("3 RsaNative.RSA_CR_digest_init " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                    }

                    // outLength goes in as the 4096-byte capacity and comes back as the real
                    // digest length.
                    byte[] tempDigest = new byte[4096];
                    uint outLength = 4096;
                    if ((retVal = RsaNative.RSA_CR_digest(ctxAlgorithm, data, (uint)data.Length, tempDigest, ref outLength)) != 0)
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("4 RsaNative.RSA_CR_digest " + retVal);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                    }

                    // Trims the result to the written length, e.g. 20 bytes for SHA1 or 32 for
                    // SHA256.
                    digest = new byte[outLength];
                    Array.Copy(tempDigest, digest, digest.Length);
                }
                finally
                {
                    if (ctxAlgorithm != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_free(ctxAlgorithm);
                    }

                    if (ctxLib != IntPtr.Zero)
                    {
                        RsaNative.RSA_CR_CTX_free(ctxLib);
                    }
                }
            }
            else
            {
                try
                {
                    //create digest Instance based on the algorithm
                    GeneralDigest d = null;
                    // The managed branch accepts only the exact strings "SHA1" and "SHA256"; the
                    // switch is case-sensitive, so "sha1" or any other name throws.
                    switch (algorithm)
                    {
                        case "SHA1":
                            d = new Sha1Digest();
                            break;
                        case "SHA256":
                            d = new Sha256Digest();
                            break;
                        default:
                            throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                    }
                    //Populate digest with data
                    digest = new byte[d.GetDigestSize()];
                    // The data is hashed in one update; DoFinal below writes the digest into the
                    // pre-sized array and resets the digest object.
                    d.BlockUpdate(data, 0, (int)data.Length);

                    //Do a digest.  The result gets placed in 'digest[]'
                    d.DoFinal(digest, 0);
                }
                catch
                {
                    // Any exception, including a null data array or the unknown-name exception
                    // above, becomes the same CryptographicException.
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.GenerateDigestFailedException);
                }
            }

            //return the digest
            return digest;
        }
         

        /// <summary>
        /// Native CMS check in two stages: hashes the content and compares it with the digest
        /// stored in the signed attributes, then verifies the signer's signature over the encoded
        /// signed attributes with the certificate's public key. Returns normally only if both pass;
        /// every failure throws CryptographicException.
        /// </summary>
        private static void RSAVerifyCMS(SignerInformation signer, X509Certificate cert, byte[] content)
        {
            IntPtr ctxLib = IntPtr.Zero;
            IntPtr ctxDigest = IntPtr.Zero;
            IntPtr ctxAlgorithm = IntPtr.Zero;
            IntPtr ctxPublicKey = IntPtr.Zero;
            IntPtr ctxCertificate = IntPtr.Zero;
            IntPtr ctxCertToVerify = IntPtr.Zero;

            uint decryptedDataLength = 0;

            // The signature bytes as stored in the signer information.
            byte[] signature = signer.GetSignature();
            // The encoded signed attributes; in CMS this is what the signature is computed over,
            // not the content itself.
            byte[] signedAttributeBytes = signer.GetEncodedSignedAttributes();
            byte[] rawCert = cert.GetEncoded();
            // Stays empty if the attribute is missing or not an octet string, which makes the
            // length check below fail for any non-empty computed digest.
            byte[] signedDigestedResult = new byte[0];
            
            // Signed-attribute identifier whose value is read below and compared with the content
            // digest.
            DerObjectIdentifier rs = new DerObjectIdentifier("1.2.840.113549.1.9.4");

            // The attribute table indexer gives null when the attribute is absent, which the null
            // check below covers.
            Org.BouncyCastle.Asn1.Cms.Attribute digestAttribute = signer.SignedAttributes[rs];

            if ((digestAttribute != null) && (digestAttribute.AttrValues.Count > 0))
            {
                // Only the first value of the attribute is used.
                Org.BouncyCastle.Asn1.Asn1Object asn1Object = digestAttribute.AttrValues[0].ToAsn1Object();
                if (asn1Object is Asn1OctetString)
                {
                    signedDigestedResult = ((Asn1OctetString)asn1Object).GetOctets();
                }
            }

            try
            {
                // Unknown OIDs map to an empty string. Example: digest OID 2.16.840.1.101.3.4.2.1
                // gives "SHA256" and encryption OID 1.2.840.113549.1.1.1 gives "RSA", so
                // algorithmName is "SHA256_RSA".
                string digestAlgorithm = GetDigestAlgorithmFromOID(signer.DigestAlgOid);
                string encryptionAlgorithm = GetEncryptionAlgorithmFromOID(signer.EncryptionAlgOid);
                var algorithmName = digestAlgorithm + "_" + encryptionAlgorithm;
                int digestAlgorithmId = 0;
                int algorithmId = 0;
                
                // tempData is reused: first the null-terminated digest name, then the joined
                // signing name.
                byte[] tempData = new byte[digestAlgorithm.Length + 1];
                System.Text.Encoding.ASCII.GetBytes(digestAlgorithm, 0, digestAlgorithm.Length, tempData, 0);
                RsaNative.RSA_CR_ID_from_string(tempData, ref digestAlgorithmId);

                tempData = new byte[algorithmName.Length + 1];
                System.Text.Encoding.ASCII.GetBytes(algorithmName, 0, algorithmName.Length, tempData, 0);
                RsaNative.RSA_CR_ID_from_string(tempData, ref algorithmId);

                int retVal = 0;
                if ((retVal = RsaNative.RSA_CR_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, ref ctxLib)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("1 RsaNative.RSA_CR_CTX_new " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // The digest object uses the digest-only id; the signature object created later
                // uses the combined id.
                if ((retVal = RsaNative.RSA_CR_new(ctxLib, RsaNative.R_CR_ALG_TYPE.R_CR_TYPE_DIGEST, digestAlgorithmId, RsaNative.R_CR_ALG_SUB.R_CR_SUB_NONE, ref ctxDigest)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("2 RsaNative.RSA_CR_new " + retVal);
                        logger.LogMessage("2 Digest OID = " + signer.DigestAlgOid +  ", Algorithm = " + digestAlgorithm + ", RSA ID = " + digestAlgorithmId);
                        logger.LogMessage("2 Encryption OID = " + signer.EncryptionAlgOid + ", Algorithm = " + encryptionAlgorithm);
                        logger.LogMessage("2 Signing Algorithm = " + algorithmName + ", RSA ID = " + algorithmId);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                if ((retVal = RsaNative.RSA_CR_digest_init(ctxDigest)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("3 RsaNative.RSA_CR_digest_init " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // 4096-byte buffer; outLen goes in as capacity and returns the real digest length.
                byte[] digestValue = new byte[4096];

                uint outLen = 4096;

                // Hashes the full detached content in one call.
                if ((retVal = RsaNative.RSA_CR_digest(ctxDigest, content, (uint)content.Length, digestValue, ref outLen)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("4 RsaNative.RSA_CR_digest " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // The length check comes first so the loop below stays within both arrays.
                // Example: SHA256 gives outLen 32, so the stored digest must also be 32 bytes.
                if (signedDigestedResult.Length != outLen)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("5 signedDigestedResult.Length != out_len " + signedDigestedResult.Length + " " + outLen);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // Byte-by-byte comparison that stops at the first difference and logs its index
                // and both byte values.
                for (int i = 0; i < signedDigestedResult.Length; i++)
                {
                    if (signedDigestedResult[i] != digestValue[i])
                    {
                        if (isDebug)
                        {
                            FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                            logger.LogMessage("6 signedDigestedResult[i] != out_data[i] i=" + i +" "+signedDigestedResult[i] + " " + digestValue[i]);
                        }
                        throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                    }
                }

                // Certificate parsing starts only after the content digest has matched.
                if ((retVal = RsaNative.RSA_CERT_CTX_new(ctxLibrary, RsaNative.R_RES_FLAG.R_RES_FLAG_DEF, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, ref ctxCertificate)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("7 RsaNative.RSA_CERT_CTX_new " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // The certificate's DER encoding is parsed under the new certificate context;
                // decryptedDataLength receives an out value that is not read later.
                if ((retVal = RsaNative.RSA_CERT_from_binary(ctxCertificate, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, RsaNative.R_CERT_TYPE.R_CERT_TYPE_X509, (uint)rawCert.Length, rawCert, ref decryptedDataLength, ref ctxCertToVerify)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("8 RsaNative.RSA_CERT_from_binary " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                if ((retVal = RsaNative.RSA_CERT_public_key_to_R_PKEY(ctxCertToVerify, RsaNative.R_FLAG_SHARE.R_FLAG_SHARE_DATA, ref ctxPublicKey)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("9 RsaNative.RSA_CERT_public_key_to_R_PKEY " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // The signature object is created from the same crypto context as the digest
                // object, using the combined algorithm id.
                if ((retVal = RsaNative.RSA_CR_new(ctxLib, RsaNative.R_CR_ALG_TYPE.R_CR_TYPE_SIGNATURE, algorithmId, RsaNative.R_CR_ALG_SUB.R_CR_SUB_VERIFY, ref ctxAlgorithm)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("10 RsaNative.RSA_CR_new " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                if ((retVal = RsaNative.RSA_CR_verify_init(ctxAlgorithm, ctxPublicKey)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("11 RsaNative.RSA_CR_verify_init " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                int result = 0;
                // Verifies over the encoded signed attributes, so the content itself is covered
                // only through the digest compared above.
                if ((retVal = RsaNative.RSA_CR_verify(ctxAlgorithm, signedAttributeBytes, (uint)signedAttributeBytes.Length, signature, (uint)signature.Length, ref result)) != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("12 RsaNative.RSA_CR_verify " + retVal);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

                // As in VerifyDataSignature, result 0 is accepted and any other value fails.
                if (result != 0)
                {
                    if (isDebug)
                    {
                        FileLogger logger = new FileLogger("\\Storage Card\\PACS\\Logs");
                        logger.LogMessage("13 result " + result);
                    }
                    throw new System.Security.Cryptography.CryptographicException(Properties.Resource.DetachedSignatureVerificationFailedException);
                }

            }
            finally
            {
                // Frees six handles; the crypto context comes last because both the digest and the
                // signature objects were created from it.
                if (ctxAlgorithm != IntPtr.Zero)
                {
                    RsaNative.RSA_CR_free(ctxAlgorithm);
                }

                if (ctxPublicKey != IntPtr.Zero)
                {
                    RsaNative.RSA_PKEY_free(ctxPublicKey);
                }

                if (ctxCertToVerify != IntPtr.Zero)
                {
                    RsaNative.RSA_CERT_free(ctxCertToVerify);
                }

                if (ctxCertificate != IntPtr.Zero)
                {
                    RsaNative.RSA_CERT_CTX_free(ctxCertificate);
                }

                if (ctxDigest != IntPtr.Zero)
                {
                    RsaNative.RSA_CR_free(ctxDigest);
                }

                if (ctxLib != IntPtr.Zero)
                {
                    RsaNative.RSA_CR_CTX_free(ctxLib);
                }
            }
        }

        /// <summary>
        /// Returns an empty string for an OID not in the table; a null oid makes ContainsKey throw
        /// ArgumentNullException.
        /// </summary>
        static string GetDigestAlgorithmFromOID(string oid)
        {
            if (!DigestAlgorithms.ContainsKey(oid))
                return string.Empty;
            else
                return DigestAlgorithms[oid];
        }

        /// <summary>
        /// Same lookup against the key family table; an unknown OID gives an empty string, so the
        /// joined name starts or ends with "_".
        /// </summary>
        static string GetEncryptionAlgorithmFromOID(string oid)
        {
            if (!EncryptionAlgorithms.ContainsKey(oid))
                return string.Empty;
            else
                return EncryptionAlgorithms[oid];
        }
    }
}
