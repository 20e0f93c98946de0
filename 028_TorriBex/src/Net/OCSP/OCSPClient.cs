using System;
using System.Net;
using System.Security.Cryptography;
using System.IO;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Crypto;
using TorriBex.Data.Certificates;
using TorriBex.Utility;

namespace TorriBex.Net.OCSP
{
    /// <summary>
    /// Class that provides OCSP functionality
    /// </summary>
    public class OCSPClient
    {
        /// <summary>
        /// Generates a ocsp request to be sent to an ocsp server . Does not sign the 
        /// request.
        /// </summary>
        /// <param name="issuerCert">The issuer certificate of the certificate to
        /// be checked</param>
        /// <param name="certSerialNumber">The serial number of the certificate to
        /// be checked</param>
        /// <returns></returns>
        public static OcspReq GenerateOCSPRequest(X509Certificate issuerCert,
                                                  BigInteger certSerialNumber)
        {
            if (issuerCert == null)
            {
                throw new ArgumentNullException("issuerCert");
            }

            //Generate Id for the certificate we are looking for 
            CertificateID id = new CertificateID(
                CertificateID.HashSha1, issuerCert, certSerialNumber);

            // basic request generation
            OcspReqGenerator gen = new OcspReqGenerator();

            gen.AddRequest(id);

            return gen.Generate();
        }

        /// <summary>
        /// Generates a ocsp request to be sent to an ocsp server. Signes the request.
        /// </summary>
        /// <param name="issuerCert">The issuer certificate of the certificate to
        /// be checked</param>
        /// <param name="certSerialNumber">The serial number of the certificate to
        /// be checked</param>
        /// <param name="signingAlgorithm">The algorithm that is used to sign the 
        /// request</param>
        /// <param name="privateKey">The private key that is used to sign the request
        /// </param>
        /// <param name="chain">The certificate chain that is used to sign the request.
        /// The first certificate must contain the public key that corresponds to the
        /// private key.</param>
        /// <returns></returns>
        public static OcspReq GenerateOCSPRequest(X509Certificate issuerCert,
                                          BigInteger certSerialNumber,
                                          String signingAlgorithm,
                                          AsymmetricKeyParameter privateKey,
                                          X509Certificate[] chain)
        {
            if (issuerCert == null)
            {
                throw new ArgumentNullException("issuerCert");
            }

            //Generate Id for the certificate we are looking for 
            CertificateID id = new CertificateID(
                CertificateID.HashSha1, issuerCert, certSerialNumber);

            // basic request generation
            OcspReqGenerator gen = new OcspReqGenerator();

            gen.AddRequest(id);

            return gen.Generate(signingAlgorithm, privateKey, chain);
        }

