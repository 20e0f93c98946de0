/*
 * Reads PIV card containers through PivCardServices, caches their certificates, CHUID and
 * biometric blocks in fields, and runs a chain of authenticity checks on them. SelectContainer
 * turns each read into parsed elements through SetTlvs and stores the pieces later checks need.
 * The Verify methods and InternalAuthenticate assign Container when a field is still null, then
 * read that field. Authenticate runs the checks in a fixed order, and each check throws on
 * failure. Secure messaging is checked by an ephemeral ECDH exchange whose derived key must
 * reproduce the card's cryptogram, and key possession by a challenge. The CHUID and biometric
 * objects are checked by their CMS signatures, and the certificates' alternative names must match
 * the CHUID's identifiers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using log4net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Math.EC;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;

using Evsator.Application.Framework;
using Evsator.Commons.SmartCards;

namespace Evsator.Commons.SmartCards
{
    /// <summary>
    /// A data model for PIV cards that reads the containers defined in the card layout
    /// and verifies the authenticity of the card.
    /// </summary>
    public partial class PivDataModel : BaseDataModel
    {
        private static readonly ILog logger = LogManager.GetLogger(typeof(PivDataModel));

        /// <summary>
        /// The AID to use for this type of card.
        /// </summary>
        public static readonly byte[] PivAid =
        {
            (byte) 0xa0, (byte) 0x00, (byte) 0x00, (byte) 0x03, (byte) 0x08, (byte) 0x00, (byte) 0x00, (byte) 0x10, (byte) 0x00
        };

        /// <summary>
        /// Chooses between the PIV authentication key (reference 0x9A) and the card authentication
        /// key (0x9E). It decides which cached certificate feeds authCertBytes, which container
        /// VerifyCard loads and which key reference receives the challenge. It starts out on the
        /// PIV authentication key.
        /// </summary>
        private bool usePivAuthCert = true;
        /// <summary>
        /// Holds whichever of pivAuthCertBytes or cardAuthCertBytes usePivAuthCert selects.
        /// SelectContainer and the UsePivAuthCert setter keep it in step, while the
        /// AuthenticationCert setter can overwrite it with any bytes.
        /// </summary>
        private byte[] authCertBytes;
        private byte[] pivAuthCertBytes;
        private byte[] cardAuthCertBytes;
        private byte[] digSigCertBytes;
        private byte[] keyManCertBytes;
        private byte[] secureMsgCertBytes;
        /// <summary>
        /// Value of the 0x21 element in the secure messaging signer container. When non-empty,
        /// VerifySecureMessaging treats it as an intermediate CVC between the signer certificate
        /// and the card's own CVC.
        /// </summary>
        private byte[] secureMsgIntermediateCvcBytes;
        /// <summary>
        /// Only the three-argument constructor sets this. VerifySecureMessaging parses it to choose
        /// the curve size and throws when it is null while a secure messaging signer certificate
        /// exists.
        /// </summary>
        private readonly byte[] aptBytes;

        /// <summary>
        /// Caller-set identifiers used as defaults. In VerifyCerts, FASC-N (0x30) and GUID (0x34)
        /// elements of a cached CHUID replace them; in VerifySignature they are replaced only when
        /// one of them is missing. VerifyCerts checks expiration only for presence.
        /// </summary>
        private byte[] fascn;
        private byte[] guid;
        private DateTime? expiration;

        /// <summary>
        /// Value of the CHUID container after its 0x53 wrapper is opened, that is the concatenated
        /// CHUID elements. The CHUID, CBEFF, certificate and secure messaging checks each parse it
        /// again as they need.
        /// </summary>
        private byte[] chuidBytes;
        /// <summary>
        /// Signer certificates found in biometric CMS signatures, keyed by the name passed to
        /// VerifySignature, for example "Fingerprint Signature 1". ExtraCertificates exposes this
        /// dictionary itself, not a copy.
        /// </summary>
        private readonly Dictionary<string, byte[]> extraCerts = new Dictionary<string, byte[]>();
        /// <summary>
        /// Raw value of each container read whose packed ID is in tagToIDMap, keyed by the mapped
        /// 16-bit value. A later read of the same container replaces the entry.
        /// </summary>
        private readonly Dictionary<ushort, byte[]> containerMap = new Dictionary<ushort, byte[]>();

        /// <summary>
        /// Keyed by the container ID bytes read as one big-endian integer, as SelectContainer packs
        /// them.
        /// </summary>
        private static readonly Dictionary<uint, ushort> tagToIDMap = new Dictionary<uint, ushort>();

        /// <summary>
        /// Runs once before the type is first used. The three-byte keys and the short keys 0x7E and
        /// 0x7F61 match how SelectContainer packs IDs of those lengths: ID {0x5F, 0xC1, 0x02} packs
        /// to 0x5FC102 and maps to 0x3000.
        /// </summary>
        static PivDataModel()
        {
            tagToIDMap[0x5FC107] = 0xDB00;
            tagToIDMap[0x5FC102] = 0x3000;
            tagToIDMap[0x5FC105] = 0x0101;
            tagToIDMap[0x5FC103] = 0x6010;
            tagToIDMap[0x5FC106] = 0x9000;
            tagToIDMap[0x5FC108] = 0x6030;
            tagToIDMap[0x5FC109] = 0x3001;
            tagToIDMap[0x5FC10A] = 0x0100;
            tagToIDMap[0x5FC10B] = 0x0102;
            tagToIDMap[0x5FC101] = 0x0500;
            tagToIDMap[0x00007E] = 0x6050;
            tagToIDMap[0x5FC10C] = 0x6060;
            tagToIDMap[0x5FC121] = 0x1015;
            tagToIDMap[0x00007F61] = 0x1016;
            tagToIDMap[0x5FC122] = 0x1017;
            tagToIDMap[0x5FC123] = 0x1018;
        }

        public PivDataModel(ICardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout) { }

        /// <summary>
        /// Chains to the two-argument constructor first, then keeps the given bytes for
        /// VerifySecureMessaging, which needs them to pick the curve size.
        /// </summary>
        public PivDataModel(ICardServices cardServices, CardLayout cardLayout, byte[] aptBytes) : this(cardServices, cardLayout)
        {
            this.aptBytes = aptBytes;
        }

        public bool UsePivAuthCert
        {
            get { return usePivAuthCert; }
            // Switching points authCertBytes at the matching cached certificate. If that
            // certificate has not been read yet, authCertBytes becomes null, and VerifyCard then
            // loads the container again.
            set
            {
                usePivAuthCert = value;
                authCertBytes = usePivAuthCert ? pivAuthCertBytes : cardAuthCertBytes;
            }
        }

        public byte[] AuthenticationCert
        {
            get { return authCertBytes; }
            set { authCertBytes = value; }
        }

        public byte[] PivAuthenticationCert
        {
            get { return pivAuthCertBytes; }
            set { pivAuthCertBytes = value; }
        }

        public byte[] CardAuthenticationCert
        {
            get { return cardAuthCertBytes; }
            set { cardAuthCertBytes = value; }
        }

        public byte[] Chuid
        {
            get { return chuidBytes; }
            set { chuidBytes = value; }
        }

        public byte[] FASCN
        {
            get { return fascn; }
            set { fascn = value; }
        }

        public byte[] GUID
        {
            get { return guid; }
            set { guid = value; }
        }

		public DateTime Expiration
		{
			// Returns default(DateTime) when nothing was set, so callers cannot tell an unset
			// value from that date. VerifyCerts reads the nullable field instead.
			get { return expiration.HasValue ? expiration.Value : new DateTime(); }
			set { expiration = value; }
		}

        protected byte[] fingerprintBytes;

        public byte[] Fingerprint
        {
            get { return fingerprintBytes; }
            set { fingerprintBytes = value; }
        }

        protected byte[] facialImageBytes;

        public byte[] Photo
        {
            get { return facialImageBytes; }
            set { facialImageBytes = value; }
        }

        /// <summary>
        /// Filled by SelectContainer from the opened 0x53 value of the container named "Security
        /// Object".
        /// </summary>
        protected byte[] securityObjectBytes;

        /// <summary>
        /// Every path leaves Tlvs set: empty after a failed read, otherwise the parsed and possibly
        /// unwrapped content. Fields are only written for containers whose names appear in the
        /// comparisons below.
        /// </summary>
        protected override void SelectContainer(Container container)
        {
            TransmitResult result = GetPivCardServices().GetData(container.ID);

            // A failed read clears Tlvs, so no element of the previously selected container stays
            // visible. Only the wrong-class status is raised as an ApduException; any other
            // failing status just returns.
            if (!result.Response.IsSuccess)
            {
                logger.DebugFormat("Could not read {0} container.", container.Name);
                SetTlvs(new List<Tlv>());

                if (result.Response.ReturnCode == ApduReturnCodes.WRONG_CLASS)
                {
                    throw new ApduException("Could not get data from card due to wrong class", result.Response);
                }

                return;
            }

            MemoryStream stream = new MemoryStream();
            stream.Write(result.Response.ResponseMessage, 0, result.Response.ResponseMessage.Length);

            // Responses arrive in chunks. While the status says more data is waiting, GetResponse
            // is asked for RemainingBytes more and each chunk is appended, so resultBytes ends up
            // holding the whole object.
            while (result.Response.ReturnCode == ApduReturnCodes.MORE_DATA)
            {
                result = GetPivCardServices().GetResponse(result.Response.RemainingBytes);

                stream.Write(result.Response.ResponseMessage, 0, result.Response.ResponseMessage.Length);
            }

            byte[] resultBytes = stream.ToArray();
            if (logger.IsDebugEnabled)
            {
                logger.DebugFormat("{0} TLV data: {1}", container.Name, Utilities.ToHexString(resultBytes));
            }
            SetTlvs(new BerTlvParser().Parse(resultBytes));

            // Only a single top-level wrapper counts: tag 0x53, or tag 0x7E, which UseGlobalPin
            // reads from the discovery object, and its value must be non-empty. Any other shape
            // keeps the raw parse and caches nothing by name.
            if (Tlvs.Count == 1 && (Tlvs[0].Tag == 0x53 || Tlvs[0].Tag == 0x7e) && Tlvs[0].Value != null
                    && Tlvs[0].Value.Length > 0)
            {
                // The name-keyed fields receive the wrapper's inner value before it is parsed
                // further below, so they hold the complete element sequence.
                if (container.Name == "CHUID")
                {
                    chuidBytes = Tlvs[0].Value;
                }
                else if (container.Name == "Card Holder Fingerprints")
                {
                    fingerprintBytes = Tlvs[0].Value;
                }
                else if (container.Name == "Card Holder Facial Image")
                {
                    facialImageBytes = Tlvs[0].Value;
                }
                else if (container.Name == "Security Object")
                {
                    securityObjectBytes = Tlvs[0].Value;
                }

                // Packs the container ID big-endian: {0x5F, 0xC1, 0x07} gives 0x5F<<16 | 0xC1<<8 |
                // 0x07 = 0x5FC107. An ID longer than four bytes would shift its first bytes out of
                // the 32-bit value.
                uint tag = 0;
                for (int i = 0; i < container.ID.Length; i++)
                {
                    tag |= (uint)container.ID[i] << ((container.ID.Length - 1 - i) * 8);
                }
                if (tagToIDMap.ContainsKey(tag))
                {
                    containerMap[tagToIDMap[tag]] = Tlvs[0].Value;
                }

                // Only the 0x53 wrapper is opened. The BER parser is tried first, and if it throws
                // ArgumentException the value is parsed again with the simple TLV parser. A 0x7E
                // value stays as one element, so UseGlobalPin can read its last two bytes.
                if (Tlvs[0].Tag == 0x53)
                {
                    try
                    {
                        SetTlvs(new BerTlvParser().Parse(Tlvs[0].Value));
                    }
                    catch (ArgumentException) { SetTlvs(new SimpleTlvParser().Parse(Tlvs[0].Value)); }
                }
                // The whole CHUID value is appended twice, under the tags 0 and 1, so readers of
                // Tlvs find the full CHUID next to its separate elements.
                if (container.Name == "CHUID")
                {
                    List<Tlv> newTlvs = new List<Tlv>(Tlvs);
                    newTlvs.Add(new Tlv(0, chuidBytes));
                    newTlvs.Add(new Tlv(1, chuidBytes));
                    SetTlvs(newTlvs);
                }
            }

            // Scans the current elements for the certificate (0x70), the certificate info byte
            // (0x71) and the 0x21 value. When a tag occurs more than once, the last occurrence
            // wins.
            byte[] certificate = null, info = null, signature = null;

            foreach (Tlv tlv in Tlvs)
            {
                if (tlv.Tag == 0x70)
                {
                    certificate = tlv.Value;
                }
                else if (tlv.Tag == 0x71)
                {
                    info = tlv.Value;
                }
                else if (tlv.Tag == 0x21)
                {
                    signature = tlv.Value;
                }
            }

            // A certificate of zero or one byte is treated as absent: nothing is cached and Tlvs
            // is cleared.
            if (certificate != null && certificate.Length <= 1)
            {
                certificate = null;
                SetTlvs(new List<Tlv>());
            }
            else if (certificate != null && certificate.Length > 0 && info != null && info.Length > 0 &&
                (info[0] & 0x01) == 0x01) // Certificate is compressed
            {
                // Bit 0 of the first info byte marks a gzip-compressed certificate; other bits are
                // ignored. The rebuilt list puts the inflated certificate first, followed by every
                // element after index 0 of the old list.
                logger.Debug("Decompressing certificate data...");

                try
                {
                    MemoryStream outputBytes = new MemoryStream();
                    using (GZipStream input = new GZipStream(new MemoryStream(certificate), CompressionMode.Decompress))
                    {
                        byte[] buffer = new byte[4096];
                        int read = buffer.Length;
                        // Reading stops the first time Read returns fewer bytes than the buffer
                        // holds, including 0 at the end of the stream.
                        while (read == buffer.Length)
                        {
                            read = input.Read(buffer, 0, buffer.Length);
                            if (read > 0)
                            {
                                outputBytes.Write(buffer, 0, read);
                            }
                        }
                    }

                    List<Tlv> newTlvs = new List<Tlv>();
                    newTlvs.Add(new Tlv(0x70, outputBytes.ToArray()));
                    certificate = newTlvs[0].Value;

                    logger.DebugFormat("Decompressed certificate data: {0}", Utilities.ToHexString(newTlvs[0].Value));

                    for (int i = 1; i < Tlvs.Count; i++)
                    {
                        newTlvs.Add(Tlvs[i]);
                    }
                    SetTlvs(newTlvs);
                }
                catch (Exception)
                {
                    // After a decompression error, Tlvs is left as it was and certificate still
                    // holds the compressed bytes, which the switch below caches unchanged.
                    logger.WarnFormat("Certificate is compressed but does not appear to contain valid GZip data.");
                }
            }

            if (certificate != null)
            {
                // Caches the certificate under the name of the currently selected container. An
                // authentication certificate also updates authCertBytes when usePivAuthCert
                // selects it, and the secure messaging signer stores the 0x21 value alongside.
                // Names not listed cache nothing.
                switch (Container.Name)
                {
                    case "X.509 Certificate for PIV Authentication":
                        pivAuthCertBytes = certificate;
                        if (usePivAuthCert)
                        {
                            authCertBytes = certificate;
                        }
                        break;
                    case "X.509 Certificate for Card Authentication":
                        cardAuthCertBytes = certificate;
                        if (!usePivAuthCert)
                        {
                            authCertBytes = certificate;
                        }
                        break;
                    case "X.509 Certificate for Digital Signature":
                        digSigCertBytes = certificate;
                        break;
                    case "X.509 Certificate for Key Management":
                        keyManCertBytes = certificate;
                        break;
                    case "Secure Messaging Certificate Signer":
                        secureMsgCertBytes = certificate;
                        secureMsgIntermediateCvcBytes = signature;
                        break;
                }
            }
        }

        /// <summary>
        /// Uses the discovery object to determine if the global PIN has to be used.
        /// </summary>
        public bool UseGlobalPin
        {
            // Assigning Container reads the discovery object, so each call of this getter replaces
            // Tlvs with that object's elements. Only a single 0x7E element of at least 12 bytes is
            // examined; its last two bytes must be exactly the pair below, and anything else
            // yields false.
            get
            {
                bool useGlobalPin = false;
                this.Container = CardLayout.GetContainerByName("Discovery Object");
                if (Tlvs.Count == 1 && Tlvs[0].Tag == 0x7e && Tlvs[0].Value != null && Tlvs[0].Value.Length >= 12)
                {
                    // Check if the discovery object says the card is using the global PIN
                    byte p15 = Tlvs[0].Value[Tlvs[0].Value.Length - 2]; // 0x60
                    byte p16 = Tlvs[0].Value[Tlvs[0].Value.Length - 1]; // 0x20
                    useGlobalPin = (p15 == 0x60 && p16 == 0x20);
                }

                logger.DebugFormat("Use global PIN: {0}", useGlobalPin);
                return useGlobalPin;
            }
        }

        /// <summary>
        /// Returns -1 when the card accepts the PIN, otherwise the remaining retry count from the
        /// card's status. The limit applies to the character count, and a null key fails at this
        /// length check.
        /// </summary>
        public override int Unlock(string key)
        {
            if (key.Length > 8)
            {
                throw new ArgumentException("PIN can only be 8 characters.");
            }

            // Encodes as ASCII, so characters outside that range become '?', and pads with 0xFF to
            // exactly 8 bytes: "1234" becomes 31 32 33 34 FF FF FF FF.
            byte[] pin = new ASCIIEncoding().GetBytes(key);

            if (pin.Length < 8)
            {
                MemoryStream newPin = new MemoryStream();
                newPin.Write(pin, 0, pin.Length);
                for (int i = pin.Length; i < 8; i++)
                {
                    newPin.WriteByte(0xff);
                }
                pin = newPin.ToArray();
            }
            // Reads UseGlobalPin first, which selects the discovery object again. The padded PIN
            // then goes to the global or the user PIN verification.
            ApduResponse verifyResponse = UseGlobalPin ? GetPivCardServices().VerifyPIN(pin) : GetPivCardServices().VerifyUserPIN(pin);

            return verifyResponse.IsSuccess ? -1 : (int)verifyResponse.RemainingTries;
        }

        /// <summary>
        /// Casts the inherited services. Card services of any other type make this throw
        /// InvalidCastException.
        /// </summary>
        private PivCardServices GetPivCardServices()
        {
            return (PivCardServices)CardServices;
        }

        /// <summary>
        /// Each step throws on failure, so the order decides which problem is reported first, and a
        /// later check runs only after all earlier ones passed. VerifySecureMessaging returns
        /// quietly when the card has no secure messaging signer certificate.
        /// </summary>
        public override void Authenticate()
        {
            logger.Debug("Authenticating card...");

            VerifySecureMessaging();
            VerifyCard();
            VerifyChuid();
            VerifyCerts();
            VerifyFingerprints();
            VerifyFacialImage();
            VerifySecurityObject();

            logger.Debug("Full card authenticity check passed.");
        }

        public override IDictionary<string, byte[]> ExtraCertificates
        {
            get { return extraCerts; }
        }

        public void VerifyCard()
        {
            logger.Debug("Verifying card...");

            // Authentication
            if (authCertBytes == null)
            {
                logger.Debug("Haven't cached the auth. cert. yet.");

                // Loads the certificate container that usePivAuthCert selects. SelectContainer
                // then sets authCertBytes if that container holds a certificate, and the check
                // below turns a certificate that is still missing or empty into an exception.
                Container = CardLayout.GetContainerByName(usePivAuthCert ? "X.509 Certificate for PIV Authentication" : "X.509 Certificate for Card Authentication");
            }
            if (authCertBytes == null || authCertBytes.Length == 0)
            {
                throw new Exception("No authentication certificate data was found on the card.");
            }

            // The certificate is parsed twice: by BouncyCastle for the public key parameters, and
            // by the .NET class only for the key algorithm OID string used in the switch.
            X509Certificate cert = new X509CertificateParser().ReadCertificate(authCertBytes);

            byte[] challengeBytes;

            string keyAlg = new System.Security.Cryptography.X509Certificates.X509Certificate(authCertBytes).GetKeyAlgorithm();
            byte alg;
            switch (keyAlg)
            {
                case "1.2.840.113549.1.1.1": // RSA
                    // The challenge is as long as the key. A 2048-bit modulus gives 256 bytes, and
                    // a P-256 field of 256 bits gives 32 bytes. Any RSA size other than 1024 is
                    // sent as the 2048 algorithm, and any EC field other than 256 as the 384
                    // algorithm.
                    int bitSize = ((RsaKeyParameters)cert.GetPublicKey()).Modulus.BitLength;

                    alg = bitSize == 1024 ? (byte)GscisCoreCardServices.Algorithms.ALG_RSA_1024 : (byte)GscisCoreCardServices.Algorithms.ALG_RSA_2048;
                    challengeBytes = new byte[bitSize / 8];
                    break;
                case "1.2.840.10045.2.1": // ECDSA
                    int fieldSize = ((ECPublicKeyParameters)cert.GetPublicKey()).Q.Curve.FieldSize;
                    alg = fieldSize == 256 ? (byte)GscisCoreCardServices.Algorithms.ALG_ECC_256 : (byte)GscisCoreCardServices.Algorithms.ALG_ECC_384;
                    challengeBytes = new byte[fieldSize / 8];
                    break;
                default:
                    string error = "Unsupported public key algorithm: " + keyAlg;
                    logger.ErrorFormat(error);
                    throw new ApplicationException(error);
            }

            // A new random challenge is drawn on every call, so each response is checked against
            // fresh data.
            new SecureRandom().NextBytes(challengeBytes);
            // The first byte is zeroed so we don't have to worry about manipulating the public key.
            challengeBytes[0] = 0;

            // Key reference 0x9A matches the PIV authentication certificate and 0x9E the card
            // authentication certificate loaded above. The card's response is then checked against
            // that certificate's public key.
            byte[] responseBytes = InternalAuthenticate((GscisCoreCardServices.Algorithms)alg,
                    usePivAuthCert ? (byte) 0x9a : (byte) 0x9e, challengeBytes);

            VerifyChallenge(cert, challengeBytes, responseBytes);
        }

        /// <summary>
        /// Runs an ephemeral EC key agreement with the card's secure messaging key and checks the
        /// card's CVC chain up to the signer certificate. It derives keys with a counter-mode hash
        /// KDF and compares an AES-CMAC over the exchanged data with the card's cryptogram. It only
        /// verifies: the derived keys are dropped when the method returns.
        /// </summary>
        public void VerifySecureMessaging()
        {
            logger.Debug("Verifying Secure Messaging...");
            if (secureMsgCertBytes == null)
            {
                logger.Debug("Haven't cached the secure messaging cert yet (it may not be present but let's double check).");

                // Loading the container is the only chance for the field to be filled here. If it
                // is still null afterwards, the card is taken to lack secure messaging and the
                // method returns without error.
                Container = CardLayout.GetContainerByName("Secure Messaging Certificate Signer");
                if (secureMsgCertBytes == null)
                {
                    logger.Debug("Secure messaging is not supported on this card, nothing to do here.");
                    return;
                }
            }

            if (aptBytes == null)
            {
                throw new Exception("No APT data");
            }

            // Walks three levels of the APT bytes. In each top-level element, each 0xAC child is
            // searched for a 0x80 element whose first byte picks the curve: 0x27 gives P-256 and
            // any other value P-384. With several matches the last one wins.
            int keySize = 0;
            foreach (Tlv tlv in TlvParser.Parse(aptBytes))
            {
                foreach (Tlv child in TlvParser.Parse(tlv.Value))
                {
                    if (child.Tag == 0xac)
                    {
                        foreach (Tlv grandChild in TlvParser.Parse(child.Value))
                        {
                            if (grandChild.Tag == 0x80)
                            {
                                // 0x27 or 0x2E
                                keySize = grandChild.Value[0] == 0x27 ? 256 : 384;
                            }
                        }
                    }
                }
            }
            if (keySize == 0)
            {
                throw new Exception("No Secure Messaging algorithm identifier found");
            }

            // Generate new key-pair
            ECKeyPairGenerator generator = new ECKeyPairGenerator();
            // Given only a strength, BouncyCastle's EC generator picks a named curve. 256 and 384
            // give P-256 and P-384, the same curves that Cvc.GetPublicKeyParameters uses for the
            // card's key.
            generator.Init(new KeyGenerationParameters(new SecureRandom(), keySize));
            AsymmetricCipherKeyPair kp = generator.GenerateKeyPair();

            ECPublicKeyParameters kCard = (ECPublicKeyParameters)kp.Public;

            // Builds the uncompressed point 0x04 || X || Y. GetEncoded returns fixed-length
            // coordinates, so the point is 1 + 32 + 32 = 65 bytes for P-256 and 97 bytes for
            // P-384.
            byte[] X = kCard.Q.Normalize().XCoord.GetEncoded();
            byte[] Y = kCard.Q.Normalize().YCoord.GetEncoded();

            MemoryStream kCardStream = new MemoryStream();
            kCardStream.WriteByte(0x04);
            kCardStream.Write(X, 0, X.Length);
            kCardStream.Write(Y, 0, Y.Length);
            byte[] kCardBytes = kCardStream.ToArray();

            // Fixed eight-byte value that appears unchanged in the authentication data, the KDF
            // shared info and the CMAC input. The card's cryptogram matches only if all three uses
            // agree.
            byte[] eswDevauth = new byte[] {0x55, 0x21, 0x99, 0x12, 0x21, 0xfe, 0xef, 0x00};

            // Authentication data is 0x00, the eight fixed bytes and the point: 1 + 8 + 65 = 74
            // bytes for P-256. It is sent with key reference 0x04 and the P-256 or P-384
            // algorithm.
            MemoryStream authBytes = new MemoryStream();
            authBytes.WriteByte(0x00);
            authBytes.Write(eswDevauth, 0, eswDevauth.Length);
            authBytes.Write(kCardBytes, 0, kCardBytes.Length);
            byte[] authDataBytes = authBytes.ToArray();

            logger.DebugFormat("Establishing Secure Messaging using P-{0}", keySize);
            byte[] secureMdgResponse = InternalAuthenticate(keySize == 256 ? GscisCoreCardServices.Algorithms.P256 : GscisCoreCardServices.Algorithms.P384, 0x04, authDataBytes);

            // Splits the response into CBicc (1 byte), Nicc (16 bytes for P-256, 24 for P-384), a
            // 16-byte cryptogram, and the card's CVC in the rest. For P-256 the CVC starts at
            // offset 33. A response shorter than 1 + Nicc + 16 bytes gives a negative array size
            // and throws.
            byte CBicc = secureMdgResponse[0];
            byte[] Nicc = new byte[keySize == 256 ? 16 : 24];
            byte[] CryptoGramicc = new byte[16];
            byte[] Cicc = new byte[secureMdgResponse.Length - Nicc.Length - CryptoGramicc.Length - 1];

            Array.Copy(secureMdgResponse, 1, Nicc, 0, Nicc.Length);
            Array.Copy(secureMdgResponse, 1 + Nicc.Length, CryptoGramicc, 0, CryptoGramicc.Length);
            Array.Copy(secureMdgResponse, 1 + Nicc.Length + CryptoGramicc.Length, Cicc, 0, Cicc.Length);

            if (logger.IsDebugEnabled)
            {
                logger.DebugFormat("Secure Messaging response data:");
                logger.DebugFormat(" - CBicc ........... : {0}", Utilities.ToHexString(CBicc));
                logger.DebugFormat(" - Nicc ............ : {0}", Utilities.ToHexString(Nicc));
                logger.DebugFormat(" - CryptoGramicc ... : {0}", Utilities.ToHexString(CryptoGramicc));
                logger.DebugFormat(" - Cicc ............ : {0}", Utilities.ToHexString(Cicc));
            }

            // Only a CBicc of zero is accepted. The same byte is later written into the KDF shared
            // info.
            if (CBicc != 0)
            {
                throw new Exception("Invalid CBicc");
            }

            X509Certificate secureMsgCert = new X509CertificateParser().ReadCertificate(secureMsgCertBytes);

            Cvc cicc = new Cvc(Cicc, keySize);
            // The signer ID comes from the certificate's subject key identifier. The extension
            // value holds a DER OCTET STRING, so its first two bytes (tag and length) are skipped
            // and the next eight are kept. An encoding shorter than 10 bytes makes Array.Copy
            // throw.
            Asn1OctetString extValue = secureMsgCert.GetExtensionValue(X509Extensions.SubjectKeyIdentifier);
            if (extValue == null)
            {
                throw new Exception("Secure messaging content signer doesn't contain subjectKeyIdentifier");
            }
            byte[] signerID = extValue.GetOctets();
            byte[] rightSignerID = new byte[8];
            Array.Copy(signerID, 2, rightSignerID, 0, rightSignerID.Length);
            signerID = rightSignerID;

            // With an intermediate CVC the chain is signer certificate, then intermediate, then
            // card CVC. The intermediate must be signed by the certificate and name its subject
            // key identifier as issuer. The card CVC must be signed by the intermediate's key, and
            // the intermediate's subject ID must be the first 8 bytes of the SHA-1 of its own
            // public key element.
            if (secureMsgIntermediateCvcBytes != null && secureMsgIntermediateCvcBytes.Length > 0)
            {
                Cvc currentSignature = new Cvc(secureMsgIntermediateCvcBytes, keySize);
                ISigner verifySigner = SignerUtilities.GetSigner(currentSignature.SignatureAlgorithmID);
                verifySigner.Init(false, secureMsgCert.GetPublicKey());
                verifySigner.BlockUpdate(currentSignature.NoSignature, 0, currentSignature.NoSignature.Length);
                if (!verifySigner.VerifySignature(currentSignature.Signature))
                {
                    throw new Exception("Intermediate CVC signature failed");
                }
                if (!Cvc.AreEqual(currentSignature.IssuerID, signerID))
                {
                    throw new Exception("Intermediate CVC issuer ID does not match signer");
                }

                verifySigner = SignerUtilities.GetSigner(cicc.SignatureAlgorithmID);
                verifySigner.Init(false, currentSignature.GetPublicKeyParameters());
                verifySigner.BlockUpdate(cicc.NoSignature, 0, cicc.NoSignature.Length);
                if (!verifySigner.VerifySignature(cicc.Signature))
                {
                    throw new Exception("CVC signature failed");
                }

                // PublicKey is the intermediate's public key content with the 0x06 curve OID
                // removed by StripCvc. The hash therefore covers the remaining elements, such as
                // the 0x86 point with its tag and length bytes.
                byte[] currentCHR = DigestUtilities.DoFinal(new Sha1Digest(), currentSignature.PublicKey);
                rightSignerID = new byte[8];
                Array.Copy(currentCHR, 0, rightSignerID, 0, rightSignerID.Length);
                if (!Cvc.AreEqual(rightSignerID, currentSignature.SubjectID))
                {
                    throw new Exception("Intermediate CVC subject ID does not match");
                }
            }
            else
            {
                // Without an intermediate, the card CVC must be signed directly by the signer
                // certificate's key and must name its subject key identifier as issuer.
                ISigner verifySigner = SignerUtilities.GetSigner(cicc.SignatureAlgorithmID);
                verifySigner.Init(false, secureMsgCert.GetPublicKey());
                verifySigner.BlockUpdate(cicc.NoSignature, 0, cicc.NoSignature.Length);
                if (!verifySigner.VerifySignature(cicc.Signature))
                {
                    throw new Exception("CVC signature failed");
                }

                if (!Cvc.AreEqual(cicc.IssuerID, signerID))
                {
                    throw new Exception("CVC issuer ID does not match signer");
                }
            }

            // When a CHUID is cached, its GUID element (0x34) must equal the card CVC's subject ID
            // byte for byte. With no cached CHUID, or no GUID in it, this check is skipped; inside
            // Authenticate it applies only if the CHUID was read or set before.
            if (chuidBytes != null)
            {
                byte[] guidBytes = null;
                foreach (Tlv tlv in new BerTlvParser().Parse(chuidBytes))
                {
                    byte tag = tlv.Tag;
                    if (tag == 0x34) // GUID
                    {
                        guidBytes = tlv.Value;
                    }
                }
                if (guidBytes != null && !Cvc.AreEqual(guidBytes, cicc.SubjectID))
                {
                    throw new Exception("CVC subject ID does not match GUID");
                }
            }

            // Both the KDF shared info and the CMAC input use the first 8 bytes of the SHA-256 of
            // the card's CVC bytes exactly as received, not the stripped form.
            byte[] cardSvrNameHash = DigestUtilities.DoFinal(new Sha256Digest(), Cicc);
            byte[] subjAltNames = new byte[8];
            Array.Copy(cardSvrNameHash, 0, subjAltNames, 0, subjAltNames.Length);

            if (cicc.GetPublicKeyParameters() == null)
            {
                throw new Exception("No public key in Cicc");
            }

            // Calculate common shared secret
            IBasicAgreement ecka = AgreementUtilities.GetBasicAgreement("ECDHC");
            // ECDH with cofactor between the ephemeral private key and the card CVC's key. The
            // secret is left-padded to the field size (32 or 48 bytes), so leading zero bytes are
            // kept.
            ecka.Init(kp.Private);
            byte[] KicKic = Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(ecka.GetFieldSize(), ecka.CalculateAgreement(cicc.GetPublicKeyParameters()));

            // Shared info in order: mode 0x04, four algorithm bytes, MAC byte 0x08, the 8 fixed
            // bytes, 0x01 0x00 0x10 and 16 point bytes after the 0x04, 0x08 and the 8-byte nonce,
            // the Nicc length and Nicc, then 0x01 and CBicc. For P-256 that is
            // 1+4+1+8+3+16+1+8+1+16+2 = 61 bytes, and 69 for P-384.
            MemoryStream KDFSharedInfo = new MemoryStream();
            KDFSharedInfo.WriteByte(0x04); // Key derivation mode
            KDFSharedInfo.WriteByte(keySize == 256 ? (byte)0x09 : (byte)0x0d); // Encyption algorithm length (9=AES128, d=AES192/AES256)
            KDFSharedInfo.WriteByte(keySize == 256 ? (byte)0x09 : (byte)0x0d); // ..copy 2 - Encyption algorithm length (9=AES128, d=AES192/AES256)
            KDFSharedInfo.WriteByte(keySize == 256 ? (byte)0x09 : (byte)0x0d); // ..copy 3 - Encyption algorithm length (9=AES128, d=AES192/AES256)
            KDFSharedInfo.WriteByte(keySize == 256 ? (byte)0x09 : (byte)0x0d); // ..copy 4 - Encyption algorithm length (9=AES128, d=AES192/AES256)
            KDFSharedInfo.WriteByte(0x08); // MAC algorithm = 8
            KDFSharedInfo.Write(eswDevauth, 0, eswDevauth.Length);
            KDFSharedInfo.WriteByte(0x01); // Capdu IV
            KDFSharedInfo.WriteByte(0x00);
            KDFSharedInfo.WriteByte(0x10); // IV length follows
            KDFSharedInfo.Write(kCardBytes, 1, 16); // CapduIV = 16 bytes from the generated public key
            KDFSharedInfo.WriteByte(0x08); // SubjAltNames length
            KDFSharedInfo.Write(subjAltNames, 0, subjAltNames.Length);   // CardSvrNameNonce = 8 bytes from SHA-256
            KDFSharedInfo.WriteByte(keySize == 256 ? (byte) 0x10 : (byte) 0x18 );    // Nicc length
            KDFSharedInfo.Write(Nicc, 0, Nicc.Length);  // Nicc from InternalAuthenticate response
            KDFSharedInfo.WriteByte(0x01); // CBicc
            KDFSharedInfo.WriteByte(CBicc); // ..0x00
            byte[] KDFSharedInfoBytes = KDFSharedInfo.ToArray();

            // NIST SP 800-56A concatenation KDF
            IDigest hash = keySize == 256 ? (IDigest)new Sha256Digest() : new Sha384Digest();
            // Reserves 64 bytes of key data for P-256 and 128 for P-384, and produces three hash
            // blocks; for P-384 the copies fill 48 + 48 + 32 = 128 bytes. Only the first 16 or 32
            // bytes feed the CMAC below, and both lie inside the first hash block.
            byte[] keyData = new byte[keySize == 256 ? 64 : 128];

            int dCounter = 1;
            int bytesLeft = keyData.Length;

            byte[] K = new byte[hash.GetDigestSize()];
            int K_len = K.Length;
            int totalLen = 0;

            // Each pass hashes counter || shared secret || shared info. BouncyCastle's DoFinal
            // resets the digest, so the next pass starts from an empty state with the counter one
            // higher.
            for (int i = 0; i < 3; i++)
            {
                // The counter is a 4-byte big-endian integer
                byte[] dHex = System.BitConverter.GetBytes(dCounter++);
                Array.Reverse(dHex);
    
                hash.BlockUpdate(dHex, 0, dHex.Length);
                hash.BlockUpdate(KicKic, 0, KicKic.Length);
                hash.BlockUpdate(KDFSharedInfoBytes, 0, KDFSharedInfoBytes.Length);

                hash.DoFinal(K, 0);
                if (bytesLeft > K_len)
                {
                    Array.Copy(K, 0, keyData, totalLen, K_len);
                    totalLen += K_len;
                    bytesLeft -= K_len;
                }
                else
                {
                    Array.Copy(K, 0, keyData, totalLen, bytesLeft);
                }
            }

            // Fixed six-byte prefix of the CMAC input. The input continues with the same 8-byte
            // nonce, the 8 fixed bytes and the ephemeral point without its leading 0x04.
            byte[] FK = new byte[] { 0x4b, 0x43, 0x5f, 0x31, 0x5f, 0x56 };
            MemoryStream FKData = new MemoryStream();

            FKData.Write(FK, 0, FK.Length); // 0x4b, 0x43, 0x5f, 0x31,0x5f, 0x56
            FKData.Write(subjAltNames, 0, subjAltNames.Length); // same as in our KDF, CardSvrNameNonce, 8 bytes
            FKData.Write(eswDevauth, 0, eswDevauth.Length);
            FKData.Write(kCardBytes, 1, kCardBytes.Length - 1); // From generated key-pair..
            byte[] FKBytes = FKData.ToArray();

            // AES-CMAC keyed with the first 16 bytes of keyData for P-256 and the first 32 for
            // P-384. The 16-byte MAC must equal the card's cryptogram byte for byte, otherwise the
            // card did not derive the same secret.
            byte[] cmac = MacUtilities.CalculateMac("AESCMAC", new KeyParameter(keyData, 0, keySize == 256 ? 16 : 32), FKBytes);

            if (CryptoGramicc.Length != cmac.Length)
            {
                throw new Exception("Secure messaging cryptograms do not match");
            }
            for (int i = 0; i < CryptoGramicc.Length; i++)
            {
                if (CryptoGramicc[i] != cmac[i])
                {
                    throw new Exception("Secure messaging cryptograms do not match");
                }
            }
            logger.Debug("Secure Messaging authenticated.");
        }

		/// <summary>
		/// Sends challengeBytes to one of four key references: 0x9A (PIV authentication), 0x9D (key
		/// management), 0x9C (digital signature) or 0x9E (card authentication). The matching
		/// certificate container is loaded first when its certificate is not cached, and the
		/// algorithm byte is taken from that certificate's key, as in VerifyCard. Any other
		/// reference throws ArgumentException.
		/// </summary>
		public byte[] InternalAuthenticate(byte keyIdentifier, byte[] challengeBytes)
		{
			byte[] derEncodedCert;
			switch (keyIdentifier)
			{
				case 0x9a:
					if (pivAuthCertBytes == null)
					{
						Container = CardLayout.GetContainerByName("X.509 Certificate for PIV Authentication");
					}
					derEncodedCert = pivAuthCertBytes;
					break;
				case 0x9d:
					if (keyManCertBytes == null)
					{
						Container = CardLayout.GetContainerByName("X.509 Certificate for Key Management");
					}
					derEncodedCert = keyManCertBytes;
					break;
				case 0x9c:
					if (digSigCertBytes == null)
					{
						Container = CardLayout.GetContainerByName("X.509 Certificate for Digital Signature");
					}
					derEncodedCert = digSigCertBytes;
					break;
				case 0x9e:
					if (cardAuthCertBytes == null)
					{
						Container = CardLayout.GetContainerByName("X.509 Certificate for Card Authentication");
					}
					derEncodedCert = cardAuthCertBytes;
					break;
				default:
					throw new ArgumentException("Invalid key identifier: " + keyIdentifier.ToString("X2"));
			}

			// A certificate that is missing even after loading, or empty, stops the call here
			// before anything is sent to the card.
			if (derEncodedCert == null || derEncodedCert.Length == 0)
			{
				throw new Exception("No certificate data was found on the card for key " + keyIdentifier.ToString("X2"));
			}

			X509Certificate cert = new X509CertificateParser().ReadCertificate(derEncodedCert);

			string keyAlg = new System.Security.Cryptography.X509Certificates.X509Certificate(derEncodedCert).GetKeyAlgorithm();

			byte keyAlgId;
			switch (keyAlg)
			{
				case "1.2.840.113549.1.1.1": // RSA
					int bitSize = ((RsaKeyParameters)cert.GetPublicKey()).Modulus.BitLength;
					keyAlgId = bitSize == 1024 ? (byte)GscisCoreCardServices.Algorithms.ALG_RSA_1024 : (byte)GscisCoreCardServices.Algorithms.ALG_RSA_2048;
					break;
				case "1.2.840.10045.2.1": // ECDSA
					int fieldSize = ((ECPublicKeyParameters)cert.GetPublicKey()).Q.Curve.FieldSize;
					keyAlgId = fieldSize == 256 ? (byte)GscisCoreCardServices.Algorithms.ALG_ECC_256 : (byte)GscisCoreCardServices.Algorithms.ALG_ECC_384;
					break;
				default:
					string error = "Unsupported public key algorithm: " + keyAlg;
					logger.ErrorFormat(error);
					throw new ApplicationException(error);
			}

			return InternalAuthenticate((GscisCoreCardServices.Algorithms)keyAlgId, keyIdentifier, challengeBytes);
		}

		/// <summary>
		/// Sends GENERAL AUTHENTICATE and joins chained response chunks the same way
		/// SelectContainer does. It returns the value of the first 0x82 element nested in the
		/// single top-level element. A failing status, more than one top-level element, or no 0x82
		/// inside raises an exception.
		/// </summary>
		private byte[] InternalAuthenticate(GscisCoreCardServices.Algorithms algorithm, byte keyIdentifier, byte[] challengeBytes)
		{
			ApduResponse response = GetPivCardServices().InternalAuthenticate(algorithm, keyIdentifier, challengeBytes).Response;
			if (!response.IsSuccess)
			{
				throw new ApduException("Unable to perform GENERAL AUTHENTICATE with card.", response);
			}

			MemoryStream stream = new MemoryStream();
			stream.Write(response.ResponseMessage, 0, response.ResponseMessage.Length);

			while (response.ReturnCode == ApduReturnCodes.MORE_DATA)
			{
				response = GetPivCardServices().GetResponse(response.RemainingBytes).Response;
				stream.Write(response.ResponseMessage, 0, response.ResponseMessage.Length);
			}

			byte[] resultBytes = stream.ToArray();

			logger.DebugFormat("Authentication response bytes: {0}", Utilities.ToHexString(resultBytes));

			List<Tlv> tlvs = new BerTlvParser().Parse(resultBytes);
			if (tlvs.Count != 1)
			{
				throw new Exception("The response data was malformed.");
			}
			tlvs = new BerTlvParser().Parse(tlvs[0].Value);
			byte[] responseBytes = null;

			foreach (Tlv tlv in tlvs)
			{
				if (tlv.Tag == 0x82)
				{
					responseBytes = tlv.Value;
					break;
				}
			}

			if (responseBytes == null)
			{
				throw new Exception("The response TLV data is not valid.");
			}

			return responseBytes;
		}

		/// <summary>
		/// For RSA, the reply is put through the raw public-key operation and must equal the
		/// challenge after its leading zero byte. For EC, it is parsed as an r and s pair and
		/// verified as an ECDSA signature. Any failure, parse errors included, is rethrown as a
		/// plain Exception that keeps only the inner message.
		/// </summary>
		public void VerifyChallenge(X509Certificate authCert, byte[] challengeBytes, byte[] responseBytes)
        {
            try
            {
                AsymmetricKeyParameter publicKey = authCert.GetPublicKey();
                if(publicKey is RsaKeyParameters) {
                    logger.Debug("Decrypting response using RSA...");

                    RsaEngine decrypter = new RsaEngine();
                    decrypter.Init(false, publicKey);
                    // Raw RSA without padding removal: ProcessBlock returns the numeric result,
                    // which drops leading zero bytes and can come out shorter than the challenge.
                    byte[] decrypted = decrypter.ProcessBlock(responseBytes, 0, responseBytes.Length);

                    if (logger.IsDebugEnabled)
                    {
                        logger.DebugFormat("Public key: {0}", Utilities.ToHexString(new System.Security.Cryptography.X509Certificates.X509Certificate(authCert.GetEncoded()).GetPublicKey()));
                        logger.DebugFormat("Challenge : {0}", Utilities.ToHexString(challengeBytes));
                        logger.DebugFormat("Response  : {0}", Utilities.ToHexString(responseBytes));
                        logger.DebugFormat("Decrypted : {0}", Utilities.ToHexString(decrypted));
                    }

                    // RsaEngine drops every leading zero byte; the challenge keeps the first one only.
                    decrypted = Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(challengeBytes.Length - 1, new Org.BouncyCastle.Math.BigInteger(1, decrypted));
                    if (challengeBytes.Length != decrypted.Length + 1)
                    {
                        throw new Exception("The decrypted response does not match the challenge size.");
                    }

                    // Compare the sizes and the actual data
                    for (int i = 0; i < decrypted.Length; i++)
                    {
                        if (challengeBytes[i + 1] != decrypted[i])
                        {
                            throw new Exception("Encrypted response does not match challenged data.");
                        }
                    }
                } else {
                    logger.Debug("Verifying data with ECDSA...");

                    // The reply is expected as one outer element whose value holds r first and s
                    // second. The challenge itself is passed as the message hash, so no digest is
                    // applied before verifying.
                    List<Tlv> rs = TlvParser.Parse(TlvParser.Parse(responseBytes)[0].Value);

                    ECDsaSigner verifier = new ECDsaSigner();
                    verifier.Init(false, publicKey);

                    if (!verifier.VerifySignature(challengeBytes, new BigInteger(rs[0].Value), new BigInteger(rs[1].Value)))
                    {
                        throw new Exception("ECDSA signature verification failed");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to verify response data: " + ex.Message);
            }

            logger.Debug("Card is authenticated.");
        }

        /// <summary>
        /// GetChuidSignature loads the CHUID if needed and returns its 0x3E element. The expiration
        /// (0x35) is checked next, and finally the signature is verified over the CHUID without
        /// that 0x3E element.
        /// </summary>
        public void VerifyChuid()
        {
            logger.Debug("Verifying CHUID signature...");

            byte[] cmsBytes = GetChuidSignature();
            if (cmsBytes == null)
            {
                logger.Error("Unable to get the signature data.");
                throw new Exception("Unable to get the signature data.");
            }

            foreach (Tlv tlv in TlvParser.Parse(chuidBytes))
            {
                if (tlv.Tag == 0x35)
                {
                    DateTime? expDate = (DateTime?)new DateTimeConverter().Convert(tlv.Value);
                    // A CHUID that expires today already counts as expired, because the date must
                    // be strictly after today. An expiration that the converter returns as null is
                    // not checked.
                    if (expDate != null && expDate.Value.Date <= DateTime.Today)
                    {
                        throw new Exception("CHUID is expired");
                    }
                    break;
                }
            }

            byte[] strippedBytes = StripChuid();
            // Passing false skips the signed card-identifier check in VerifySignature, which
            // compares against the CHUID's own identifiers.
            VerifySignature("CHUID Signature", strippedBytes, cmsBytes, false);

            logger.DebugFormat("CHUID signature passed verification");
        }

        /// <summary>
        /// Loads the fingerprint container only when nothing is cached. If the card has none, the
        /// bytes stay null, and VerifyCbeff then finds nothing to verify and returns without error.
        /// </summary>
        public void VerifyFingerprints()
        {
            logger.Debug("Verifying fingerprint signature...");

            if (fingerprintBytes == null)
            {
                Container = CardLayout.GetContainerByName("Card Holder Fingerprints");
            }

            VerifyCbeff(fingerprintBytes, "Fingerprint");
        }

        /// <summary>
        /// Requires either a cached CHUID or all three caller-set values; CHUID elements replace
        /// the FASC-N and GUID defaults when present. The card type comes from GetCardType on the
        /// parsed FASC-N and the card authentication certificate. Each authentication certificate
        /// present is then checked against both identifiers.
        /// </summary>
        public void VerifyCerts()
        {
            if (chuidBytes == null && (fascn == null || guid == null || expiration == null))
            {
                throw new Exception("No CHUID to compare certs with, cannot verify.");
            }

            byte[] chuidFascn = fascn;
            byte[] chuidGuid = guid;
            if (chuidBytes != null)
            {
                foreach (Tlv tlv in new BerTlvParser().Parse(chuidBytes))
                {
                    switch (tlv.Tag)
                    {
                        case 0x30: // FASC-N
                            chuidFascn = tlv.Value;
                            break;
                        case 0x34: // GUID
                            chuidGuid = tlv.Value;
                            break;
                    }
                }
            }

            if (chuidFascn == null)
            {
                throw new Exception("No FASC-N found in CHUID");
            }
            // A PIV-I result switches matching to the GUID, which must then be present.
            // chuidFascnOrGuid is used only in the log message.
            bool isPivI = Evsator.Application.Framework.CardholderCredentials.GetCardType(new FascnParser().Parse(chuidFascn),
                cardAuthCertBytes, null) == Evsator.Application.Framework.CardType.PIV_I;
            if (isPivI && chuidGuid == null)
            {
                throw new Exception("No GUID found in CHUID");
            }
            string chuidFascnOrGuid = CardIDParser.Parse(isPivI ? chuidGuid : chuidFascn);

            logger.DebugFormat("Comparing CHUID card ID ({0}) to the one in subject alternative name.", chuidFascnOrGuid);

            // A certificate that was never cached is skipped rather than failing; this method does
            // not load the certificate containers.
            if (pivAuthCertBytes != null && pivAuthCertBytes.Length > 0)
            {
                logger.Debug("Checking PIV auth cert's alt names...");
                VerifyCert("PIV authentication", pivAuthCertBytes, chuidFascn, chuidGuid, isPivI);
            }
            if (cardAuthCertBytes != null && cardAuthCertBytes.Length > 0)
            {
                logger.Debug("Checking card auth cert's alt names...");
                VerifyCert("Card authentication", cardAuthCertBytes, chuidFascn, chuidGuid, isPivI);
            }
        }

        /// <summary>
        /// Rejects a certificate outside its validity period, then compares the identifiers from
        /// its subject alternative names with the CHUID's, as CardIDParser strings. A SAN FASC-N
        /// that is not exactly 25 bytes, or a UUID that is not exactly 16 bytes, counts as absent
        /// (empty string).
        /// </summary>
        private static void VerifyCert(string certName, byte[] certificate, byte[] chuidFascn, 
            byte[] chuidGuid, bool isPivI)
        {
            X509Certificate cert = new X509CertificateParser().ReadCertificate(certificate);
            if (cert == null)
            {
                throw new Exception(certName + " certificate is not valid");
            }
            if (!cert.IsValidNow)
            {
                throw new Exception(certName + " certificate is not valid at this time.");
            }

            byte[] fascn = SanExtractor.GetFASCN(cert);
            byte[] uuid = SanExtractor.GetUUID(cert);

            string certFascn = "";
            string certUuid = "";
            string cardFascn = CardIDParser.Parse(chuidFascn);
            string cardUuid = chuidGuid == null ? "" : CardIDParser.Parse(chuidGuid);

            if (fascn != null && fascn.Length == 25)
            {
                certFascn = CardIDParser.Parse(fascn);
            }
            if (uuid != null && uuid.Length == 16)
            {
                certUuid = CardIDParser.Parse(uuid);
            }
            
            logger.DebugFormat("Card IDs - cert FASCN: {0}, cert UUID: {1}, card FASCN: {2}, card UUID: {3}", 
                    certFascn, certUuid, cardFascn, cardUuid);

            // For a card that is not PIV-I, the FASC-N must match exactly, so a certificate
            // without one fails. The GUID must match only when the certificate carries one and the
            // card's GUID string is not the all-zero one.
            if (!isPivI)
            {
                if (certFascn != cardFascn)
                {
                    throw new Exception(certName + " certificate does not contain matching FASC-N.");
                }
                if (certUuid != "" && cardUuid != "00000000-0000-0000-0000-000000000000" && certUuid != cardUuid)
                {
                    throw new Exception(certName + " certificate does not contain matching GUID.");
                }
                return;
            }

            // For PIV-I the GUID must match exactly. The FASC-N must match only when the
            // certificate carries one and the card's FASC-N string is not the all-nines one.
            if (certUuid != cardUuid)
            {
                throw new Exception(certName + " certificate does not contain matching GUID.");
            }
            if (certFascn != "" && cardFascn != "99999999999999999999999999999999" && certFascn != cardFascn)
            {
                throw new Exception(certName + " certificate does not contain matching FASC-N.");
            }
        }

        /// <summary>
        /// Follows the same pattern as VerifyFingerprints, for the facial image container.
        /// </summary>
        public void VerifyFacialImage()
        {
            logger.Debug("Verifying facial image signature...");

            if (facialImageBytes == null)
            {
                Container = CardLayout.GetContainerByName("Card Holder Facial Image");
            }
            VerifyCbeff(facialImageBytes, "Facial Image");
        }

        /// <summary>
        /// Verifies each CBEFF found in cbeffBytes: splits it into signed part and CMS signature,
        /// then checks that signature through VerifySignature, including the biometric
        /// card-identifier check. Expiry dates only produce warnings.
        /// </summary>
        private void VerifyCbeff(byte[] cbeffBytes, string name)
        {
            // The CBEFF may be wrapped in a 0xBC tag,
            // so we have to check if it's there to verify the stuff correctly.
            List<Tlv> tlvs = new List<Tlv>();
            try
            {
                tlvs = new BerTlvParser().Parse(cbeffBytes);
                // More than two top-level elements means the input is treated as one bare CBEFF.
                // The list is cleared, and the catch wraps the whole input as a single 0xBC
                // element, as it also does when parsing throws.
                if (tlvs.Count > 2 || (tlvs[0].Tag != 0xbc && tlvs[1].Tag != 0xbc))
                {
                    tlvs.Clear();
                    throw new Exception();
                }
            }
            catch (Exception)
            {
                // Null input also ends here as one element with no value, which the loop skips, so
                // nothing is verified and nothing throws.
                tlvs.Add(new Tlv(0xbc, cbeffBytes));
            }

            int totalCbeffs = 0;
            int verifiedCbeffs = 0;

            foreach (Tlv tlv in tlvs)
            {
                byte[] signedProperty = tlv.Value;
                // Elements without a value are skipped and not counted; the count numbers the
                // signature names.
                if (signedProperty == null || signedProperty.Length == 0) continue;
                totalCbeffs++;

                MemoryStream bdb = new MemoryStream();
                MemoryStream signature = new MemoryStream();

                // The CBEFF has a fixed 88-byte header. Bytes 2-5 hold the BDB length and bytes
                // 6-7 the signature block length, both big-endian. With sbLen 1000 and ssbLen
                // 2000, bytes 0-1087 are the signed data and bytes 1088-3087 the CMS signature, so
                // at least 3088 bytes are needed.
                if (signedProperty.Length < 88)
                {
                    throw new Exception("CBEFF is not valid");
                }
                uint sbLen = (uint)(signedProperty[2] << 24 | signedProperty[3] << 16 | signedProperty[4] << 8 | signedProperty[5]);
                uint ssbLen = (uint)(signedProperty[6] << 8 | signedProperty[7]);
                logger.DebugFormat("CBEFF BDB length: {0}, signature length: {1}", sbLen, ssbLen);
                if (sbLen == 0)
                {
                    return;
                }
                // Guards the two copies below: the header, BDB and signature block must all fit
                // inside the element.
                if (88 + sbLen + ssbLen > signedProperty.Length)
                {
                    throw new Exception("Invalid CBEFF length data");
                }

                bdb.Write(signedProperty, 0, 88 + (int)sbLen);
                signature.Write(signedProperty, 88 + (int)sbLen, (int)ssbLen);

                // Each CBEFF gets its own name, for example "Facial Image Signature 1", which also
                // keys any signer certificate stored in extraCerts.
                VerifySignature(name + " Signature " + totalCbeffs,
                    bdb.ToArray(), signature.ToArray(), true);

                // Check if the expiration of the CBEFF is in the future.
                DateTime expDate = Evsator.Application.Framework.Cbeff.ToDateTime(signedProperty, 28);
                if (expDate < DateTime.UtcNow)
                {
                    logger.WarnFormat("CBEFF notAfter ({0}) has passed.", expDate);
                }

                // Check if the expiration of the CBEFF is after the expiration of the CHUID.
                if (chuidBytes != null)
                {
                    foreach (Tlv chuidTlv in TlvParser.Parse(chuidBytes))
                    {
                        if (chuidTlv.Tag == 0x35)
                        {
                            DateTime? chuidExpDate = (DateTime?)new DateTimeConverter().Convert(chuidTlv.Value);
                            if (chuidExpDate != null && chuidExpDate.Value.Date > expDate)
                            {
                                logger.WarnFormat("CBEFF notAfter ({0}) occurs before CHUID expiration ({1}).",
                                    expDate, chuidExpDate.Value.Date);
                            }
                            break;
                        }
                    }
                }

                verifiedCbeffs++;
            }

            logger.DebugFormat("Total CBEFFs: {0}, verified CBEFFs: {1}", totalCbeffs, verifiedCbeffs);
        }

        /// <summary>
        /// Verify the signature of a CMS object for a biometric or CHUID.
        /// </summary>
        protected void VerifySignature(string sigName, byte[] data, byte[] signature, bool biometric)
        {
            CmsSignedData signedData;
            // A CMS parse failure is reported only as "Invalid" plus the name; the inner exception
            // is dropped.
            try
            {
                signedData = new CmsSignedData(signature);
            }
            catch (Exception)
            {
                throw new Exception("Invalid " + sigName);
            }
            // Certificates embedded in the CMS are collected once and searched below. Only the
            // first signer is checked, because each pass through the loop ends in a return or a
            // throw.
            IX509Store certificates = signedData.GetCertificates("Collection");
            ICollection signers = signedData.GetSignerInfos().GetSigners();

            if (signers.Count == 0)
            {
                throw new Exception(String.Format("Unable to verify the {0}.", sigName));
            }

            foreach (SignerInformation signerInfo in signers)
            {
                string digestOid = signerInfo.DigestAlgOid;
                logger.DebugFormat("{0} digest algorithm OID: {1}", sigName, digestOid);
                IDigest digest;

                // The digest must be SHA-1, SHA-256 or SHA-384. It is used twice: first to
                // recompute the content hash, then, after DoFinal resets it, inside the signature
                // verifier.
                switch (digestOid)
                {
                    case "1.3.14.3.2.26": // SHA-1
                        digest = new Sha1Digest();
                        break;
                    case "2.16.840.1.101.3.4.2.1": // SHA-256
                        digest = new Sha256Digest();
                        break;
                    case "2.16.840.1.101.3.4.2.2": // SHA-384
                        digest = new Sha384Digest();
                        break;
                    default:
                        string error = String.Format("Unknown digest algorithm for {0}: {1}", sigName, digestOid);
                        logger.Error(error);
                        throw new Exception(error);
                }

                if (biometric) // Check the CHUID first for bio objects
                {
                    // The CHUID is loaded only when it is not cached and the caller-set
                    // identifiers are incomplete. CHUID elements are read only when a caller-set
                    // value is missing, and then replace both values.
                    if (chuidBytes == null && (fascn == null || guid == null))
                    {
                        // Make sure we have a CHUID to check
                        Container = CardLayout.GetContainerByName("CHUID");
                    }

                    byte[] chuidFascn = fascn;
                    byte[] chuidGuid = guid;
                    if (chuidBytes != null && (fascn == null || guid == null))
                    {
                        foreach (Tlv tlv in new BerTlvParser().Parse(chuidBytes))
                        {
                            switch (tlv.Tag)
                            {
                                case 0x30: // FASC-N
                                    chuidFascn = tlv.Value;
                                    break;
                                case 0x34: // GUID
                                    chuidGuid = tlv.Value;
                                    break;
                            }
                        }
                    }
                    if (chuidFascn == null)
                    {
                        throw new Exception("No FASC-N found in CHUID");
                    }

                    // A FASC-N that parses to a string starting with fourteen nines selects the
                    // GUID and the first OID. Otherwise the FASC-N and the second OID are
                    // compared.
                    bool isPivCard = new FascnParser().Parse(chuidFascn).StartsWith("99999999999999");
                    if (isPivCard && chuidGuid == null)
                    {
                        throw new Exception("No GUID found in CHUID");
                    }
                    byte[] chuidCardID = isPivCard ? chuidGuid : chuidFascn;
                    string oid = isPivCard ? "1.3.6.1.1.16.4" : "2.16.840.1.101.3.6.6";

                    Org.BouncyCastle.Asn1.Cms.Attribute cardIdAttr = signerInfo.SignedAttributes[new DerObjectIdentifier(oid)];
                    if (cardIdAttr == null)
                    {
                        throw new Exception(String.Format("Signature does not contain signed card identifier OID {0}", oid));
                    }
                    if (cardIdAttr.AttrValues.Count < 1)
                    {
                        throw new Exception(String.Format("Card identifier signed attribute for OID {0} does not contain a valid value", oid));
                    }
                    // The attribute value's DER encoding is compared after skipping its two header
                    // bytes, tag and length. A 16-byte GUID must appear as an 18-byte encoding
                    // whose bytes 2-17 equal it.
                    byte[] cardIdAttrValue = cardIdAttr.AttrValues[0].GetEncoded();

                    if (logger.IsDebugEnabled)
                    {
                        logger.DebugFormat("CHUID card identifier OID {0} value:  {1}", oid, Utilities.ToHexString(chuidCardID));
                        logger.DebugFormat("Signed card identifier OID {0} value: {1}", oid, Utilities.ToHexString(cardIdAttrValue));
                    }

                    if (chuidCardID.Length != cardIdAttrValue.Length - 2)
                    {
                        throw new Exception("Card identifiers have different lengths");
                    }

                    for (int i = 0; i < chuidCardID.Length; i++)
                    {
                        if (chuidCardID[i] != cardIdAttrValue[i + 2])
                        {
                            throw new Exception("CHUID card identifier doesn't match signed card identifier");
                        }
                    }
                    logger.Debug("Signed card identifier matched.");
                }

                if (signerInfo.SignedAttributes == null)
                {
                    throw new Exception(sigName + " signature does not contain signed attributes");
                }

                // The hash in the signed attributes is also read as its DER encoding, with two
                // header bytes in front. A 32-byte SHA-256 hash appears as 34 bytes and is
                // compared from offset 2.
                DerObjectIdentifier hashStmtOid = new DerObjectIdentifier("1.2.840.113549.1.9.4");
                // For now we know there's only going to be one value, as specified by the CBEFF specification.
                byte[] sigHash = signerInfo.SignedAttributes[hashStmtOid].AttrValues[0].GetEncoded();

                // Update the digest and build the hash that the signature is going to be checked through.
                digest.BlockUpdate(data, 0, data.Length);
                byte[] actualHash = new byte[digest.GetDigestSize()];
                digest.DoFinal(actualHash, 0);

                if (logger.IsDebugEnabled)
                {
                    logger.DebugFormat("{0} hashes:", sigName);
                    logger.DebugFormat("Signature hash: {0}", Utilities.ToHexString(sigHash));
                    logger.DebugFormat("Computed hash:  {0}", Utilities.ToHexString(actualHash));
                }

                // Verify that what we got in the signature is the same thing we actually got, then continue
                // on to the full signature verification.
                if (actualHash.Length + 2 != sigHash.Length)
                {
                    throw new Exception(String.Format("{0} hashes aren't the same length.", sigName));
                }
                for (int i = 0; i < actualHash.Length; i++)
                {
                    if (actualHash[i] != sigHash[i + 2])
                    {
                        throw new Exception(String.Format("{0} hashes are not the same.", sigName));
                    }
                }
                logger.DebugFormat("{0} hashes matched.", sigName);

                // Get the signer certificates so we can verify
                ICollection certCollection = certificates.GetMatches((IX509Selector)signerInfo.SignerID);
                if (certCollection.Count == 0)
                {
                    if (chuidBytes != null)
                    {
                        // Try to get the certificate from the CHUID
                        byte[] guidSignature = GetChuidSignature();
                        if (guidSignature == null)
                        {
                            throw new Exception(String.Format("Unable to get the certificate data for {0}.", sigName));
                        }

                        CmsSignedData signature2 = new CmsSignedData(guidSignature);
                        foreach (SignerInformation signerInfo2 in signature2.GetSignerInfos().GetSigners())
                        {
                            certCollection = signature2.GetCertificates("Collection").GetMatches((IX509Selector)signerInfo2.SignerID);
                            if (certCollection.Count == 0)
                            {
                                throw new Exception(String.Format("Unable to get certificate from the CHUID. ({0})", sigName));
                            }
                            // We just check the first certs.
                            break;
                        }
                    }
                }
                else
                {
                    foreach (X509Certificate certCollectionEnum in certCollection)
                    {
                        extraCerts[sigName] = certCollectionEnum.GetEncoded();
                        break;
                    }
                }

                // Reached with an empty collection only when no CHUID was cached for the fallback.
                if (certCollection.Count == 0)
                {
                    throw new Exception(String.Format("Could not obtain certificate from CMS for {0}.", sigName));
                }

                // Verifies with the first certificate only. The signature covers the DER-encoded
                // signed attributes, and the hash comparison above ties the content to them. The
                // encryption algorithm OID selects PKCS#1 v1.5, PSS or ECDSA with DER-encoded r
                // and s; any other OID throws.
                foreach (X509Certificate certificate in certCollection)
                {
                    byte[] signedData2 = signerInfo.GetEncodedSignedAttributes();
                    string encAlgOid = signerInfo.EncryptionAlgOid;
                    logger.DebugFormat("{0} encryption algorithm OID: {1}", sigName, encAlgOid);

                    ISigner verifier;

                    switch (encAlgOid)
                    {
                        case "1.2.840.113549.1.1.1":
                        case "1.2.840.113549.1.1.5":
                        case "1.2.840.113549.1.1.11":
                            verifier = new RsaDigestSigner(digest);
                            break;
                        case "1.2.840.113549.1.1.10":
                            verifier = new PssSigner(new RsaEngine(), digest);
                            break;
                        case "1.2.840.10045.4.3.2":
                        case "1.2.840.10045.4.3.3":
                            verifier = new DsaDigestSigner(new ECDsaSigner(), digest);
                            break;
                        default:
                            throw new Exception(String.Format("Unknown encryption algorithm for {0}: {1}", sigName, encAlgOid));
                    }

                    verifier.Init(false, certificate.GetPublicKey());
                    verifier.BlockUpdate(signedData2, 0, signedData2.Length);

                    if (verifier.VerifySignature(signerInfo.GetSignature()))
                    {
                        logger.DebugFormat("Successfully verified {0} signature.", sigName);
                    }
                    else
                    {
                        throw new Exception(String.Format("Failed to verify {0} signature.", sigName));
                    }

                    // We don't have to verify the rest
                    return;
                }

                return;
            }
        }

        /// <summary>
        /// Returns the value of the CHUID's 0x3E element (the last one if there are several),
        /// loading the CHUID first if needed. When the element is absent, it logs an error and
        /// returns null.
        /// </summary>
        protected byte[] GetChuidSignature()
        {
            if (chuidBytes == null)
            {
                Container = CardLayout.GetContainerByName("CHUID");
            }

            List<Tlv> tlvs = new BerTlvParser().Parse(chuidBytes);
            byte[] guidSignature = null;

            foreach (Tlv tlv in tlvs)
            {
                if (tlv.Tag == 0x3e)
                {
                    guidSignature = tlv.Value;
                }
            }

            if (guidSignature == null)
            {
                logger.Error("Could not find the CHUID's digital signature.");
                return null;
            }

            return guidSignature;
        }

        /// <summary>
        /// Rebuilds the CHUID byte for byte without its 0x3E element, giving the content the CHUID
        /// signature covers. Tags are read as single bytes, and only the top level is walked.
        /// </summary>
        protected byte[] StripChuid()
        {
            if (chuidBytes == null)
            {
                Container = CardLayout.GetContainerByName("CHUID");
            }
            if (chuidBytes == null)
            {
                throw new Exception("Could not obtain CHUID");
            }

            BerTlvParser parser = new BerTlvParser();
            MemoryStream strippedBytes = new MemoryStream();

            // Copy every CHUID element except the signature (0x3E)
            uint idx = 0;
            while (idx < chuidBytes.Length)
            {
                uint tagStart = idx++;
                // After GetLengthHelper, the arithmetic treats idx as the position of the last
                // length byte, so the value runs from idx+1 for len bytes. With a 0x30 tag at 0
                // and length 0x19 at 1, if idx is left at 1, bytes 0-26 are copied and the walk
                // resumes at 27.
                uint len = parser.GetLengthHelper(chuidBytes, (uint)chuidBytes.Length, (uint)chuidBytes.Length - idx - 1, ref idx);

                if (chuidBytes[tagStart] != 0x3e) // CHUID DSO (3E)
                {
                    strippedBytes.Write(chuidBytes, (int)tagStart, (int)len + 1 + (int)idx - (int)tagStart);
                }
                idx += len + 1;
            }

            return strippedBytes.ToArray();
        }

        /// <summary>
        /// Convenience class just for the PIV model. Holds the Card Verifiable Certificate
        /// information that cards are imaged with on the FPKI.
        /// </summary>
        private class Cvc
        {
            /// <summary>
            /// keySize picks the curve OID the CVC must carry and the curve used to rebuild its
            /// public key. The other fields are filled once by the constructor from the CVC's
            /// elements.
            /// </summary>
            private readonly int keySize;
            private readonly byte[] cvcNoSig;
            private readonly DerObjectIdentifier signatureAlgId;
            private readonly byte[] signature;
            private readonly byte[] issuerId;
            private readonly byte[] subjectId;
            /// <summary>
            /// pubKeyTlv is the public key element's content with its 0x06 elements stripped, while
            /// pubKey is the raw value of its 0x86 element, the uncompressed point.
            /// </summary>
            private readonly byte[] pubKey;
            private readonly byte[] pubKeyTlv;

            internal byte[] IssuerID
            {
                get { return issuerId; }
            }

            internal byte[] SubjectID
            {
                get { return subjectId; }
            }

            internal DerObjectIdentifier SignatureAlgorithmID
            {
                get { return signatureAlgId; }
            }

            internal byte[] PublicKey
            {
                get { return pubKeyTlv; }
            }

            /// <summary>
            /// Splits the point 0x04 || X || Y into halves: a 65-byte P-256 point gives two 32-byte
            /// coordinates taken from offsets 1 and 33. The point is rebuilt on the NIST curve that
            /// keySize selects.
            /// </summary>
            internal ECPublicKeyParameters GetPublicKeyParameters()
            {
                byte[] X = new byte[(pubKey.Length - 1) / 2];
                byte[] Y = new byte[(pubKey.Length - 1) / 2];

                Array.Copy(pubKey, 1, X, 0, X.Length);
                Array.Copy(pubKey, 1 + X.Length, Y, 0, Y.Length);

                DerObjectIdentifier namedCurve = keySize == 256 ? SecObjectIdentifiers.SecP256r1 : SecObjectIdentifiers.SecP384r1;
                FpCurve curve = (FpCurve)NistNamedCurves.GetByOid(namedCurve).Curve;

                return new ECPublicKeyParameters("EC", new FpPoint(curve, curve.FromBigInteger(new BigInteger(1, X)), curve.FromBigInteger(new BigInteger(1, Y))), namedCurve);
            }


            internal byte[] NoSignature
            {
                get { return cvcNoSig; }
            }

            internal byte[] Signature
            {
                get { return signature; }
            }

            /// <summary>
            /// Accepts the CVC with or without its single outer wrapper. When wrapped, cvc keeps
            /// the inner bytes, so the stripped form excludes the wrapper. A curve OID that does
            /// not match keySize, or a missing signature element, throws.
            /// </summary>
            internal Cvc(byte[] cvcBytes, int keySize)
            {
                this.keySize = keySize;

                byte[] cvc = cvcBytes;
                List<Tlv> tlvs = TlvParser.Parse(cvc);
                if (tlvs.Count == 1)
                {
                    cvc = tlvs[0].Value;
                    tlvs = TlvParser.Parse(tlvs[0].Value);
                }
                pubKey = null;
                signature = null;
                // Encoded curve OIDs compared against the 0x06 element; the one for the configured
                // keySize must match exactly.
                byte[] secp256r1A11Oid = new byte[] { 0x2a, 0x86, 0x48, 0xce, 0x3d, 0x03, 0x01, 0x07 };
                byte[] secp384r1A11Oid = new byte[] { 0x2b, 0x81, 0x04, 0x00, 0x22 };
                foreach (Tlv test in tlvs)
                {
                    byte tag = test.Tag;
                    switch (tag)
                    {
                        case 0x42: // Issuer ID
                            issuerId = test.Value;
                            break;
                        case 0x20: // Subject ID
                            subjectId = test.Value;
                            break;
                        case 0x49: // Public Key
                            pubKeyTlv = StripCvc(test.Value);
                            foreach (Tlv tlv in TlvParser.Parse(test.Value))
                            {
                                tag = tlv.Tag;
                                switch (tag)
                                {
                                    case 0x06: // Named curve OID
                                        byte[] namedCurveOid = tlv.Value;
                                        byte[] sizeOid = keySize == 256 ? secp256r1A11Oid : secp384r1A11Oid;
                                        if (!AreEqual(namedCurveOid, sizeOid))
                                        {
                                            throw new Exception("CVC doesn't contain proper algorithm OID");
                                        }
                                        break;
                                    case 0x86:
                                        pubKey = tlv.Value;
                                        break;
                                }
                            }
                            break;
                        case 0x37: // Signature
                            // The signature element is itself DER: a sequence whose first item is
                            // a sequence starting with the algorithm OID, and whose second item is
                            // a bit string holding the signature bytes, which are passed to the
                            // verifier as they are.
                            Asn1Sequence seq = (Asn1Sequence)Asn1Object.FromByteArray(test.Value);
                            signatureAlgId = (DerObjectIdentifier)((Asn1Sequence)seq[0])[0];
                            signature = ((DerBitString)seq[1]).GetBytes();
                            break;
                        case 0x4c: // Referenced Name DN
                            break;
                    }
                }

                if (signature == null)
                {
                    throw new Exception("CVC does not contain digital signature");
                }

                // The signed form is the inner body without the 0x5F37 signature and without any
                // 0x06 element; the issuer's signature is checked against it.
                cvcNoSig = StripCvc(cvc);
            }

            /// <summary>
            /// Walks elements like StripChuid, but treats tags starting with 0x7F or 0x5F as two
            /// bytes long. Nested content is copied whole, since only the top level is walked.
            /// </summary>
            private static byte[] StripCvc(byte[] cvcBytes)
            {
                BerTlvParser parser = new BerTlvParser();
                MemoryStream strippedBytes = new MemoryStream();

                uint idx = 0;
                while (idx < cvcBytes.Length)
                {
                    uint tagStart = idx++;
                    if (cvcBytes[tagStart] == 0x7f || cvcBytes[tagStart] == 0x5f) idx++;

                    uint len = parser.GetLengthHelper(cvcBytes, (uint)cvcBytes.Length, (uint)cvcBytes.Length - idx - 1, ref idx);
                    
                    if (cvcBytes[tagStart] != 0x5f || cvcBytes[tagStart + 1] != 0x37) { // Only strip signature and signature ID
                        if (cvcBytes[tagStart] != 0x06)
                        {
                            strippedBytes.Write(cvcBytes, (int)tagStart, (int)len + 1 + (int)idx - (int)tagStart);
                        }
                    }
                    idx += len + 1;
                }

                return strippedBytes.ToArray();
            }

            /// <summary>
            /// Compares length first, then byte by byte. A null argument throws
            /// NullReferenceException instead of returning false.
            /// </summary>
            internal static bool AreEqual(byte[] first, byte[] second)
            {
                if (first.Length != second.Length) return false;

                for (int i = 0; i < first.Length; i++)
                {
                    if (first[i] != second[i]) return false;
                }

                return true;
            }
        }
    }
}
