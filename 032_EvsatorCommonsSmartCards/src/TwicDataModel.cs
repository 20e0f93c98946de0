using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using System.Security.Cryptography;
using System.ComponentModel;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Crypto;
using log4net;

namespace Evsator.Commons.SmartCards
{
    /// <summary>
    ///     This class provides access to a Transportation Security Administration Transportation Worker Identification
    ///     card.
    ///     NOTE!  This class is derived from the PIV data model, but doesn't use much of this functionality.  PIV only uses
    ///     'number
    ///     length value' type addressing, but TWIC apparently uses both TLV and the PIV style.
    /// </summary>
    public class TwicDataModel : PivDataModel
    {
        private static readonly new ILog logger = LogManager.GetLogger(typeof(TwicDataModel));

        public static readonly byte[] TwicAid = new byte[] { 0xA0, 0x00, 0x00, 0x03, 0x67, 0x20, 0x00, 0x00, 0x01 };
        private byte[] tpkBytes;
        private byte[] algorithmIdentifier;
        private byte[] keyIndex;

        public TwicDataModel(ICardServices cardServices, CardLayout cardLayout) : base(cardServices, cardLayout)
        {
        }

        /// <summary>
        ///     Updates the TPK.
        /// </summary>
        /// <param name="tpk">The tpk.</param>
        /// <param name="algorithm">The algorithm.</param>
        /// <param name="key">The key.</param>
        public void SetTpkFields(byte[] tpk, int algorithm, int key)
        {
            // The array is stored as given, not copied, so later changes by the caller show
            // through here.
            tpkBytes = tpk;
            // Only the low 8 bits of algorithm and key are kept; 264 (0x108) becomes 0x08, which
            // SelectContainer treats as AES-128.
            algorithmIdentifier = new byte[] { (byte)algorithm };
            keyIndex = new byte[] { (byte)key };
        }

        public override void Authenticate()
        {
            // Each assignment to Container selects it, and SelectContainer fills the TPK or
            // decrypts the fingerprints as a side effect; when several are missing, the selections
            // run in this order.
            if (Chuid == null)
                Container = CardLayout.GetContainerByName("CHUID");
            if (tpkBytes == null)
                Container = CardLayout.GetContainerByName("TWIC Privacy Key Buffer");
            // This must follow the privacy key buffer selection, since decrypting the fingerprints
            // needs tpkBytes, algorithmIdentifier and keyIndex already set.
            if (Fingerprint == null)
                Container = CardLayout.GetContainerByName("Card Holder Fingerprints");

            VerifyChuid();
            VerifyFingerprints();
            VerifyContentSigningOID();

            try
            {
                // Need to switch back to the PIV DM and select the PIV applet to verify a few things.
                DataModelFactory.GetPIVDataModel(CardServices.Card);
                // The card authentication certificate is used here instead of the PIV
                // authentication certificate.
                UsePivAuthCert = false;
                Container = CardLayouts.GetPivCardLayout().GetContainerByName("X.509 Certificate for Card Authentication");
                VerifyCard();
                VerifyCerts();
            }
            finally
            {
                // Running in finally restores the TWIC data model even when a PIV check throws.
                DataModelFactory.GetTwicDataModel(CardServices.Card);
            }
        }