        /// <summary>
        /// Sends a OCSP request via HTTP
        /// </summary>
        /// <param name="request">A OCSP request</param>
        /// <param name="url">The URL of the OCSP server</param>
        /// <param name="timeout">The timeout of the request in seconds.</param>
        /// <param name="issuerCert">The issuer certificate of the certificate to
        /// be checked, whose key or certified responder signs the response</param>
        /// <returns>Returns an OcspStatus struct</returns>
        public static OcspStatus SendHttpOCSPRequest(
            OcspReq request,
            String url,
            int timeout,
            X509Certificate issuerCert)
        {
            if (request == null)
            {
                throw new ArgumentNullException("request");
            }

            if (url == null)
            {
                throw new ArgumentNullException("url");
            }

            // Setup the web request

            byte[] binaryRequest = request.GetEncoded();

            HttpWebRequest httpRequest =
                (HttpWebRequest)WebRequest.Create(url);


            httpRequest.ContentType = "application/ocsp-request";

            httpRequest.Accept = "application/ocsp-response";
            httpRequest.Method = "POST";
            httpRequest.Timeout = timeout * 1000;
            httpRequest.AllowWriteStreamBuffering = false;
            httpRequest.ContentLength = binaryRequest.Length;

            // send the request
            using (Stream outputStream = httpRequest.GetRequestStream())
            {
                outputStream.Write(binaryRequest, 0, binaryRequest.Length);
                outputStream.Close();
            }

            //Get the response from the server
            using (HttpWebResponse webResponse =
                (HttpWebResponse)httpRequest.GetResponse())
            {
                List<byte> responseEncoded = new List<byte>();

                using (Stream responseStream = webResponse.GetResponseStream())
                {
                    bool done = false;
                    while (!done)
                    {
                        int inByte = responseStream.ReadByte();
                        if (inByte == -1)
                        {
                            done = true;
                        }
                        else
                        {
                            responseEncoded.Add((byte)inByte);
                        }
                    }
                }

                OcspResp response = new OcspResp(responseEncoded.ToArray());
                OcspStatus status = new OcspStatus();
                status.ResponseStatus =
                    ConvertBouncyResponseStatusToOcspResponseStatus(response.Status);
                status.CertificateStatus = OcspCertificateStatus.Unknown;

                BasicOcspResp responseObj = (BasicOcspResp)response.GetResponseObject();
                X509Certificate[] certs = responseObj == null ? null : responseObj.GetCerts();
                // The response is signed by the issuer itself, or by a responder that the
                // issuer certified for OCSP signing.
                X509Certificate signer = issuerCert;
                if (certs != null && certs.Length > 0 && !certs[0].Equals(issuerCert))
                {
                    signer = certs[0];
                    IList usage = signer.GetExtendedKeyUsage();
                    if (usage == null || !usage.Contains(
                        Org.BouncyCastle.Asn1.X509.KeyPurposeID.IdKPOcspSigning.Id))
                    {
                        throw new OCSPException("Failed to validate response");
                    }
                    try
                    {
                        signer.Verify(issuerCert.GetPublicKey());
                    }
                    catch (GeneralSecurityException e)
                    {
                        throw new OCSPException("Failed to validate response", e);
                    }
                }
                if (responseObj != null && !responseObj.Verify(signer.GetPublicKey()))
                {
                    throw new OCSPException("Failed to validate response");
                }

                if (response.Status == OcspRespStatus.Successful)
                {
                    object certStatus =
                        ((BasicOcspResp)response.GetResponseObject())
                            .Responses[0].GetCertStatus();
                    if (certStatus == CertificateStatus.Good)
                    {
                        status.CertificateStatus = OcspCertificateStatus.Good;
                    }
                    else if (certStatus is RevokedStatus)
                    {
                        status.CertificateStatus = OcspCertificateStatus.Revoked;
                        RevokedStatus revcertStatus = (RevokedStatus)certStatus;
                        if (revcertStatus.HasRevocationReason)
                        {
                            try
                            {
                                status.RevocationReason =
                                    (CrlReason)revcertStatus.RevocationReason;
                            }
                            catch
                            {
                                status.RevocationReason = CrlReason.Unknown;
                            }
                            status.RevocationTime = revcertStatus.RevocationTime;
                        }
                    }
                    else if(certStatus is UnknownStatus)
                    {
                        UnknownStatus unknownStatus = (UnknownStatus)certStatus;
                        //Response status still unknown.
                    }
                }

                return status;
            }
        }

