/*
 * Checks one certificate's validity with an SCVP server. PerformScvpCheck builds a CVRequest from
 * ScvpConfig in BuildRequest and wraps it in a CMS ContentInfo. SignRequest optionally signs it,
 * SendRequest posts the bytes over HTTP, and ParseResponse decodes and optionally verifies the
 * reply. Failures in sending or parsing, and a nonce mismatch, become
 * ScvpResult.CommunicationError rather than exceptions. The config and PKIFlags given to the
 * constructor are the only state shared across calls, and PKIFlags is used only when the signer
 * certificates of a signed response are validated through the PKI engine.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins.Engine;
using Evsator.PivCheck.Blacklists.Plugins.scvp;
using log4net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using System.Collections;

//SCVP plugin is an alternative(to OCSP and paths) allows the relying party (RP) to push path development, certificate status checking, and even full PKI to a 3rd trusted party (Server), the server builds the path, check each cert in the path and return the status, the cert can be good, revoked, or unknown.

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Holds one configuration per instance, so every check made through it uses the same server,
    /// policy, signing and TLS settings.
    /// </summary>
    public class Scvp
    {
        private readonly ScvpConfig _scvpConfig;
        /// <summary>
        /// Passed only into the validation context used for the signer certificates of signed
        /// responses; requests never use it.
        /// </summary>
        private readonly PKIFlags _pkiFlags;

        #region Logging

        private static readonly ILog log = LogManager.GetLogger(typeof (Scvp));

        #endregion Logging

        public Scvp(ScvpConfig config, PKIFlags pkiFlags)
        {
            _scvpConfig = config;
            _pkiFlags = pkiFlags;
        }

        /// <summary>
        /// Returns a populated ScvpResult, or one where only CommunicationError is set when
        /// sending, parsing or nonce matching fails. Exceptions from BuildRequest or SignRequest,
        /// such as a bad OID string in the config, are not caught here and reach the caller.
        /// </summary>
        public ScvpResult PerformScvpCheck(Org.BouncyCastle.X509.X509Certificate cert)
        {
            // Construct CVRequest
            CVRequest cvr = BuildRequest(cert);
            // Wrapping the CVRequest in a ContentInfo lets SignRequest either DER-encode it as it
            // is or sign its encoded content under this content type.
            ContentInfo ci = new ContentInfo(new DerObjectIdentifier("1.2.840.113549.1.9.16.1.10"), cvr);

            // Sign and trim data
            byte[] requestData = SignRequest(ci);

            // The guard keeps the hex conversion of the whole request from running when debug
            // logging is off.
            if(log.IsDebugEnabled)
                log.DebugFormat("SCVP request data: {0}", ToHexString(requestData));

            var result = new ScvpResult();
            byte[] responseData;
            // Send to server
            try
            {
                // SendRequest can throw for a missing client certificate file, a timeout, an HTTP
                // error status or a null response stream; all of these end here.
                responseData = SendRequest(requestData);
            }
            catch (Exception exception)
            {
                log.ErrorFormat("Error sending request to server: {0}", exception.Message);

                result.CommunicationError = exception.Message;
                return result;
            }

            if (log.IsDebugEnabled)
                log.DebugFormat("SCVP response data: {0}", ToHexString(responseData));

            // Parse and return results
            CVResponse response;
            try
            {
                // ParseResponse throws for undecodable bytes, failed signature checks, an unsigned
                // response when signatures are required, or a structure CVResponse cannot read.
                response = ParseResponse(responseData);
            }
            catch (Exception exception)
            {
                log.ErrorFormat("Error parsing response: {0}", exception.Message);

                result.CommunicationError = exception.Message;
                return result;
            }

            // The comparison runs only when both sides carry a nonce, so a response without a
            // nonce is accepted; result.Nonce then records false.
            if (cvr.RequestNonce != null && response.RespNonce != null &&
                !cvr.RequestNonce.Equals(response.RespNonce))
            {
                log.Error("SCVP response nonce does not match request nonce.");

                result.CommunicationError = "SCVP response nonce does not match request nonce.";
                return result;
            }

            log.DebugFormat("SCVP response status: {0}", response.ResponseStatus.StatusCode);

            result.ResponseVersion = response.CVResponseVersion.Value.IntValue;
            result.ServerConfigurationID = response.ServerConfigurationID.Value.IntValue;
            result.ProducedAt = response.ProducedAt.ToDateTime();
            result.ResponseStatusCode = (int)response.ResponseStatus.StatusCode;
            // ErrorMessage is optional in the response; when it is absent the result gets an empty
            // string instead of null.
            result.ErrorMessage = response.ResponseStatus.ErrorMessage != null ? response.ResponseStatus.ErrorMessage.ToString() : "";
            // Records only whether the server returned a nonce; a mismatching one has already
            // caused an early return above.
            result.Nonce = response.RespNonce != null;

            // Only the first reply object is reported. With none, the reply fields of the result
            // keep their default values.
            if (response.ReplyObjects.Count > 0)
            {
                var cr = response.ReplyObjects[0];

                // ReplyStatus starts as the translated reply status, and the first check's
                // translated status is appended later, giving text such as "A, B".
                result.ReplyStatus = cr.TranslatedReplyStatus.ToString();
                log.DebugFormat("Reply status: {0}, {1}", cr.ReplyStatus.Value.IntValue,
                                cr.TranslatedReplyStatus);
                
                result.ReplyValTime = cr.ReplyValTime.ToDateTime();

                log.DebugFormat("SCVP ReplyWantBacks:");
                if (cr.ReplyWantBacks.Count > 0)
                {
                    // Only the first want back is copied into the result; the rest appear in the
                    // debug log.
                    result.WantBacks = cr.ReplyWantBacks[0].WB.ToString();
                    result.WantBacksValue = cr.ReplyWantBacks[0].Value.ToString();

                    if (log.IsDebugEnabled)
                    {
                        foreach (var rwb in cr.ReplyWantBacks)
                        {
                            log.DebugFormat(" - {0}:{1}", rwb.WB, rwb.Value);
                        }
                    }
                }
                else
                    log.Debug(" - None");

                // Checks and ChecksStatus come from the first entry of ReplyChecks alone.
                result.Checks = cr.ReplyChecks[0].Check.ToString();
                result.ChecksStatus = cr.ReplyChecks[0].Status.Value.IntValue;

                result.ReplyStatus += ", " + cr.ReplyChecks[0].TranslatedStatus;

                if (log.IsDebugEnabled)
                {
                    log.Debug("SCVP ReplyChecks:");
                    foreach (var rc in cr.ReplyChecks)
                    {
                        log.DebugFormat(" - {0}:{1}:{2}", rc.Check, rc.Status.Value.IntValue, rc.TranslatedStatus);
                    }
                }

                // NextUpdate is optional, and NextUpdateTime keeps its default when the server
                // omits it.
                if (cr.NextUpdate != null)
                {
                    result.NextUpdateTime = cr.NextUpdate.ToDateTime();
                }
                log.DebugFormat("NextUpdate time: {0}",
                                cr.NextUpdate == null ? "Not supplied" : cr.NextUpdate.TimeString);

                log.Debug("Validation errors:");
                if (cr.ValidationErrors.Count > 0)
                {
                    // count walks the raw ValidationErrors in step with the translated list, so
                    // the log pairs each code with its text by position.
                    int count = 0;
                    foreach (string ve in cr.TranslatedValidationErrors)
                    {
                        // Each translated error is followed by ", ". For errors "A" and "B" this
                        // builds "A, B, ", and the Substring below drops the last two characters,
                        // leaving "A, B".
                        result.ValidationError += ve + ", ";
                        log.DebugFormat(" - {0}:{1}",
                                        cr.ValidationErrors[count++], ve);
                    }

                    if (!string.IsNullOrEmpty(result.ValidationError))
                        result.ValidationError = result.ValidationError.Substring(0,
                            result.ValidationError.Length - 2);
                }
                else
                    log.Debug(" - None");
            }

            // The policy returned by the server is optional; ValPolId is set only when it is
            // present.
            if(response.RespValidationPolicy != null)
            {
                result.ValPolId = response.RespValidationPolicy.PolicyRef.ValPolId.ToString();
            }

            return result;
        }

        /// <summary>
        /// Turns the config into a CVRequest that covers the validation policy, checks, want backs,
        /// response flags, an optional nonce and optional requestor text. Each OID string from the
        /// config goes through the DerObjectIdentifier constructor, so a malformed string throws
        /// out of this method.
        /// </summary>
        private CVRequest BuildRequest(Org.BouncyCastle.X509.X509Certificate cert)
        {
            // Create Validation Policy
            string policyOid = string.IsNullOrEmpty(_scvpConfig.ValidationPolicy) ? "1.3.6.1.5.5.7.19.1" : _scvpConfig.ValidationPolicy;
            var vp = new ValidationPolicy(new ValidationPolicyRef(new DerObjectIdentifier(policyOid)));
            log.DebugFormat("Validation policy: {0}", policyOid);

            // User policies are sent only when IncludeUserPolicySet is set; otherwise the listed
            // entries are ignored even if present.
            if(_scvpConfig.IncludeUserPolicySet)
            {
                foreach(var policy in _scvpConfig.UserPolicySet)
                {
                    vp.UserPolicySet.Add(new DerObjectIdentifier(policy));
                }
            }

            if (log.IsDebugEnabled)
            {
                log.DebugFormat("UserPolicySet:");
                foreach (var oid in vp.UserPolicySet)
                {
                    log.DebugFormat(" - {0}", oid);
                }

                if (vp.UserPolicySet.Count == 0)
                    log.Debug(" - None");
            }

            // Each of these three booleans is sent only when its Include flag is set. If it is not
            // sent, the field stays null and is logged as "not included".
            if (_scvpConfig.IncludeInhibitPolicyMapping)
            {
                vp.InhibitPolicyMapping = DerBoolean.GetInstance(_scvpConfig.InhibitPolicyMapping);
            }

            if(_scvpConfig.IncludeRequireExplicitPolicy)
            {
                vp.RequireExplicitPolicy = DerBoolean.GetInstance(_scvpConfig.RequireExplicitPolicy);
            }

            if(_scvpConfig.IncludeInhibitAnyPolicy)
            {
                vp.InhibitAnyPolicy = DerBoolean.GetInstance(_scvpConfig.InhibitAnyPolicy);
            }

            if (log.IsDebugEnabled)
            {
                log.DebugFormat("InhibitPolicyMapping: {0}", vp.InhibitPolicyMapping == null ? "not included" : vp.InhibitPolicyMapping.ToString());
                log.DebugFormat("RequireExplicitPolicy: {0}", vp.RequireExplicitPolicy == null ? "not included" : vp.RequireExplicitPolicy.ToString());
                log.DebugFormat("InhibitAnyPolicy: {0}", vp.InhibitAnyPolicy == null ? "not included" : vp.InhibitAnyPolicy.ToString());
            }

            log.Debug("TrustAnchors:");
            if (_scvpConfig.IncludeTrustAnchors)
            {
                // Each entry is a file path read as a certificate. A file that cannot be opened or
                // parsed is logged and skipped, so the request can go out with fewer anchors, or
                // with none.
                foreach (string trustAnchor in _scvpConfig.TrustAnchors)
                {
                    try
                    {
                        using (var certStream = File.OpenRead(trustAnchor))
                        {
                            var cert2 = new X509CertificateParser().ReadCertificate(certStream);
                            log.DebugFormat(" - {0}", cert2.SubjectDN);
                            vp.TrustAncors.Add(new PkcReference(cert2));
                        }
                    }
                    catch (Exception exception)
                    {
                        log.ErrorFormat("Could not add trust anchor: {0}", exception.Message);
                    }
                }
            }

            if (vp.TrustAncors.Count == 0)
                log.DebugFormat(" - None");

            // Create checks
            var checks = new List<DerObjectIdentifier>();
            foreach (string check in _scvpConfig.Checks)
            {
                checks.Add(new DerObjectIdentifier(check));
            }

            // When the config lists no checks, one default check OID is used, so the query never
            // carries an empty check list.
            if (checks.Count == 0)
                checks.Add(new DerObjectIdentifier("1.3.6.1.5.5.7.17.3"));

            if(log.IsDebugEnabled)
            {
                log.Debug("SCVP Checks:");
                foreach (var check in checks)
                {
                    log.DebugFormat(" - {0}", check);
                }
            }

            // Add the certificate to the query and the request
            var query = new Query(new CertReferences(new PkcReference(cert)), checks, vp);

            // Want Backs
            if (_scvpConfig.WantBacks.Count > 0)
            {
                // The Contains test drops duplicates by comparing OID values. Only the three OIDs
                // listed below are accepted; any other want back is logged as a warning and left
                // out of the request.
                foreach (string wb in _scvpConfig.WantBacks)
                {
                    if (!query.WantBack.Contains(new DerObjectIdentifier(wb)))
                    {
                        // NOTE: Check for supported want backs
                        if (wb == "1.3.6.1.5.5.7.18.1" || wb == "1.3.6.1.5.5.7.18.4" || wb == "1.3.6.1.5.5.7.18.10")
                            query.WantBack.Add(new DerObjectIdentifier(wb));
                        else
                            log.WarnFormat("Unsupported want back: {0}", wb);
                    }
                }
            }

            if (log.IsDebugEnabled)
            {
                log.DebugFormat("SCVP WantBacks:");
                if (query.WantBack.Count > 0)
                {
                    foreach (var wb in query.WantBack)
                    {
                        log.DebugFormat(" - {0}", wb);
                    }
                }
                else
                    log.Debug(" - None");
            }

            // Response flags
            query.ResponseFlags = new ResponseFlags();
            // ResponseFlags is replaced with a fresh instance here, so CachedResponse is the only
            // flag this code sets explicitly.
            query.ResponseFlags.CachedResponse = DerBoolean.False;

            var cvr = new CVRequest(query);

            // Use random nonce (recommended for replay protection).
            if (_scvpConfig.UseNonce)
            {
                // A new 16-byte value from the cryptographic random generator is made for each
                // request, and PerformScvpCheck compares it with the response nonce.
                var nonce = new Byte[16];
                var rng = System.Security.Cryptography.RandomNumberGenerator.Create();
                rng.GetBytes(nonce);

                cvr.RequestNonce = new DerOctetString(nonce);

                log.DebugFormat("Using nonce: {0}", ToHexString(nonce));
            }

            log.DebugFormat("Requestor text: {0}", _scvpConfig.RequestorText);
            // RequestorText is added only when it is non-empty, though the debug line above logs
            // it in every case.
            if(!string.IsNullOrEmpty(_scvpConfig.RequestorText))
                cvr.RequestorText = new DerUtf8String(_scvpConfig.RequestorText);

            return cvr;
        }

        /// <summary>
        /// Signs only when Sign is on, SigningCert is set and that file exists. If any of these
        /// fails, the method falls back to the unsigned DER encoding, with just a debug message.
        /// </summary>
        private byte[] SignRequest(ContentInfo ci)
        {
            byte[] requestData;

            // Sign the request
            if (_scvpConfig.Sign && !string.IsNullOrEmpty(_scvpConfig.SigningCert) &&
                File.Exists(_scvpConfig.SigningCert))
            {
                log.Debug("Signed SCVP request.");
                // Generate the signature
                Org.BouncyCastle.X509.X509Certificate signingCert;
                AsymmetricKeyParameter signingKp;
                // Fills signingCert and signingKp from the configured file and password; the
                // private key signs and the certificate is embedded.
                KeyPairLoader.LoadKeyPair(_scvpConfig.SigningCert,
                                          _scvpConfig.SigningCertPassword, out signingCert,
                                          out signingKp);

                var signGen = new CmsSignedDataGenerator();

                // Create an X509 store containing the signing certificate
                IList signCerts = new ArrayList();
                signCerts.Add(signingCert);
                // The signer uses the SHA-1 digest constant. The signing certificate is also added
                // to the certificate store of the SignedData so the receiver can find it.
                signGen.AddSigner(signingKp, signingCert, CmsSignedDataGenerator.DigestSha1);
                signGen.AddCertificates(X509StoreFactory.Create("Certificate/Collection",
                                                                new X509CollectionStoreParameters(signCerts)));

                // Passing true encapsulates the encoded CVRequest inside the SignedData, under the
                // same content type the ContentInfo carried.
                CmsSignedData signedData = signGen.Generate(ci.ContentType.ToString(),
                    new CmsProcessableByteArray(ci.Content.GetEncoded()),
                    true);

                // The signed output is the encoding of the CMS SignedData, which replaces the
                // plain ContentInfo encoding used in the unsigned branch.
                requestData = signedData.GetEncoded();
            }
            else
            {
                log.Debug("Using unsigned SCVP request.");
                // Request isn't to be signed, just construct request
                requestData = ci.GetDerEncoded();
            }

            return requestData;
        }

        /// <summary>
        /// Posts the request bytes to ScvpServer and returns the whole response body as a byte
        /// array.
        /// </summary>
        private byte[] SendRequest(byte[] postData)
        {
            log.DebugFormat("Using SCVP URL: {0}", _scvpConfig.ScvpServer);
            WebRequest webRequest = WebRequest.Create(_scvpConfig.ScvpServer);
            // Config Timeout is in seconds and WebRequest.Timeout in milliseconds; a setting of 30
            // gives 30000.
            webRequest.Timeout = _scvpConfig.Timeout*1000;

            // Only this request skips the server HTTPS certificate check, and only when the configuration turns it off.
            if (!_scvpConfig.ValidateSslCertificate && webRequest is HttpWebRequest)
                (webRequest as HttpWebRequest).ServerCertificateValidationCallback = delegate { return true; };

            // SSL Client Certificate
            if (_scvpConfig.UseSslClientCert && !string.IsNullOrEmpty(_scvpConfig.SslClientCert) && webRequest is HttpWebRequest)
            {
                // A configured but missing client certificate file throws, and PerformScvpCheck
                // reports that as a CommunicationError.
                if(!File.Exists(_scvpConfig.SslClientCert))
                {
                    throw new Exception("Could not find SSL client certificate.");
                }

                log.Debug("Using SSL client certificate.");
                (webRequest as HttpWebRequest).ClientCertificates.Add(
                    new X509Certificate2(_scvpConfig.SslClientCert, _scvpConfig.SslClientCertPassword));
            }

            webRequest.Method = "POST";
            webRequest.ContentType = "application/scvp-cv-request";
            // ContentLength must be set before GetRequestStream opens the body for writing.
            webRequest.ContentLength = postData.Length;

            using (var requestStream = webRequest.GetRequestStream())
            {
                requestStream.Write(postData, 0, postData.Length);
            }

            // For HttpWebRequest, GetResponse throws a WebException on an error HTTP status, so
            // such replies never reach the parsing code.
            using (var response = webRequest.GetResponse())
            {
                using (var responseStream = response.GetResponseStream())
                {
                    // unmarshal the response
                    using (var memStream = new MemoryStream())
                    {
                        if (responseStream == null)
                            throw new Exception("Could not get response stream from server");

                        // The body is copied in 4096-byte chunks until Read returns 0, so the
                        // whole response is buffered in memory.
                        var buffer = new Byte[4096];
                        int bytesRead;
                        while ((bytesRead = responseStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            memStream.Write(buffer, 0, bytesRead);
                        }

                        return memStream.ToArray();
                    }
                }
            }
        }

        /// <summary>
        /// Decodes the response bytes into a CVResponse. A signed reply has its signers checked
        /// and, when ValidateScvpSignature is set, their certificate chains validated before the
        /// encapsulated content is read.
        /// </summary>
        private CVResponse ParseResponse(byte[] responseData)
        {
            ContentInfo ci;
            try
            {
                // Any decoding failure is replaced by one generic message, and the original
                // exception is not kept.
                Asn1Object bodyObject = Asn1Object.FromByteArray(responseData);
                ci = ContentInfo.GetInstance(bodyObject);
            }
            catch (Exception)
            {
                throw new Exception("Improperly formed response from server.");
            }

            log.DebugFormat("SCVP response CMS content type: {0}", ci.ContentType);

            IAsn1Convertible cvResponseAsn1;
            // The ContentInfo type decides the branch: signed responses go through CMS handling,
            // and any other type is read directly from ci.Content.
            if (ci.ContentType.ToString() == "1.2.840.113549.1.7.2") // signedData
            {
                // The full response is parsed again as CMS SignedData to reach its embedded
                // certificates and signer infos.
                CmsSignedData cmsSignedData = new CmsSignedData(responseData);
                var certStore = cmsSignedData.GetCertificates("Collection");

                // Get the signer certificates

                // Verify the signature
                var signerInfos = cmsSignedData.GetSignerInfos();
                var signerCerts = new List<Org.BouncyCastle.X509.X509Certificate>();
                SignerInformation signer;
                foreach (var signerEnumerator in signerInfos.GetSigners())
                {
                    signer = (SignerInformation)signerEnumerator;
                    // Matching certificates are collected for every signer and validated later as
                    // a group.
                    var certMatches = certStore.GetMatches(signer.SignerID);
                    foreach (Org.BouncyCastle.X509.X509Certificate c in certMatches)
                    {
                        signerCerts.Add(c);
                    }

                    var verified = false;
                    var certEnumerator = certMatches.GetEnumerator();
                    while (certEnumerator.MoveNext())
                    {
                        Org.BouncyCastle.X509.X509Certificate cert = (Org.BouncyCastle.X509.X509Certificate)certEnumerator.Current;

                        log.DebugFormat("Signer cert: {0}", cert.SubjectDN);

                        if (signer.Verify(cert))
                        {
                            verified = true;
                            break;
                        }

                        throw new Exception("Signature data failed verification");
                    }

                    // A signer with no matching certificate in the embedded store leaves verified
                    // false, and that is an error only when ValidateScvpSignature is set.
                    if (!verified && _scvpConfig.ValidateScvpSignature)
                        throw new Exception("Signature data failed verification");
                }

                // Validate the certificate (and path) that was used to sign the
                // response
                if(_scvpConfig.ValidateScvpSignature)
                {
                    log.DebugFormat("Validating SCVP signature.");

                    foreach (var c in signerCerts)
                    {
                        log.DebugFormat("Validating SCVP signer cert...");
                        try
                        {
                            ICertValidationContext validationContext = new SimpleCertValidationContext();
                            validationContext.Certificate = c;
                            validationContext.Flags = _pkiFlags;

                            PkiEngineFactory.PkiEngine.ValidateCertificateChain(validationContext);

                            log.DebugFormat("Signer cert validation: pass");
                        }
                        catch (Exception exception)
                        {
                            log.DebugFormat("Signer cert validation: fail");
                            throw new Exception("SCVP response signature certificate could not be validated: " + exception.Message);
                        }
                    }
                }

                // The encapsulated content is written to a memory stream and rewound so it can be
                // decoded again as ASN.1.
                var memStream = new MemoryStream();
                cmsSignedData.SignedContent.Write(memStream);
                memStream.Position = 0;

                cvResponseAsn1 = Asn1Object.FromStream(memStream);
            }
            else
            {
                // When signatures are required, an unsigned response is rejected; otherwise its
                // content is used without any check.
                if (_scvpConfig.ValidateScvpSignature)
                    throw new Exception("SCVP response is not signed.");

                cvResponseAsn1 = ci.Content;
            }

            // Anything other than a DER sequence is rejected before CVResponse tries to read it.
            if (!(cvResponseAsn1 is DerSequence))
                throw new Exception("Unable to parse response data structure");

            CVResponse cvResponse;
            try
            {
                cvResponse = new CVResponse((Asn1Sequence)cvResponseAsn1);
            }
            catch(Exception exception)
            {
                // The inner exception is kept as InnerException, but PerformScvpCheck records only
                // this outer message.
                throw new Exception("Could not parse CVResponse ASN1 data", exception);
            }

            return cvResponse;
        }

        /// <summary>
        /// Formats bytes as uppercase hex pairs joined by colons, used only for debug logging.
        /// </summary>
        private static string ToHexString(ICollection<byte> data)
        {
            var hexString = new StringBuilder(data.Count * 3);
            foreach (Byte b in data)
            {
                hexString.Append(String.Format("{0:X2}:", b));
            }
            // Every byte appends two digits and a colon, so the trailing colon is cut off. For
            // bytes 0x0A and 0xFF the builder holds "0A:FF:" and the method returns "0A:FF"; an
            // empty input returns "".
            return hexString.ToString(0, hexString.Length > 0 ? hexString.Length - 1 : 0);
        }
    }
}