        /// <summary>
        ///     Verifies that every extra certificate contains the content signing OID.
        /// </summary>
        public void VerifyContentSigningOID()
        {
            // An empty ExtraCertificates passes with no check, so only certificates that are
            // present must carry the policy.
            foreach (KeyValuePair<string, byte[]> entry in ExtraCertificates)
            {
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate x509Cert = parser.ReadCertificate(entry.Value);
                bool foundOID = false;

                // SKD Cert
                // Find the Certificate Policy Extension
                // which should contain TWIC Content Signing OID = 2.16.840.1.101.3.6.7                
                DerSequence p = null;
                // A certificate with no extensions at all makes Extensions null, and this line
                // then throws rather than reporting the missing OID.
                X509Extension cPEext =
                    x509Cert.CertificateStructure.TbsCertificate.Extensions.GetExtension(X509Extensions.CertificatePolicies);
                if (cPEext != null)
                    p = cPEext.GetParsedValue() as DerSequence;
                if (p != null)
                {
                    // Each entry is a PolicyInformation sequence whose object identifier is
                    // tested; qualifiers are skipped because they are not DerObjectIdentifier.
                    foreach (Asn1Encodable a in (Asn1Sequence)p)
                    {
                        DerSequence s = a as DerSequence;
                        if (s != null)
                        {
                            foreach (Asn1Encodable b in (Asn1Sequence)s)
                            {
                                DerObjectIdentifier id = b as DerObjectIdentifier;
                                if (id != null)
                                {
                                    // SKD = content, CA = authority
                                    if (id.Id == "2.16.840.1.101.3.6.7" || id.Id == "1.3.6.1.4.1.29138.6.7")
                                    {
                                        foundOID = true;
                                        // This break leaves only the inner loop; the outer loop
                                        // keeps scanning, which is harmless once foundOID is true.
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }

                // The exception message uses the dictionary key to name the certificate that
                // failed.
                if (!foundOID)
                    throw new Exception(entry.Key + " does not contain content signing OID");
            }
        }

        /// <summary>
        ///     Selects a card container; this will enable the container for working with the data model. In the case of a GET
        ///     DATA
        ///     command, reading the content will implicitly select the proper container.
        /// </summary>
        /// <param name="container">The container.</param>
        protected override void SelectContainer(Container container)
        {
            // Surprising that all these TLV tags look exactly like the SOP ASN values ...
            base.SelectContainer(container);
            if (container.Name == "TWIC Privacy Key Buffer")
            {
                // Unknown tags are ignored, and if a tag repeats, the last value wins.
                foreach (Tlv tlv in Tlvs)
                {
                    switch (tlv.Tag)
                    {
                        case 0xC0:
                            tpkBytes = tlv.Value;
                            break;
                        case 0xC1:
                            algorithmIdentifier = tlv.Value;
                            break;
                        case 0xC2:
                            keyIndex = tlv.Value;
                            break;
                    }
                }
            }
            if (container.Name == "Card Holder Fingerprints")
            {
                // Decryption runs only when the container holds exactly one TLV tagged 0xBC;
                // anything else is logged as missing data.
                if (Tlvs.Count == 1 && Tlvs[0].Tag == 0xBC)
                {
                    if (tpkBytes == null || algorithmIdentifier == null || keyIndex == null)
                    {
                        logger.Debug("Can't decrypt the fingerprints without a valid TPK.");
                        // Leaving here keeps the fingerprint TLVs encrypted and fingerprintBytes
                        // unchanged.
                        return;
                    }

                    logger.Debug("Decrypting fingerprints...");
                    var encryptedFingerprints = Tlvs[0].Value;

                    // Only the first byte of algorithmIdentifier is read, so an empty array from a
                    // 0xC1 TLV would throw here.
                    byte algorithm = algorithmIdentifier[0];
                    switch (algorithm)
                    {
                        case 0x08: // AES-128
                            RijndaelManaged tDes = new RijndaelManaged();
                            // The key length sets the AES variant; a 16-byte TPK gives AES-128,
                            // and a length other than 16, 24 or 32 throws.
                            tDes.Key = tpkBytes;
                            // With no padding, the ciphertext length must be a multiple of 16
                            // bytes, or TransformFinalBlock throws.
                            tDes.Padding = PaddingMode.None;
                            tDes.Mode = CipherMode.ECB;
                            ICryptoTransform decryptor = tDes.CreateDecryptor();
                            byte[] decrypted = decryptor.TransformFinalBlock(encryptedFingerprints, 0,
                                encryptedFingerprints.Length);
                            logger.DebugFormat("Decrypted fingerprint: {0} bytes", decrypted.Length);
                            // Swapping in the plaintext TLV means later reads of this container
                            // see decrypted data.
                            SetTlvs(new List<Tlv> { new Tlv(Tlvs[0].Tag, decrypted) });
                            fingerprintBytes = decrypted;
                            break;
                        default:
                            logger.WarnFormat("Fingerprints are encrypted with an unsupported algorithm: {0}",
                                Utilities.ToHexString(algorithm));
                            break;
                    }
                }
                else
                    logger.Error("Fingerprint data could not be found.");
            }
        }
    }
}