        /// <summary>
        /// Checks wether the certificate has been revoked by using the OCSP infrastructure
        /// that is in place for the certificate. The request is sent to the given OCSP
        /// responder URL.
        /// </summary>
        /// <param name="rawCert">The ASN.1 DER encoded form of the certificate</param>
        /// <param name="rawIssuerCert">The ASN.1 DER encoded form of the certifcates issuer
        /// </param>
        /// <param name="timeout">The timeout of the request in seconds.</param>
        /// <param name="ocspUrl">The OCSP responder URL</param>
        /// <returns>Returns an OcspStatus struct</returns>
        public static OcspStatus CheckOCSP(
            byte[] rawCert, 
            byte[] rawIssuerCert,
            int timeout,
            String ocspUrl)
        {
            if (rawCert == null)
            {
                throw new ArgumentNullException("rawCert");
            }

            if (rawIssuerCert == null)
            {
                throw new ArgumentNullException("rawIssuerCert");
            }

            if (ocspUrl == null)
            {
                throw new ArgumentNullException("ocspUrl");
            }

            X509CertificateParser parser = new X509CertificateParser();
            X509Certificate certificate = parser.ReadCertificate(rawCert);
            X509Certificate issuerCert = parser.ReadCertificate(rawIssuerCert);
            OcspStatus status = 
                SendHttpOCSPRequest(
                        GenerateOCSPRequest(issuerCert, certificate.SerialNumber),
                        ocspUrl, timeout, issuerCert);

            return status;
        }

        /// <summary>
        /// Checks wether the certificate has been revoked by using the OCSP infrastructure
        /// that is in place for the certificate. The request is signed and sent to the
        /// given OCSP responder URL.
        /// </summary>
        /// <param name="rawCert">The ASN.1 DER encoded form of the certificate</param>
        /// <param name="rawIssuerCert">The ASN.1 DER encoded form of the certifcates 
        /// issuer.</param>
        /// <param name="timeout">The timeout of the request in seconds.</param>
        /// <param name="ocspUrl">The OCSP responder URL</param>
        /// <param name="signingAlgorithm">The algorithm that is used to sign the 
        /// request</param>
        /// <param name="privateKey">The private key that is used to sign the request
        /// </param>
        /// <param name="chain">The certificate chain that is used to sign the request.
        /// The first certificate must contain the public key that corresponds to the
        /// private key.</param>
        /// <returns></returns>
        public static OcspStatus CheckOCSP(
            byte[] rawCert,
            byte[] rawIssuerCert,
            int timeout,
            String ocspUrl,
            String signingAlgorithm,
            AsymmetricKeyParameter privateKey,
            X509Certificate[] chain)
        {
            if (rawCert == null)
            {
                throw new ArgumentNullException("rawCert");
            }

            if (rawIssuerCert == null)
            {
                throw new ArgumentNullException("rawIssuerCert");
            }

            if (ocspUrl == null)
            {
                throw new ArgumentNullException("ocspUrl");
            }

            X509CertificateParser parser = new X509CertificateParser();
            X509Certificate certificate = parser.ReadCertificate(rawCert);
            X509Certificate issuerCert = parser.ReadCertificate(rawIssuerCert);
            OcspStatus status =
                    SendHttpOCSPRequest(GenerateOCSPRequest(issuerCert,
                    certificate.SerialNumber, signingAlgorithm, privateKey, chain), 
                    ocspUrl, timeout, issuerCert);

            return status;
        }

