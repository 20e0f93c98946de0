/*
 * Wraps the native RSACrypto.dll certificate-path library for chain validation. The constructor
 * initializes the library for a certificate directory and shuts it down straight away. Each
 * ValidateCertificateChain call maps the context's ignore flags onto native verify bits and asks
 * the library for the chain, retrying once with a larger buffer if the first was too small. It
 * copies and frees each returned certificate blob and parses it with BouncyCastle. Finally it
 * shuts the library down and throws on a failed call or an empty chain.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using log4net;
using System.Text;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// Implementation of <see cref="IPkiEngine"/> that uses the native RSA RSAPKI engine.
    /// Wrapper around the RSAPKI library.
    /// </summary>
    internal class RsaPkiEngine: IPkiEngine
    {
        #region Protected Structures

        /// <summary>
        /// One certificate returned by the native call: its byte count and a pointer to its bytes,
        /// which this class frees with Marshal.FreeCoTaskMem after copying.
        /// </summary>
        protected struct BlobData
        {
            public Int32 length;
            public IntPtr data;
        };

        #endregion
        #region Private, Protected Variables

        private const UInt16 VERIFY_NOT_TOO_NEW = 4;
        private const UInt16 VERIFY_NOT_EXPIRED = 8;
        private const UInt16 VERIFY_EIT_LESS_THAN_OR_EQUAL_TO_BASIC_LENGTH = 128;
        /// <summary>
        /// VERIFY_ALL is the sum of the three checks above: 4 + 8 + 128 = 140.
        /// </summary>
        private const UInt16 VERIFY_ALL = 140;

        /// <summary>
        /// Directory of certificates passed to the native library on every call.
        /// </summary>
        private readonly String certificatesPath;

        #endregion
        #region DllImports

        [DllImport("RSACrypto.dll")]
        private static extern Int32 InitializePki(String certsDirectory, Byte[] errorMsg, Int32 errorMsgLength);

        [DllImport("RSACrypto.dll")]
        private static extern Int32 ShutdownPki();

        [DllImport("RSACrypto.dll")]
        private static extern Boolean ValidateCertChain(
            String certsDirectory,
            Byte[] cert, Int32 certLength,
            BlobData[] chain, ref Int32 chainLen,
            UInt16 verifyFlags,
            Byte[] errorMsg, Int32 errorMsgLength);

        #endregion
        #region Constructors and Destructors

        /// <summary>
        /// InitializePki is called and immediately followed by ShutdownPki; its return code and
        /// error buffer are not read.
        /// </summary>
        public RsaPkiEngine(String certificatesPath)
        {
            this.certificatesPath = certificatesPath;
            var errorMessage = new Byte[255];
            InitializePki(this.certificatesPath, errorMessage, errorMessage.Length);
            ShutdownPki();
        }

        #endregion

        #region IPkiEngine Members

        public void Dispose()
        {
            // Shuts the native library down; ValidateCertificateChain also calls ShutdownPki at
            // its end.
            ShutdownPki();
        }

        #endregion

        #region Private Static Properties

        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(RsaPkiEngine)); }
        }

        #endregion

        #region IPkiEngine Members

        public PkiEngineType Type
        {
            get { return PkiEngineType.Rsa; }
        }

        /// <summary>
        /// Validates the certificate chain supplied in the <see cref="ICertValidationContext"/>
        /// using the native RSA RSAPKI library.
        /// </summary>
        /// <param name="context">The certificate validation context. This context provides
        /// the necessary parameters for certificate chain building and validation.</param>
        /// <returns>If successful, returns an <see cref="ICertValidationResult"/>
        /// object that provides validation status information. Throws an exception otherwise.
        /// </returns>
        public ICertValidationResult ValidateCertificateChain(ICertValidationContext context)
        {
            var cert = context.CertificateBytes;

            // Starts from every check and clears bits for the ignore flags. XOR clears here only
            // because VERIFY_ALL has each of these bits set. With both flags, 140 ^ 8 ^ 4 = 128,
            // and then 128 ^ 128 = 0.
            UInt16 verifyFlags = VERIFY_ALL;
            if((context.Flags & PKIFlags.IgnoreNotTimeValid) != 0)
            {
                verifyFlags ^= VERIFY_NOT_EXPIRED;
                verifyFlags ^= VERIFY_NOT_TOO_NEW;
            }
            if((context.Flags & PKIFlags.IgnoreInvalidBasicConstraints) != 0)
            {
                verifyFlags ^= VERIFY_EIT_LESS_THAN_OR_EQUAL_TO_BASIC_LENGTH;
            }

            // Room for one chain element is supplied first, and the call is repeated with room
            // for the reported count if the chain is longer. chainLen carries the capacity in and
            // the returned count out, and the copy loop is clamped to the smaller of the two.
            var chain = new BlobData[1];
            var chainLen = chain.Length;
            var errorMessage = new Byte[255];

            bool result = ValidateCertChain(certificatesPath, cert, cert.Length, chain, ref chainLen, verifyFlags, errorMessage, errorMessage.Length);
            if (result && chainLen > chain.Length)
            {
                // The blobs filled by the first call are freed before the array is replaced, since
                // nothing else holds their pointers.
                for (Int32 i = 0; i < chain.Length; i++) Marshal.FreeCoTaskMem(chain[i].data);
                chain = new BlobData[chainLen];
                result = ValidateCertChain(certificatesPath, cert, cert.Length, chain, ref chainLen, verifyFlags, errorMessage, errorMessage.Length);
            }

            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("ValidateCertChain:");
                Logger.Debug(" - certsDirectory ...... : " + certificatesPath);
                Logger.Debug(" - cert ................ : " + Util.ToHexString(cert));
                Logger.Debug(" - certLength .......... : " + cert.Length);
                Logger.Debug(" - chain ............... : " + chain);
                Logger.Debug(" - chainLen ............ : " + chainLen);
                Logger.Debug(" - verifyFlags ......... : " + verifyFlags);
                Logger.Debug(" - errorMsg ............ : " + Util.ToHexString(errorMessage));
                Logger.Debug(" - errorMsgLength ...... : " + errorMessage.Length);
                Logger.Debug(" - retcode ............. : " + result.ToString());
            }

            // All 255 bytes are decoded, so any trailing zero bytes after the native message are
            // included in the string.
            var errorString = Encoding.ASCII.GetString(errorMessage, 0, errorMessage.Length);
            if(Logger.IsDebugEnabled) Logger.Debug("Error message: " + errorString);
            var retval = new SimpleCertValidationResult();
            retval.Certificate = context.Certificate;
            // A new parser is created on each call; unlike CapiPkiEngine, none is kept on the
            // instance.
            var bcCertificateParser = new Org.BouncyCastle.X509.X509CertificateParser();
            if (result && chainLen > 0)
            {
                if(Logger.IsDebugEnabled) Logger.Debug("Cert chain (raw):");
                // Copies up to the smaller of the array length and the reported count. Each blob
                // is copied out before its native memory is freed, then parsed and added in the
                // order the library returned.
                for (Int32 i = 0; i < Math.Min(chain.Length, chainLen); i++)
                {
                    Byte[] certBytes = new Byte[chain[i].length];
                    Marshal.Copy(chain[i].data, certBytes, 0, certBytes.Length);
                    Marshal.FreeCoTaskMem(chain[i].data);
                    retval.CertificateChain.Add(bcCertificateParser.ReadCertificate(certBytes));
                    if(Logger.IsDebugEnabled) Logger.DebugFormat(" - Element {0}: {1}", i, Util.ToHexString(certBytes));
                }
            }
            // The library is shut down before either exception below, so a failed validation also
            // ends the native session.
            ShutdownPki();
            if (!result)
            {
                throw new Exception(errorString);
            }
            // A call reported as successful that produced no certificates is still treated as a
            // failure.
            if (retval.CertificateChain.Count == 0)
            {
                throw new Exception("Could not build certificate chain.");
            }
            return retval;
        }

        #endregion
    }
}
