/*
 * Verifies detached CMS signatures and certificate signatures, first through native CryptoAPI
 * calls wrapped by Crypt32 and then, if anything in that path throws, a second time with
 * BouncyCastle. The three VerifyDetachedSignature overloads differ only in where the signer
 * certificate comes from: embedded in the signature, embedded or supplied by a callback, or given
 * as raw certificate bytes. Every method reports success by returning normally and failure by
 * throwing, so callers must treat any exception as a failed check. Native certificate contexts are
 * created and freed within a single call, and nothing is kept between calls.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
namespace TorriBex.Cryptography {

/// <summary>
/// Holds only static methods and no fields.
/// </summary>
public class PKCSUtility
{
    /// <summary>
    /// Verify that a detached CMS signature exists and contains the expected information.
    /// </summary>
    /// <param name="content">The content whose signature to verify.</param>
    /// <param name="signature">The signature to verify.</param>
    /// <exception cref="CryptographicException">The signed data failed to verify.</exception>
    public static void VerifyDetachedSignature(byte[] content, byte[] signature)
    {
        // The catch below takes every exception from this block, including the
        // CryptographicException thrown for a false native result. A native rejection and an
        // unusable native call therefore both lead to a second check with BouncyCastle, and the
        // method fails only if that check fails too.
        try
        {
            Crypt32.CRYPT_VERIFY_MESSAGE_PARA para = new Crypt32.CRYPT_VERIFY_MESSAGE_PARA();

            // cbSize must hold the marshalled size of the structure, because the native API reads
            // it to recognise the structure.
            para.cbSize = Marshal.SizeOf(typeof(Crypt32.CRYPT_VERIFY_MESSAGE_PARA));
            // The signature and its certificates are ASN.1-encoded, so both encoding flags are
            // combined.
            para.dwMsgAndCertEncodingType = Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding;
            para.hCryptProv = IntPtr.Zero;
            // With no provider handle and no callback pointer, the native code uses its defaults
            // and takes the signer certificate from the certificates inside the signature.
            para.pfnGetSignerCertificate = IntPtr.Zero;
            para.pvGetArg = IntPtr.Zero;

            // The detached content is passed as a one-element array of blobs with a parallel array
            // of lengths; the whole content array is that single blob.
            int numSignatures = 1;
            byte[][] pbSignedBlob = new byte[numSignatures][];
            uint[] cbSignedBlob = new uint[numSignatures];
            pbSignedBlob[0] = content;
            cbSignedBlob[0] = (uint)content.Length;

            IntPtr ppCertContext = IntPtr.Zero;

            // Signer index 0 selects the only signer. The callback argument is null, so the signer
            // certificate can only come from the signature.
            if (!Crypt32.CryptVerifyDetachedMessageSignature(
                ref para,
                0, /* only one signature, so no need to identify! */
                signature, (uint)signature.Length,
                1, pbSignedBlob, cbSignedBlob, ref ppCertContext, 
                (Func<byte[]>)null /* Always pickup signer cert from signature */
                ))
            {
                // Thrown inside the try, so it is caught below and the check is repeated with
                // BouncyCastle instead of reaching the caller.
                throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
            }
        }
        catch
        {
            #region BouncyCastle fallback

            Org.BouncyCastle.Cms.CmsProcessableByteArray content_ = new Org.BouncyCastle.Cms.CmsProcessableByteArray(content);
            Org.BouncyCastle.Cms.CmsSignedData sd = new Org.BouncyCastle.Cms.CmsSignedData(content_, signature);

            // Only the first signer is checked. A signature with no signers makes this index throw
            // ArgumentOutOfRangeException, which reaches the caller.
            System.Collections.ArrayList signerInfos = new System.Collections.ArrayList(sd.GetSignerInfos().GetSigners());
            Org.BouncyCastle.Cms.SignerInformation signInfo = (Org.BouncyCastle.Cms.SignerInformation)signerInfos[0];

            //load certificate from signature
            Org.BouncyCastle.X509.Store.IX509Store x509s = sd.GetCertificates("Collection");

            // Keeps only the embedded certificates that match the signer identifier.
            System.Collections.ArrayList certificates = new System.Collections.ArrayList(
                x509s.GetMatches(signInfo.SignerID));

            if (certificates.Count <= 0)
            {
                // Without a matching embedded certificate there is nothing to verify against. This
                // is reported as an ArgumentNullException naming the missing certificate, not as a
                // CryptographicException.
                throw new ArgumentNullException("signature.DocumentSignerCertificate");
            }

            Org.BouncyCastle.X509.X509Certificate cert = (Org.BouncyCastle.X509.X509Certificate)certificates[0];

            // Verify checks the signature against the content wrapped above, using the
            // certificate's public key. A false result becomes the same exception the native path
            // uses.
            if (!signInfo.Verify(cert))
            {
                throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
            }

            #endregion
        }
    }

    /// <summary>
    /// Verify whether the specified CMS detached signature exists and contains expected information.
    /// </summary>
    /// <param name="content">The content whose signature to verify.</param>
    /// <param name="signature">The signature to verify.</param>
    /// <param name="getSignerCertCallback">Callback method that supplies the raw signer certificate.
    /// Not used unless signer cert is not in the signature.</param>
    /// <exception cref="CryptographicException">The signed data failed to verify.</exception>
    public static void VerifyDetachedSignature(byte[] content, byte[] signature, Func<byte[]> getSignerCertCallback)
    {
        // Same flow as the overload without a callback, except that the callback is handed to the
        // native wrapper and, in the fallback, is used only when no embedded certificate matches.
        try
        {
            Crypt32.CRYPT_VERIFY_MESSAGE_PARA para = new Crypt32.CRYPT_VERIFY_MESSAGE_PARA();

            para.cbSize = Marshal.SizeOf(typeof(Crypt32.CRYPT_VERIFY_MESSAGE_PARA));
            para.dwMsgAndCertEncodingType = Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding;
            para.hCryptProv = IntPtr.Zero;
            para.pfnGetSignerCertificate = IntPtr.Zero;
            para.pvGetArg = IntPtr.Zero;

            int numSignatures = 1;
            byte[][] pbSignedBlob = new byte[numSignatures][];
            uint[] cbSignedBlob = new uint[numSignatures];
            pbSignedBlob[0] = content;
            cbSignedBlob[0] = (uint)content.Length;

            IntPtr ppCertContext = IntPtr.Zero;

            // Unlike the first overload, the caller's callback reaches the native wrapper here,
            // and it may be null.
            if (!Crypt32.CryptVerifyDetachedMessageSignature(
                ref para,
                0, /* only one signature, so no need to identify! */
                signature, (uint)signature.Length,
                1, pbSignedBlob, cbSignedBlob, ref ppCertContext, getSignerCertCallback))
            {
                throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
            }
        }
        catch
        {
            #region BouncyCastle fallback

            Org.BouncyCastle.Cms.CmsProcessableByteArray content_ = new Org.BouncyCastle.Cms.CmsProcessableByteArray(content);
            Org.BouncyCastle.Cms.CmsSignedData sd = new Org.BouncyCastle.Cms.CmsSignedData(content_, signature);

            System.Collections.ArrayList signerInfos = new System.Collections.ArrayList(sd.GetSignerInfos().GetSigners());
            Org.BouncyCastle.Cms.SignerInformation signInfo = (Org.BouncyCastle.Cms.SignerInformation)signerInfos[0];

            Org.BouncyCastle.X509.X509Certificate cert = null;

            //load certificate from signature
            Org.BouncyCastle.X509.Store.IX509Store x509s = sd.GetCertificates("Collection");

            System.Collections.ArrayList certificates = new System.Collections.ArrayList(
                x509s.GetMatches(signInfo.SignerID));

            // A matching embedded certificate is preferred, so the callback is not called on the
            // managed side in that case.
            if (certificates != null && certificates.Count > 0)
            {
                cert = (Org.BouncyCastle.X509.X509Certificate)certificates[0];
            }
            else
            {
                // With no embedded certificate and no callback there is no source left, so the
                // same ArgumentNullException as the first overload is thrown.
                if (getSignerCertCallback != null)
                {
                    // In the fallback, this is the only place the callback is called, and only
                    // after no embedded certificate matched.
                    byte[] rawCert = getSignerCertCallback();

                    Org.BouncyCastle.X509.X509CertificateParser certParser = new Org.BouncyCastle.X509.X509CertificateParser();
                    cert = certParser.ReadCertificate(rawCert);
                }
                else
                {
                    throw new ArgumentNullException("signature.DocumentSignerCertificate");
                }
            }

            // Verifies with whichever certificate was chosen above, embedded or supplied.
            if (!signInfo.Verify(cert))
            {
                throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
            }

            #endregion
        }
    }

    /// <summary>
    /// Verify that a detached CMS signature exists and contains the expected information.
    /// </summary>
    /// <param name="content">The content whose signature to verify.</param>
    /// <param name="signature">The signature to verify.</param>
    /// <param name="rawCert">DER-encoded X509.v3 certificate bytes.</param>
    /// <exception cref="CryptographicException">The signed data failed to verify.</exception>
    public static void VerifyDetachedSignature(byte[] content, byte[] signature, byte[] rawCert)
    {
        // The caller supplies the signer certificate, so both paths use it instead of any
        // certificate embedded in the signature.
        try
        {
            Crypt32.CRYPT_VERIFY_MESSAGE_PARA para = new Crypt32.CRYPT_VERIFY_MESSAGE_PARA();

            para.cbSize = Marshal.SizeOf(typeof(Crypt32.CRYPT_VERIFY_MESSAGE_PARA));
            para.dwMsgAndCertEncodingType = Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding;
            para.hCryptProv = IntPtr.Zero;
            para.pfnGetSignerCertificate = IntPtr.Zero;
            para.pvGetArg = IntPtr.Zero;

            int numSignatures = 1;
            byte[][] pbSignedBlob = new byte[numSignatures][];
            uint[] cbSignedBlob = new uint[numSignatures];
            pbSignedBlob[0] = content;
            cbSignedBlob[0] = (uint)content.Length;

            // Builds a native context from the caller's certificate bytes. If creation fails, the
            // zero handle is still passed on and is not freed.
            IntPtr certContext = Crypt32.CertCreateCertificateContext(
                (int)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
                rawCert,
                rawCert.Length);

            // The inner try/finally releases the context even when verification throws, before the
            // outer catch starts the fallback.
            try
            {
                // This wrapper overload takes the certificate context in place of a callback.
                if (!Crypt32.CryptVerifyDetachedMessageSignature(
                    ref para,
                    0, /* only one signature, so no need to identify! */
                    signature, (uint)signature.Length,
                    1, pbSignedBlob, cbSignedBlob, certContext))
                {
                    throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
                }
            }
            finally
            {
                if (certContext != IntPtr.Zero)
                {
                    Crypt32.CertFreeCertificateContext(certContext);
                }
            }
        }
        catch
        {
            #region BouncyCastle fallback

            Org.BouncyCastle.Cms.CmsProcessableByteArray content_ = new Org.BouncyCastle.Cms.CmsProcessableByteArray(content);
            Org.BouncyCastle.Cms.CmsSignedData sd = new Org.BouncyCastle.Cms.CmsSignedData(content_, signature);

            System.Collections.ArrayList signerInfos = new System.Collections.ArrayList(sd.GetSignerInfos().GetSigners());
            Org.BouncyCastle.Cms.SignerInformation signInfo = (Org.BouncyCastle.Cms.SignerInformation)signerInfos[0];

            // Like the native path, the fallback parses rawCert directly and never searches the
            // signature's own certificates.
            Org.BouncyCastle.X509.X509CertificateParser certParser = new Org.BouncyCastle.X509.X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate cert = certParser.ReadCertificate(rawCert);

            if (!signInfo.Verify(cert))
            {
                throw new CryptographicException(TorriBex.Properties.Resource.DetachedSignatureVerificationFailedException);
            }

            #endregion
        }
    }

    /// <summary>
    /// Checks only that rawCertToVerify was signed with the public key in rawIssuerCert. It returns
    /// normally on success and throws otherwise.
    /// </summary>
    public static void VerifyCertificateSignature(byte[] rawCertToVerify, byte[] rawIssuerCert)
    {
        // Declared outside the try so the finally, which also runs after the fallback, can release
        // the issuer context.
        IntPtr issuerCertContext = IntPtr.Zero;
        bool result = false;
        try
        {
            // have to extract the encoded TBS cert
            byte[] encTbsCertToVerify = null;

            // determine size of ASN.1-encoded cert rawCertToVerify
            uint encSize = 0;
            // Uses the two-call pattern: a call with a null buffer reports the needed size in
            // encSize, and a second call fills a buffer of that size. A false result from either
            // call throws, which leads to the BouncyCastle fallback.
            if (Crypt32.CryptDecodeObjectEx(
                (uint)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
                new IntPtr(Crypt32.CertificateDecodeType.X509Cert),
                rawCertToVerify,
                (uint)rawCertToVerify.Length,
                0x0,
                IntPtr.Zero,
                null,
                ref encSize))
            {
                encTbsCertToVerify = new byte[encSize];

                if (!Crypt32.CryptDecodeObjectEx(
                    (uint)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
                    new IntPtr(Crypt32.CertificateDecodeType.X509Cert),
                    rawCertToVerify,
                    (uint)rawCertToVerify.Length,
                    0x0,
                    IntPtr.Zero,
                    encTbsCertToVerify,
                    ref encSize))
                {
                    throw new CryptographicException("CryptDecodeObject");
                }
            }
            else
            {
                throw new CryptographicException("CryptDecodeObject");
            }

            byte[] rawEncTbsCertToVerify = null;
            uint rawLen = 0;
            // The decoded structure is encoded again with the same type to produce the byte blob
            // that CryptVerifyCertificateSignature takes. The size is again queried first and the
            // buffer filled second.
            if (Crypt32.CryptEncodeObjectEx(
              (uint)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
              new IntPtr(Crypt32.CertificateDecodeType.X509Cert),
              encTbsCertToVerify,
              0x00000000,
              IntPtr.Zero,
              null,
              ref rawLen))
            {
                rawEncTbsCertToVerify = new byte[rawLen];
                if (!Crypt32.CryptEncodeObjectEx(
                  (uint)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
                  new IntPtr(Crypt32.CertificateDecodeType.X509Cert),
                  encTbsCertToVerify,
                  0x00000000,
                  IntPtr.Zero,
                  rawEncTbsCertToVerify,
                  ref rawLen))
                {
                    throw new CryptographicException("CryptEncodeObjectEx");
                }
            }
            else
            {
                throw new CryptographicException("CryptEncodeObjectEx");
            }

            // The issuer certificate is turned into a context only to reach its public key. A zero
            // handle means the bytes could not be read as a certificate, and that case is thrown
            // below.
            issuerCertContext = Crypt32.CertCreateCertificateContext(
                (int)(Crypt32.MessageEncodingType.X509AsnEncoding | Crypt32.MessageEncodingType.PKCSAsnEncoding),
                rawIssuerCert,
                rawIssuerCert.Length);
            Crypt32.CERT_CONTEXT cCtx = new Crypt32.CERT_CONTEXT();
            Crypt32.CERT_INFO cInfo = new Crypt32.CERT_INFO();
            if (issuerCertContext != IntPtr.Zero)
            {
                // Copies the context, and then the certificate info it points to, into managed
                // structures so that SubjectPublicKeyInfo can be passed by reference.
                cCtx = (Crypt32.CERT_CONTEXT)Marshal.PtrToStructure(issuerCertContext, typeof(Crypt32.CERT_CONTEXT));
                cInfo = (Crypt32.CERT_INFO)Marshal.PtrToStructure(cCtx.pCertInfo, typeof(Crypt32.CERT_INFO));
            }
            else
            {
                throw new CryptographicException("CertCreateCertificateContext: Unable to get rawIssuerCert CERT_CONTEXT.");
            }


            // A zero provider handle leaves the choice of provider to the API. The re-encoded
            // blob's signature is checked against the issuer's public key.
            result = Crypt32.CryptVerifyCertificateSignature(
                IntPtr.Zero,
                (uint)Crypt32.MessageEncodingType.X509AsnEncoding,
                rawEncTbsCertToVerify,
                (uint)rawEncTbsCertToVerify.Length,
                ref cInfo.SubjectPublicKeyInfo
                );

            if (!result)
            {
                throw new CryptographicException("CryptVerifyCertificateSignature");
            }
        }
        catch
        {
            #region BouncyCastle fallback

            // The fallback reads both certificates with BouncyCastle. Verify returns nothing and
            // signals a wrong key or bad signature only by throwing, and that exception reaches
            // the caller.
            Org.BouncyCastle.X509.X509CertificateParser certParser = new Org.BouncyCastle.X509.X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate certToVerify = certParser.ReadCertificate(rawCertToVerify);
            Org.BouncyCastle.X509.X509Certificate issuerCert = certParser.ReadCertificate(rawIssuerCert);

            certToVerify.Verify(issuerCert.GetPublicKey());

            #endregion
        }
        finally
        {
            // Runs after success, after the fallback and after failure, and releases the issuer
            // context whenever one was created.
            if (issuerCertContext != IntPtr.Zero)
            {
                Crypt32.CertFreeCertificateContext(issuerCertContext);
            }
        }
    }
}}
