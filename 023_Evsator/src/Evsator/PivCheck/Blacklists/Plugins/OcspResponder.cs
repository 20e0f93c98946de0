/*
 * Checks one certificate's revocation status against an OCSP endpoint over HTTP.
 * ValidateCertificate builds a request with ObtainOcspReq, posts its DER bytes to the configured
 * URI and parses the reply. It then optionally checks the issuer signature
 * (VerifyIssuerSignedResponse) and the nonce (CheckResponseNonce). ProcessOcspResponse then
 * validates embedded responder certificates and maps the matching single response to an
 * OcspReturnCodes value. The URI and timeout are fixed per instance, while nextUpdate is passed by
 * reference so a caller can keep the earliest next-update time across calls. Any failure along the
 * way is logged and reported as Error rather than thrown.
 */
#region

using System;
using System.Collections;
using System.IO;
using System.Net;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins.Engine;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using log4net;
using DateTime = System.DateTime;

#endregion Directive List

namespace Evsator.PivCheck.Blacklists.Plugins
{
    public class OcspResponder
    {
        #region Private Declarations

        private readonly Uri _Uri;
        /// <summary>
        /// Timeout in seconds; it is multiplied by 1000 when applied to the HTTP request.
        /// </summary>
        private readonly int _Timeout;
        private const string HttpReqAcceptHeader = "application/ocsp-response";
        private const string HttpReqContentTypeHeader = "application/ocsp-request";
        private const string HttpReqMethodHeader = "POST";
        private const string HttpReqUserAgentHeader = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)";

        private static readonly ILog _Logger = LogManager.GetLogger(typeof (OcspResponder));

        private static ILog Logger
        {
            get { return _Logger; }
        }

        #endregion Private Declarations

        #region Static Methods

        /// <summary>
        /// Builds a request for endCertificate's serial number under issuerCertificate; the first
        /// CertificateID argument names the hash algorithm by OID.
        /// </summary>
        private static OcspReq ObtainOcspReq(X509Certificate issuerCertificate, X509Certificate endCertificate, bool generateNonce)
        {
            var certificateId = new CertificateID("1.3.14.3.2.26", issuerCertificate, endCertificate.SerialNumber);
            var requestGenerator = new OcspReqGenerator();
            requestGenerator.AddRequest(certificateId);
            IList oids = new ArrayList();
            IList values = new ArrayList();
            // If the issuer carries an authority information access extension, its raw value is
            // forwarded as a non-critical service-locator request extension.
            var authorityInformationAccess = issuerCertificate.GetExtensionValue(X509Extensions.AuthorityInfoAccess);
            if (authorityInformationAccess != null)
            {
                oids.Add(OcspObjectIdentifiers.PkixOcspServiceLocator);
                values.Add(new X509Extension(false, authorityInformationAccess));
            }

            if (generateNonce)
            {
                // Sixteen bytes from SecureRandom, wrapped as a DER octet string, form the nonce
                // that CheckResponseNonce later compares against the reply.
                var nonceBytes = new byte[16];
                new SecureRandom().NextBytes(nonceBytes);
                var nonce = new DerOctetString(nonceBytes);
                oids.Add(OcspObjectIdentifiers.PkixOcspNonce);
                values.Add(new X509Extension(false, nonce));
            }
            // Extensions are set even when both lists are empty, that is, when there is no AIA and
            // no nonce.
            requestGenerator.SetRequestExtensions(new X509Extensions(oids, values));
            return requestGenerator.Generate();
        }

        #endregion Static Methods

        #region Instance Methods

        public OcspResponder(string uriString, int timeout)
        {
            // new Uri throws on a malformed string, so a bad address fails when the object is
            // constructed, not when a certificate is validated.
            _Uri = new Uri(uriString);
            _Timeout = timeout;
        }

