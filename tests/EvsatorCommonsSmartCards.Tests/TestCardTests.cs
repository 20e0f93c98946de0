// Builds the card files that the stand-in reader (stubs/PcscCard) answers from: keys, certificates,
// a signed CHUID, printed information, signed fingerprint and facial image CBEFFs and a security
// object; DESFire application files; or the CAC applets' GSC-IS tag and value buffers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using Evsator.Application.Framework;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;

namespace EvsatorCommonsSmartCards.Tests
{
    public class TestCard
    {
        public const string Fascn = "47111234567890100000123456789012";
        public const string Pin = "123456";
        public static readonly byte[] Guid = new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16 };
        public static readonly byte[] PivAtr = { 0x3B, 0x7F, 0x96, 0x00, 0x00, 0x80, 0x31, 0x80, 0x65, 0xB0, 0x85, 0x03, 0x00, 0xEF, 0x12, 0x0F, 0xFF, 0x82, 0x90, 0x00 };
        static readonly SecureRandom random = new SecureRandom();
        static AsymmetricCipherKeyPair signer, pivAuth, cardAuth;
        static X509Certificate signerCert;

        public readonly string Dir;
        public string CardDir { get { return Path.Combine(Dir, "card"); } }
        public string Staged { get { return Path.Combine(Dir, "staged"); } }

        public TestCard()
        {
            Dir = Path.Combine(Path.GetTempPath(), "pcsc-standin-" + System.Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Staged);
            Environment.SetEnvironmentVariable("PCSC_STANDIN_DIR", Dir);
        }

        public void Insert() { Directory.Move(Staged, CardDir); }
        public void Remove() { Directory.Move(CardDir, Staged); }
        public void Write(string name, byte[] data) { File.WriteAllBytes(Path.Combine(Staged, name), data); }

        static AsymmetricCipherKeyPair Rsa(int bits)
        {
            var gen = new RsaKeyPairGenerator();
            gen.Init(new KeyGenerationParameters(random, bits));
            return gen.GenerateKeyPair();
        }

        static X509Certificate Cert(string cn, AsymmetricCipherKeyPair key, byte[] fascn, byte[] guid)
        {
            var gen = new X509V3CertificateGenerator();
            gen.SetSerialNumber(BigInteger.ValueOf(DateTime.Now.Ticks));
            gen.SetIssuerDN(new X509Name("CN=Test Signer"));
            gen.SetSubjectDN(new X509Name("CN=" + cn));
            gen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            gen.SetNotAfter(DateTime.UtcNow.AddYears(1));
            gen.SetPublicKey(key.Public);
            if (fascn != null)
            {
                gen.AddExtension(X509Extensions.SubjectAlternativeName, false, new GeneralNames(new[] {
                    new GeneralName(GeneralName.OtherName, new DerSequence(new DerObjectIdentifier("2.16.840.1.101.3.6.6"), new DerTaggedObject(true, 0, new DerOctetString(fascn)))),
                    new GeneralName(GeneralName.UniformResourceIdentifier, "urn:uuid:" + BitConverter.ToString(guid).Replace("-", "").ToLower().Insert(20, "-").Insert(16, "-").Insert(12, "-").Insert(8, "-")) }));
            }
            return gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", (signer ?? key).Private));
        }

        static byte[] Tlv(int tag, byte[] value)
        {
            var s = new MemoryStream();
            if (tag > 0xff) s.WriteByte((byte)(tag >> 8));
            s.WriteByte((byte)tag);
            int n = value.Length;
            if (n > 255) { s.WriteByte(0x82); s.WriteByte((byte)(n >> 8)); s.WriteByte((byte)n); }
            else if (n > 127) { s.WriteByte(0x81); s.WriteByte((byte)n); }
            else s.WriteByte((byte)n);
            s.Write(value, 0, n);
            return s.ToArray();
        }

        static byte[] Concat(params byte[][] parts)
        {
            var s = new MemoryStream();
            foreach (var p in parts) s.Write(p, 0, p.Length);
            return s.ToArray();
        }