        /// <summary>
        /// Checks wether the certificate has been revoked by using the OCSP infrastructure
        /// that is in place for the certificate. The OCSP server location is fetched from
        /// the certificate extension.
        /// </summary>
        /// <param name="rawCert">The ASN.1 DER encoded form of the certificate</param>
        /// <param name="rawIssuerCert">The ASN.1 DER encoded form of the certifcates issuer
        /// </param>
        /// <param name="timeout">The timeout of the request in seconds.</param>
        /// <param name="urlType">Indicates wether to send the request over
        /// LDAP or HTTP</param>
        /// <returns>Returns an OcspStatus struct</returns>
        public static OcspStatus CheckOCSPFromCert(
            byte[] rawCert,
            byte[] rawIssuerCert,
            int timeout,
            OCSPUrlType urlType)
        {
            if (rawCert == null)
            {
                throw new ArgumentNullException("rawCert");
            }

            if (rawIssuerCert == null)
            {
                throw new ArgumentNullException("rawIssuerCert");
            }

            X509CertificateParser parser = new X509CertificateParser();
            X509Certificate certificate = parser.ReadCertificate(rawCert);
            X509Certificate issuerCert = parser.ReadCertificate(rawIssuerCert);
            OcspStatus status = new OcspStatus() { 
                ResponseStatus = OcspResponseStatus.Unknown, 
                CertificateStatus = OcspCertificateStatus.Unknown};

            List<String> locations = X509ExtensionParser
                .ParseAuthorityInfoAccess(rawCert);
            if (locations != null)
            {
                foreach (String url in locations)
                {
                    String type = string.Empty;
                    String upperCase = url.ToUpper(CultureInfo.InvariantCulture);
                    if (!String.IsNullOrEmpty(url) &&
                        upperCase.Contains("OCSP"))
                    {
                        if(urlType == OCSPUrlType.All || urlType == OCSPUrlType.HTTP)
                        {
                            if (upperCase.Contains("HTTP:"))
                            {
                                type = "HTTP:";
                            }
                        }

                        if (String.IsNullOrEmpty(type) &&
                            (urlType == OCSPUrlType.All || urlType == OCSPUrlType.LDAP))
                        {
                            if (upperCase.Contains("LDAP:"))
                            {
                                type = "LDAP:";
                            }
                        }

                        if(!String.IsNullOrEmpty(type))
                        {
                            status = 
                                SendHttpOCSPRequest(GenerateOCSPRequest(issuerCert,
                                        certificate.SerialNumber),
                                        url.Substring(upperCase.IndexOf(type)), timeout, issuerCert);
                            break;
                        }
                    }
                }
            }

            return status;
        }

        /// <summary>
        /// Checks wether the certificate has been revoked by using the OCSP infrastructure
        /// that is in place for the certificate. The OCSP server location is fetched from
        /// the certificate extension.
        /// </summary>
        /// <param name="rawCert">The ASN.1 DER encoded form of the certificate</param>
        /// <param name="rawIssuerCert">The ASN.1 DER encoded form of the certifcates issuer
        /// </param>
        /// <param name="timeout">The timeout of the request in seconds.</param>
        /// <param name="urlType">Indicates wether to send the request over
        /// LDAP or HTTP</param>
        /// <param name="signingAlgorithm">The algorithm that is used to sign the 
        /// request</param>
        /// <param name="privateKey">The private key that is used to sign the request
        /// </param>
        /// <param name="chain">The certificate chain that is used to sign the request.
        /// The first certificate must contain the public key that corresponds to the
        /// private key.</param>
        /// <returns></returns>
        public static OcspStatus CheckOCSPFromCert(
            byte[] rawCert,
            byte[] rawIssuerCert,
            int timeout,
            OCSPUrlType urlType,
            String signingAlgorithm,
            AsymmetricKeyParameter privateKey,
            X509Certificate[] chain)
        {
            if (rawCert == null)
            {
                throw new ArgumentNullException("rawCert");
            }

            if (rawIssuerCert == null)
            {
                throw new ArgumentNullException("rawIssuerCert");
            }

            X509CertificateParser parser = new X509CertificateParser();
            X509Certificate certificate = parser.ReadCertificate(rawCert);
            X509Certificate issuerCert = parser.ReadCertificate(rawIssuerCert);
            OcspStatus status = new OcspStatus()
            {
                ResponseStatus = OcspResponseStatus.Unknown,
                CertificateStatus = OcspCertificateStatus.Unknown
            };

            List<String> locations = X509ExtensionParser
                .ParseAuthorityInfoAccess(rawCert);
            if (locations != null)
            {
                foreach (String url in locations)
                {
                    String type = string.Empty;
                    String upperCase = url.ToUpper(CultureInfo.InvariantCulture);
                    if (!String.IsNullOrEmpty(url) &&
                        upperCase.Contains("OCSP"))
                    {
                        if (urlType == OCSPUrlType.All || urlType == OCSPUrlType.HTTP)
                        {
                            if (upperCase.Contains("HTTP:"))
                            {
                                type = "HTTP:";
                            }
                        }

                        if (String.IsNullOrEmpty(type) &&
                            (urlType == OCSPUrlType.All || urlType == OCSPUrlType.LDAP))
                        {
                            if (upperCase.Contains("LDAP:"))
                            {
                                type = "LDAP:";
                            }
                        }

                        if (!String.IsNullOrEmpty(type))
                        {
                            status =
                                SendHttpOCSPRequest(GenerateOCSPRequest(issuerCert,
                                        certificate.SerialNumber, signingAlgorithm, 
                                        privateKey, chain),
                                        url.Substring(upperCase.IndexOf(type)), timeout, issuerCert);
                            break;
                        }
                    }
                }
            }

            return status;
        }