        /// <summary>
        /// Returns Good or Revoked only when a successful basic response holds a single response
        /// whose serial equals serialNumber; otherwise returns Unknown. Exceptions thrown here
        /// surface in ValidateCertificate as Error.
        /// </summary>
        private static OcspReturnCodes ProcessOcspResponse(BigInteger serialNumber, bool validateSignature, PKIFlags flags, OcspResp ocspResponse, ref DateTime nextUpdate)
        {
            var result = OcspReturnCodes.Unknown;
            var basicResponse = (BasicOcspResp) ocspResponse.GetResponseObject();
            if (Logger.IsDebugEnabled)
            {
                Logger.Debug("OCSP Response:");
                Logger.DebugFormat(" - Status ............ : {0}", (OcspResponseStatuses) ocspResponse.Status);

                if (basicResponse == null)
                {
                    Logger.Debug(" - Basic OCSP Response ... : null");
                }
            }
            if ((basicResponse != null) & validateSignature)
            {
                Logger.DebugFormat("Validating OCSP signature.");
                var signatureVerified = false;
                // Each embedded certificate whose key verifies the response is itself
                // chain-validated with the caller's flags; certificates whose key does not verify
                // it are skipped.
                foreach (X509Certificate responderCertificate in basicResponse.GetCerts())
                {
                    if (!basicResponse.Verify(responderCertificate.GetPublicKey()))
                    {
                        continue;
                    }
                    signatureVerified = true;
                    var noCheck = responderCertificate.GetExtensionValue(OcspObjectIdentifiers.PkixOcspNocheck);
                    try
                    {
                        ICertValidationContext context = new SimpleCertValidationContext();
                        context.Certificate = responderCertificate;
                        context.Flags = flags;
                        if (noCheck != null)
                        {
                            // A responder certificate carrying the no-check extension is validated
                            // with IgnoreEndRevocationUnknown added to the caller's flags.
                            context.Flags |= PKIFlags.IgnoreEndRevocationUnknown;
                        }
                        PkiEngineFactory.PkiEngine.ValidateCertificateChain(context);
                        Logger.Debug("Signature certificate validation: passed");
                    }
                    catch (Exception err)
                    {
                        // A chain failure is tolerated only when the certificate has no-check and
                        // the error message contains REVOKED in any letter case; every other
                        // failure aborts with BlacklistVerificationException.
                        if ((noCheck == null) || (err.Message.ToUpper().IndexOf("REVOKED") < 0))
                        {
                            Logger.Debug("Signature certificate validation failed.");
                            throw new BlacklistVerificationException("OCSP response signature could not be validated: " + err.Message);
                        }
                    }
                }
                // Throws when certificates were embedded but none verified the signature. With no
                // embedded certificates this passes, and only the issuer-key check in
                // VerifyIssuerSignedResponse applies.
                if (!signatureVerified && (basicResponse.GetCerts().Length > 0))
                {
                    throw new BlacklistVerificationException("Signature data failed verification");
                }
                Logger.Info("OCSP response signature verified.");
            }
            if ((basicResponse != null) && (ocspResponse.Status == OcspRespStatus.Successful))
            {
                foreach (SingleResp singleResponse in basicResponse.Responses)
                {
                    if (singleResponse.GetCertID().SerialNumber.Equals(serialNumber))
                    {
                        var status = singleResponse.GetCertStatus();
                        if (singleResponse.NextUpdate != null)
                        {
                            DateTime nextUpdateTime = singleResponse.NextUpdate.Value;
                            // A default DateTime means no value yet, so the earliest time wins.
                            // For example, a default input with 10:00 becomes 10:00; a later 09:00
                            // lowers it, while 11:00 leaves it unchanged.
                            if ((nextUpdateTime < nextUpdate) || (nextUpdate == new DateTime()))
                            {
                                nextUpdate = nextUpdateTime;
                            }
                        }

                        if (status == (CertificateStatus.Good))
                        {
                            result = OcspReturnCodes.Good;
                        }
                        else if (status is RevokedStatus)
                        {
                            result = OcspReturnCodes.Revoked;
                        }
                    }
                    // Stops at the first single response yielding Good or Revoked; a matching
                    // entry with another status keeps the scan going.
                    if (result != OcspReturnCodes.Unknown)
                    {
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Handles responses with no embedded certificates, whose signature must then verify under
        /// the issuer's public key. When certificates are embedded, the check is left to
        /// ProcessOcspResponse.
        /// </summary>
        private static void VerifyIssuerSignedResponse(X509Certificate issuerCertificate, OcspResp ocspResponse)
        {
            var basicResponse = ocspResponse.GetResponseObject() as BasicOcspResp;
            if (basicResponse == null)
            {
                return;
            }
            var certs = basicResponse.GetCerts();
            if (((certs == null) || (certs.Length == 0)) && !basicResponse.Verify(issuerCertificate.GetPublicKey()))
            {
                throw new BlacklistVerificationException("Signature data failed verification");
            }
        }

        private static void CheckResponseNonce(OcspReq request, OcspResp ocspResponse)
        {
            var basicResponse = ocspResponse.GetResponseObject() as BasicOcspResp;
            if (basicResponse == null)
            {
                return;
            }
            var requestNonce = request.GetExtensionValue(OcspObjectIdentifiers.PkixOcspNonce);
            var responseNonce = basicResponse.GetExtensionValue(OcspObjectIdentifiers.PkixOcspNonce);
            // Throws only when both sides carry a nonce and the two differ; a reply without a
            // nonce passes.
            if ((requestNonce != null) && (responseNonce != null) && !requestNonce.Equals(responseNonce))
            {
                throw new BlacklistVerificationException("OCSP response nonce does not match the request");
            }
        }

        /// <summary>
        /// Returns Unknown without any network call when either certificate is null. Otherwise it
        /// returns ProcessOcspResponse's result, or Error if building, sending, parsing or
        /// verifying throws.
        /// </summary>
        public OcspReturnCodes ValidateCertificate(X509Certificate issuerCertificate, X509Certificate endCertificate, bool validateSignature, bool generateNonce, PKIFlags flags, ref DateTime nextUpdate)
        {
            var result = OcspReturnCodes.Unknown;
            if ((issuerCertificate != null) && (endCertificate != null))
            {
                try
                {
                    var request = ObtainOcspReq(issuerCertificate, endCertificate, generateNonce);
                    var reqData = request.GetEncoded();
                    Logger.DebugFormat("OCSP request bytes: {0}", Util.ToHexString(reqData));
                    Logger.DebugFormat("OCSP URI: {0}", _Uri);
                    var httpRequest = (HttpWebRequest) WebRequest.Create(_Uri);
                    httpRequest.Accept = HttpReqAcceptHeader;
                    httpRequest.ContentLength = (reqData.Length);
                    httpRequest.ContentType = HttpReqContentTypeHeader;
                    httpRequest.KeepAlive = true;
                    httpRequest.Method = HttpReqMethodHeader;
                    // Converts seconds to milliseconds for both the request and stream timeouts; a
                    // timeout of 5 gives 5000 ms.
                    httpRequest.ReadWriteTimeout = (_Timeout * 1000);
                    httpRequest.Timeout = (_Timeout * 1000);
                    httpRequest.Referer = _Uri.ToString();
                    httpRequest.UserAgent = HttpReqUserAgentHeader;
                    using (var reqStream = httpRequest.GetRequestStream())
                    {
                        reqStream.Write(reqData, 0, reqData.Length);
                    }
                    using (var response = httpRequest.GetResponse())
                    {
                        var reader = new MemoryStream();
                        using (var inputStream = response.GetResponseStream())
                        {
                            if (inputStream == null)
                            {
                                throw new Exception("Could not get response stream");
                            }
                            var buf = new byte[4096];
                            int amount;
                            // Reads the body in 4096-byte chunks until Read returns 0, so the
                            // whole response is buffered before OcspResp parses it.
                            while ((amount = inputStream.Read(buf, 0, buf.Length)) > 0)
                            {
                                reader.Write(buf, 0, amount);
                            }
                        }
                        var bytes = reader.ToArray();
                        Logger.DebugFormat("OCSP response bytes: {0}", Util.ToHexString(bytes));
                        var ocspResponse = new OcspResp(bytes);
                        if (validateSignature)
                        {
                            // The issuer-key check runs before nonce and status processing, so an
                            // unverified reply is rejected before its statuses are read.
                            VerifyIssuerSignedResponse(issuerCertificate, ocspResponse);
                        }
                        if (generateNonce)
                        {
                            CheckResponseNonce(request, ocspResponse);
                        }
                        result = ProcessOcspResponse(endCertificate.SerialNumber, validateSignature, flags, ocspResponse, ref nextUpdate);
                    }
                }
                catch (Exception err)
                {
                    Logger.Error("An error occurred communicating with OCSP: " + _Uri);
                    Logger.Error(err.Message, err);
                    // Every exception is logged and then dropped; callers tell a transport failure
                    // from a verification failure only through the log, since both return Error.
                    result = OcspReturnCodes.Error;
                }
            }
            return result;
        }

        #endregion Instance Methods
    }
}
