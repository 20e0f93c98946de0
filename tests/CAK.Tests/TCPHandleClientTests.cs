using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using CAK;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using TouchSecureMsg;
using VelocityCertCheck;
using Xunit;

namespace CAK.Tests
{
    /// <summary>
    /// A reader's request goes over a real TCP connection on 127.0.0.1 into
    /// TCPHandleClient.handleCertRequest, as 003 calls it, and the reader reads the answer back.
    /// </summary>
    public class TCPHandleClientTests
    {
        internal const string FascnHex = "d4e739da739ced39ce739d836858210842108421384210c3f2";

        internal static byte[] MakeCert(string subject, int extensionBytes = 0)
        {
            var keys = new RsaKeyPairGenerator();
            keys.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
            AsymmetricCipherKeyPair pair = keys.GenerateKeyPair();
            var gen = new X509V3CertificateGenerator();
            gen.SetSerialNumber(BigInteger.ValueOf(DateTime.Now.Ticks));
            gen.SetIssuerDN(new X509Name(subject));
            gen.SetSubjectDN(new X509Name(subject));
            gen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            gen.SetNotAfter(DateTime.UtcNow.AddDays(30));
            gen.SetPublicKey(pair.Public);
            if (extensionBytes > 0) { gen.AddExtension("1.2.3.4", false, new byte[extensionBytes]); }
            return gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private)).GetEncoded();
        }

        static byte[] Tlv(byte tag, byte[] value)
        {
            var ms = new MemoryStream();
            ms.WriteByte(tag);
            if (value.Length < 0x80) { ms.WriteByte((byte)value.Length); }
            else if (value.Length < 0x10000) { ms.WriteByte(0x82); ms.WriteByte((byte)(value.Length >> 8)); ms.WriteByte((byte)value.Length); }
            else { ms.WriteByte(0x83); ms.WriteByte((byte)(value.Length >> 16)); ms.WriteByte((byte)(value.Length >> 8)); ms.WriteByte((byte)value.Length); }
            ms.Write(value, 0, value.Length);
            return ms.ToArray();
        }

        /// <summary>The PIV certificate object: 0x53 { 0x70 certificate, 0x71 certInfo }.</summary>
        internal static byte[] PivCertTlv(byte[] cert, bool gzip)
        {
            byte[] certValue = cert;
            if (gzip)
            {
                var ms = new MemoryStream();
                using (var gz = new GZipStream(ms, CompressionMode.Compress)) { gz.Write(cert, 0, cert.Length); }
                certValue = ms.ToArray();
            }
            var inner = new MemoryStream();
            byte[] a = Tlv(0x70, certValue), b = Tlv(0x71, new byte[] { (byte)(gzip ? 1 : 0) });
            inner.Write(a, 0, a.Length);
            inner.Write(b, 0, b.Length);
            return Tlv(0x53, inner.ToArray());
        }

        internal class Outcome
        {
            public bool Result; public string ReaderStatus, Error; public byte[] Fascn;
            public bool Found; public CertCheck.enCertStatus Status; public long HostUserId;
            public string FirstName, LastName; public PivCardAuthenticationResponse Response;
        }

        /// <summary>Plays the reader: sends the request bytes and reads until the listener closes.</summary>
        internal static Outcome Exchange(byte[] requestBytes, bool alwaysValid, CDb db)
        {
            var o = new Outcome();
            byte[] answer = Play(requestBytes, accepted =>
            {
                o.Result = new TCPHandleClient(accepted, alwaysValid).handleCertRequest(db, ref o.ReaderStatus, ref o.Fascn,
                    ref o.Found, ref o.Status, ref o.HostUserId, ref o.FirstName, ref o.LastName, ref o.Error);
            });
            o.Response = ProtoBuf.Serializer.Deserialize<PivCardAuthenticationResponse>(new MemoryStream(answer));
            return o;
        }

        /// <summary>Sends the request bytes to a connection that serve answers on, and reads until it closes.</summary>
        internal static byte[] Play(byte[] requestBytes, Action<TcpClient> serve)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                using (var reader = new TcpClient())
                {
                    reader.Connect(IPAddress.Loopback, ((IPEndPoint)listener.LocalEndpoint).Port);
                    TcpClient accepted = listener.AcceptTcpClient();
                    Task server = Task.Run(() => serve(accepted));
                    NetworkStream stream = reader.GetStream();
                    stream.Write(requestBytes, 0, requestBytes.Length);
                    var answer = new MemoryStream();
                    stream.ReadTimeout = 20000;
                    stream.CopyTo(answer);
                    Assert.True(server.Wait(20000));
                    return answer.ToArray();
                }
            }
            finally { listener.Stop(); }
        }

        internal static byte[] Request(byte[] tlv)
        {
            var ms = new MemoryStream();
            ProtoBuf.Serializer.Serialize(ms, new PivCardAuthenticationRequest { pivCertificateTlv = tlv, nonce = new byte[] { 1, 2, 3, 4 } });
            return ms.ToArray();
        }

        // Also the regression of the read into the 10025-byte buffer with ReceiveBufferSize as count.
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void ReaderRequestIsAnsweredValidWithFascn(bool gzip)
        {
            byte[] cert = MakeCert("CN=Card Holder, SERIALNUMBER=" + FascnHex);
            Outcome o = Exchange(Request(PivCertTlv(cert, gzip)), true, null);

            Assert.True(o.Result, o.Error);
            Assert.Equal("", o.Error);
            Assert.Equal(CertificateStatus.VALID, o.Response.certificateStatus);
            Assert.Equal(FascnHex, Org.BouncyCastle.Utilities.Encoders.Hex.ToHexString(o.Response.fascn));
            Assert.Equal(o.Response.fascn, o.Fascn);
            Assert.Equal("VALID", o.ReaderStatus);
        }

        [Fact]
        public void FailedDatabaseCheckIsAnsweredInvalidWithFascn()
        {
            byte[] cert = MakeCert("CN=Card Holder, SERIALNUMBER=" + FascnHex);
            Outcome o = Exchange(Request(PivCertTlv(cert, false)), false, null);

            Assert.False(o.Result);
            Assert.Equal("ValidateVelocityCert failed: Db data is null", o.Error);
            Assert.Equal(CertificateStatus.INVALID, o.Response.certificateStatus);
            Assert.Equal(FascnHex, Org.BouncyCastle.Utilities.Encoders.Hex.ToHexString(o.Response.fascn));
            Assert.False(o.Found);
        }

        [Fact]
        public void CertificateThatInflatesPastACardsObjectIsRefused()
        {
            byte[] cert = MakeCert("CN=Card Holder, SERIALNUMBER=" + FascnHex, 70000);
            Outcome o = Exchange(Request(PivCertTlv(cert, true)), true, null);

            Assert.False(o.Result);
            Assert.Equal("Exception: Decompressed certificate is larger than 65535 bytes", o.Error);
            Assert.Equal(CertificateStatus.INVALID, o.Response.certificateStatus);
        }

        /// <summary>The thread that startClient starts has no database to check the certificate with.</summary>
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void StartClientAnswersUncheckedCertificateInvalid(bool certificateParses)
        {
            byte[] cert = certificateParses ? MakeCert("CN=Card Holder, SERIALNUMBER=" + FascnHex) : new byte[] { 1, 2, 3 };
            byte[] answer = Play(Request(PivCertTlv(cert, false)), accepted => new TCPHandleClient(accepted, false).startClient(accepted, "1"));

            Assert.NotEqual(0, answer.Length);
            Assert.Equal(CertificateStatus.INVALID, ProtoBuf.Serializer.Deserialize<PivCardAuthenticationResponse>(new MemoryStream(answer)).certificateStatus);
        }
    }
}