        /// <summary>
        /// Converts the Bouncy Castle response status codes to OcspResponseStatus.
        /// </summary>
        /// <param name="bouncyStatus">The response status from the OCSP response.
        /// </param>
        /// <returns>The converted value</returns>
        public static OcspResponseStatus
            ConvertBouncyResponseStatusToOcspResponseStatus(int bouncyStatus)
        {
            switch (bouncyStatus)
            {
                case OcspRespStatus.Successful:
                    return OcspResponseStatus.Successful;
                case OcspRespStatus.MalformedRequest:
                    return OcspResponseStatus.MalformedRequest;
                case OcspRespStatus.InternalError:
                    return OcspResponseStatus.InternalError;
                case OcspRespStatus.TryLater:
                    return OcspResponseStatus.TryLater;
                case OcspRespStatus.SigRequired:
                    return OcspResponseStatus.SignatureRequired;
                case OcspRespStatus.Unauthorized:
                    return OcspResponseStatus.Unauthorized;
                default:
                    return OcspResponseStatus.Unknown;
            }
        }
    }

    /// <summary>
    /// Exception thrown by OCSPClient.
    /// </summary>
    public class OCSPException : ApplicationException
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        public OCSPException()
        {
        }

        /// <summary>
        /// Constructor that sets the exception message and the status from the
        /// OCSP responder.
        /// </summary>
        /// <param name="message">The exception message</param>
        /// <param name="responseStatus">The status from the OCSP responder</param>
        public OCSPException(string message, OcspStatus responseStatus)
            : base(message)
        {
            this.ResponseStatus = responseStatus;
        }

        /// <summary>
        /// Constructor that sets the status from the OCSP responder.
        /// </summary>
        /// <param name="responseStatus">The status of the OCSP responder</param>
        public OCSPException(OcspStatus responseStatus)
        {
            this.ResponseStatus = responseStatus;
        }

        /// <summary>
        /// Constructor that sets the exception message, the status and the Exception
        /// inner exception.
        /// </summary>
        /// <param name="message">The exception message</param>
        /// <param name="responseStatus">The status from the OCSP responder</param>
        /// <param name="inner">Another Exception that may be the cause of this
        /// Exception</param>
        public OCSPException(string message, OcspStatus responseStatus, Exception inner)
            : base(message, inner)
        {
            this.ResponseStatus = responseStatus;
        }

        /// <summary>
        /// Constructor that sets the exception message
        /// </summary>
        /// <param name="message">The exception message</param>
        public OCSPException(string message)
            : base(message)
        { 
        }

        /// <summary>
        /// Constructor that sets the exception message and the Exception inner exception.
        /// </summary>
        /// <param name="message">The exception message</param>
        /// <param name="inner">Another Exception that may be the cause of this 
        /// Exception</param>
        public OCSPException(string message, Exception inner)
            : base(message, inner)
        { 
        }

        /// <summary>
        /// Gets the status returned by the OCSP responder.
        /// </summary>
        public OcspStatus ResponseStatus
        {
            get;
            private set;
        }
    }
}
