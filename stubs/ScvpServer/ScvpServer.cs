// Stand-in for an SCVP server (RFC 5055): an HTTP listener on 127.0.0.1 that answers an unsigned CVRequest
// (CMS ContentInfo, id-ct-scvp-certValRequest) with a CVResponse for its first queried certificate, signed
// (CMS SignedData, as the request's protectResponse asks) when its caller gives a signing certificate and key.
// The certificate is valid when the trust anchor's key verifies its signature, it is within its dates and
// its serial number is not in Revoked; the state is what the test gives.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;

namespace ScvpServerStandIn
{
    public class ScvpServer : IDisposable
    {
        private const string RequestType = "1.2.840.113549.1.9.16.1.10", ResponseType = "1.2.840.113549.1.9.16.1.11";
        private const string BuildStatusCheckedPkcPath = "1.3.6.1.5.5.7.17.3", Errors = "1.3.6.1.5.5.7.19.3.";
        private const int Success = 0, CertPathConstructFail = 5, CertPathNotValid = 6;

        private readonly HttpListener listener = new HttpListener();
        private readonly X509Certificate trustAnchor, signer;
        private readonly AsymmetricKeyParameter signerKey;
        public readonly List<BigInteger> Revoked = new List<BigInteger>();
        public readonly string Url;

        public ScvpServer(X509Certificate trustAnchor, X509Certificate signer = null, AsymmetricKeyParameter signerKey = null)
        {
            this.trustAnchor = trustAnchor;
            this.signer = signer;
            this.signerKey = signerKey;
            var port = new TcpListener(IPAddress.Loopback, 0);
            port.Start();
            Url = "http://127.0.0.1:" + ((IPEndPoint)port.LocalEndpoint).Port + "/scvp/";
            port.Stop();
            listener.Prefixes.Add(Url);
            listener.Start();
            listener.BeginGetContext(Serve, null);
        }

        private void Serve(IAsyncResult pending)
        {
            try
            {
                var context = listener.EndGetContext(pending);
                listener.BeginGetContext(Serve, null);
                var body = new MemoryStream();
                context.Request.InputStream.CopyTo(body);
                byte[] answer = Answer(body.ToArray());
                context.Response.ContentType = "application/scvp-cv-response";
                context.Response.OutputStream.Write(answer, 0, answer.Length);
                context.Response.Close();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>CVRequest: version, query (queriedCerts [0] pkcRefs of [0] cert, checks, ...), then [1] nonce.</summary>
        private byte[] Answer(byte[] request)
        {
            var info = ContentInfo.GetInstance(Asn1Object.FromByteArray(request));
            if (info.ContentType.Id != RequestType)
                throw new InvalidDataException("not a CVRequest: " + info.ContentType);
            var cvRequest = Asn1Sequence.GetInstance(info.Content);
            var query = Asn1Sequence.GetInstance(cvRequest[1]);
            var certRef = (Asn1TaggedObject)Asn1Sequence.GetInstance((Asn1TaggedObject)query[0], false)[0];
            var cert = new X509Certificate(Org.BouncyCastle.Asn1.X509.X509CertificateStructure.GetInstance(Asn1Sequence.GetInstance(certRef, false)));

            int status = Success;
            string error = null;
            try
            {
                cert.Verify(trustAnchor.GetPublicKey());
            }
            catch (Exception)
            {
                status = CertPathConstructFail;
                error = Errors + "4"; // noValidCertPath
            }
            if (error == null && !cert.IsValidNow)
            {
                status = CertPathNotValid;
                error = Errors + (DateTime.UtcNow > cert.NotAfter ? "1" : "2"); // expired, notYetValid
            }
            if (error == null && Revoked.Contains(cert.SerialNumber))
            {
                status = CertPathNotValid;
                error = Errors + "5"; // revoked
            }

            var now = new DerGeneralizedTime(DateTime.UtcNow);
            var reply = new Asn1EncodableVector(new DerTaggedObject(false, 0, certRef.GetObject()), new DerEnumerated(status), now,
                new DerSequence(new DerSequence(new DerObjectIdentifier(BuildStatusCheckedPkcPath), new DerInteger(error == null ? 0 : 1))),
                new DerSequence());
            if (error != null)
                reply.Add(new DerTaggedObject(false, 0, new DerSequence(new DerObjectIdentifier(error))));

            var response = new Asn1EncodableVector(new DerInteger(1), new DerInteger(1), now, new DerSequence(new DerEnumerated(0)),
                new DerTaggedObject(false, 4, new DerSequence(new DerSequence(reply))));
            foreach (Asn1Encodable item in cvRequest)
            {
                var tagged = item as Asn1TaggedObject;
                if (tagged != null && tagged.TagNo == 1)
                    response.Add(new DerTaggedObject(false, 5, Asn1OctetString.GetInstance(tagged, false)));
            }
            if (signer == null)
                return new ContentInfo(new DerObjectIdentifier(ResponseType), new DerSequence(response)).GetDerEncoded();
            var generator = new CmsSignedDataGenerator();
            generator.AddSigner(signerKey, signer, CmsSignedGenerator.DigestSha256);
            generator.AddCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(new[] { signer })));
            return generator.Generate(ResponseType, new CmsProcessableByteArray(new DerSequence(response).GetDerEncoded()), true).GetEncoded();
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