        static byte[] Sign(byte[] data, bool encapsulate, byte[] signedFascn = null)
        {
            var gen = new CmsSignedDataGenerator();
            if (signedFascn == null)
                gen.AddSigner(signer.Private, signerCert, CmsSignedGenerator.DigestSha256);
            else
                gen.AddSigner(signer.Private, signerCert, CmsSignedGenerator.DigestSha256, new Org.BouncyCastle.Asn1.Cms.AttributeTable(new Asn1EncodableVector(
                    new Org.BouncyCastle.Asn1.Cms.Attribute(new DerObjectIdentifier("2.16.840.1.101.3.6.6"), new DerSet(new DerOctetString(signedFascn))))), null);
            gen.AddCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(new[] { signerCert })));
            return gen.Generate(new CmsProcessableByteArray(data), encapsulate).GetEncoded();
        }

        static void Put(byte[] b, int offset, long value, int size)
        {
            for (int i = 0; i < size; i++) b[offset + i] = (byte)(value >> 8 * (size - 1 - i));
        }

        static void PutDate(byte[] b, int offset, DateTime d)
        {
            var v = new[] { d.Year / 100, d.Year % 100, d.Month, d.Day, d.Hour, d.Minute, d.Second, 'Z' };
            for (int i = 0; i < 8; i++) b[offset + i] = (byte)v[i];
        }

        /// <summary>A signed CBEFF: the 88-byte header, the biometric data block and the signature block over both.</summary>
        static byte[] Cbeff(byte[] fascn, int formatType, int biometricType, byte[] bdb)
        {
            var header = new byte[88];
            header[0] = 0x03; header[1] = 0x0D;
            Put(header, 2, bdb.Length, 4);
            Put(header, 8, 0x001B, 2); Put(header, 10, formatType, 2);
            PutDate(header, 12, DateTime.UtcNow.AddDays(-1)); PutDate(header, 20, DateTime.UtcNow.AddDays(-1)); PutDate(header, 28, DateTime.UtcNow.AddYears(2));
            Put(header, 36, biometricType, 3);
            Array.Copy(fascn, 0, header, 59, 25);
            byte[] signature = new byte[0];
            do
            {
                // the signed header holds the signature's length
                Put(header, 6, signature.Length, 2);
                signature = Sign(Concat(header, bdb), false, fascn);
            } while (signature.Length != (header[6] << 8 | header[7]));
            return Concat(header, bdb, signature);
        }

        static byte[] FacialImage(byte[] jpeg)
        {
            var record = new byte[46];
            Encoding.ASCII.GetBytes("FAC\0" + "010\0").CopyTo(record, 0);
            Put(record, 8, record.Length + jpeg.Length, 4);
            Put(record, 12, 1, 2);
            Put(record, 14, 32 + jpeg.Length, 4);
            Put(record, 36, 8, 2); Put(record, 38, 6, 2);
            return Concat(record, jpeg);
        }

        static byte[] Pem(AsymmetricKeyParameter key)
        {
            var text = new StringWriter();
            new PemWriter(text).WriteObject(key);
            return Encoding.ASCII.GetBytes(text.ToString());
        }

        /// <summary>A PIV card; the flags break the CHUID signature, the challenge key or the security object's hash of one container.</summary>
        public void WritePiv(bool badChuidSignature = false, bool wrongAuthKey = false, int badHashOfContainer = 0)
        {
            if (signer == null)
            {
                signer = Rsa(1024);
                signerCert = Cert("Test Signer", signer, null, null);
                pivAuth = Rsa(1024);
                cardAuth = Rsa(2048);
            }
            byte[] fascn = new FascnParser().ConvertToBytes(Fascn);
            var unsigned = Concat(Tlv(0x30, fascn), Tlv(0x34, Guid), Tlv(0x35, Encoding.ASCII.GetBytes(DateTime.Today.AddYears(2).ToString("yyyyMMdd"))));
            byte[] signature = Sign(Concat(unsigned, new byte[] { 0xFE, 0x00 }), false);
            if (badChuidSignature) signature[signature.Length - 5] ^= 0xFF;
            byte[] chuid = Concat(unsigned, Tlv(0x3E, signature), new byte[] { 0xFE, 0x00 });

            var jpeg = new MemoryStream();
            new Bitmap(8, 6).Save(jpeg, ImageFormat.Jpeg);
            byte[] fingerprints = Concat(Tlv(0xBC, Cbeff(fascn, 0x0201, 0x08, Encoding.ASCII.GetBytes("FMR\0 020\0 minutiae"))), new byte[] { 0xFE, 0x00 });
            byte[] facialImage = Concat(Tlv(0xBC, Cbeff(fascn, 0x0501, 0x02, FacialImage(jpeg.ToArray()))), new byte[] { 0xFE, 0x00 });

            var hashes = new Asn1EncodableVector();
            var containers = new[] { chuid, fingerprints, facialImage };
            var ids = new[] { 0x3000, 0x6010, 0x6030 };
            for (int i = 0; i < 3; i++)
            {
                var hash = DigestUtilities.CalculateDigest("SHA-256", containers[i]);
                if (badHashOfContainer == ids[i]) hash[0] ^= 0xFF;
                hashes.Add(new DerSequence(new DerInteger(i + 1), new DerOctetString(hash)));
            }
            var lds = new DerSequence(new DerInteger(0), new AlgorithmIdentifier(NistObjectIdentifiers.IdSha256), new DerSequence(hashes)).GetEncoded();

            Write("atr", PivAtr);
            Write("select_A00000030800001000", new byte[] { 0x61, 0x03, 0x4F, 0x01, 0x00 });
            Write("do_5FC102", Tlv(0x53, chuid));
            Write("do_5FC105", Tlv(0x53, Concat(Tlv(0x70, Cert("PIV Auth", pivAuth, fascn, Guid).GetEncoded()), Tlv(0x71, new byte[1]), new byte[] { 0xFE, 0x00 })));
            Write("do_5FC101", Tlv(0x53, Concat(Tlv(0x70, Cert("Card Auth", cardAuth, fascn, Guid).GetEncoded()), Tlv(0x71, new byte[1]), new byte[] { 0xFE, 0x00 })));
            Write("pindo_5FC109", Tlv(0x53, Concat(Tlv(0x01, Encoding.ASCII.GetBytes("JANE Q DOE")), new byte[] { 0xFE, 0x00 })));
            Write("pindo_5FC103", Tlv(0x53, fingerprints));
            Write("pindo_5FC108", Tlv(0x53, facialImage));
            Write("pindo_5FC106", Tlv(0x53, Concat(Tlv(0xBA, new byte[] { 0x01, 0x30, 0x00, 0x02, 0x60, 0x10, 0x03, 0x60, 0x30 }), Tlv(0xBB, Sign(lds, true)), new byte[] { 0xFE, 0x00 })));
            Write("key_9A.pem", Pem((wrongAuthKey ? Rsa(1024) : pivAuth).Private));
            Write("key_9E.pem", Pem(cardAuth.Private));
            Write("pin", Encoding.ASCII.GetBytes(Pin));
            Write("tries", Encoding.ASCII.GetBytes("3"));
        }

        /// <summary>A DESFire card with the Lenel application: general information and CHUID buffer files.</summary>
        public void WriteDesFire()
        {
            Write("atr", new byte[] { 0x3B, 0x81, 0x80, 0x01, 0x80, 0x80 });
            Directory.CreateDirectory(Path.Combine(Staged, "desfire_16E1EE"));
            Write("desfire_16E1EE/01", Concat(Tlv(0x01, Encoding.ASCII.GetBytes("JANE")), Tlv(0x03, Encoding.ASCII.GetBytes("DOE")), Tlv(0x53, Encoding.ASCII.GetBytes("20301231"))));
            Write("desfire_16E1EE/07", Tlv(0x30, new FascnParser().ConvertToBytes(Fascn)));
        }

        /// <summary>
        /// A CAC card (GSC-IS VM): the CAC applet and its Person Instance applet, whose tag buffer
        /// holds tag and length pairs and value buffer the values, each after a 2-byte
        /// little-endian length that counts the header.
        /// </summary>
        public void WriteCac()
        {
            Write("atr", new byte[] { 0x3B, 0x6B, 0x00, 0x00, 0x80, 0x65, 0xB0, 0x83, 0x01, 0x04, 0x74, 0x83, 0x00, 0x90, 0x00 });
            Write("select_A000000079", new byte[0]);
            Write("select_A0000000790200", new byte[0]);
            var elements = new[] { "\u0001JOHN", "\u0003SMITH", "\u00171234567890", "\u006320301231" };
            var tags = new MemoryStream(); var values = new MemoryStream();
            tags.Write(new byte[2], 0, 2); values.Write(new byte[2], 0, 2);
            foreach (var element in elements)
            {
                tags.WriteByte((byte)element[0]); tags.WriteByte((byte)(element.Length - 1));
                values.Write(Encoding.ASCII.GetBytes(element.Substring(1)), 0, element.Length - 1);
            }
            foreach (var buffer in new[] { tags, values }) { buffer.Position = 0; buffer.Write(BitConverter.GetBytes((ushort)buffer.Length), 0, 2); }
            Write("tbuffer_A0000000790200", tags.ToArray());
            Write("vbuffer_A0000000790200", values.ToArray());
            Write("pin", Encoding.ASCII.GetBytes(Pin));
            Write("tries", Encoding.ASCII.GetBytes("3"));
        }
    }

    public class Session : IAuditSession
    {
        public DateTime StartTime { get; } = DateTime.Now;
        public TwicModes TwicMode { get; set; }
        public string Fascn { get; set; }
        public string ManipulatedFascn { get; set; }
        public string CardHolderName { get; set; }
        public DateTime CardExpiration { get; set; }
        public int PinAttempts { get; set; }
        public DateTime VerificationTime { get; set; }
        public ChuidResults ValidChuid { get; set; } = ChuidResults.NotChecked;
        public BiometricResults BiometricMatch { get; set; }
        public int BiometricFailures { get; set; }
        public MatchTypes MatchType { get; set; }
        public int MatchScore { get; set; }
        public TwicCclResults TwicCclResult { get; set; }
        public PkiResults PkiResult { get; set; }
        public string OperatorUserName { get { return ""; } }
        public string MachineID { get { return ""; } }
        public string SystemID { get { return ""; } }
        public DateTime StopTime { get; set; }
        public AuthenticatedResults AuthenticatedResult { get; set; }
        public string Description { get; set; }
        public string PassageOption { get; set; }
        public PassageResult PassageResult { get; set; }
        public string CsvHeader { get { return ""; } }
        public string Csv { get { return ""; } }
    }

    public class Progress : ISmartcardProgress
    {
        public void BeginCardRetrieval(string openningMessage, int maxIterations) { }
        public void CardRetrievalStep(string message) { }
        public void EndCardRetrieval() { }
    }
}
