using System;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Security;

namespace Evsator.Commons.SmartCards
{
    /// <summary>
    /// The security object check of the PIV data model: the signed hashes of the containers.
    /// </summary>
    public partial class PivDataModel
    {
        /// <summary>
        /// Verifies the Security Object: its signature (0xBB, a CMS object over an LDS security
        /// object), then, for each data group that the mapping (0xBA: data group number and
        /// two-byte container ID) names and that was read from the card, that the hash of the
        /// container matches the signed one.
        /// </summary>
        public void VerifySecurityObject()
        {
            logger.Debug("Verifying security object...");

            if (securityObjectBytes == null)
            {
                Container = CardLayout.GetContainerByName("Security Object");
            }
            if (securityObjectBytes == null)
            {
                throw new Exception("No security object was found on the card.");
            }

            byte[] mapping = null, signedObject = null;
            foreach (Tlv tlv in new BerTlvParser().Parse(securityObjectBytes))
            {
                if (tlv.Tag == 0xba)
                {
                    mapping = tlv.Value;
                }
                else if (tlv.Tag == 0xbb)
                {
                    signedObject = tlv.Value;
                }
            }
            if (mapping == null || signedObject == null)
            {
                throw new Exception("The security object is not valid.");
            }

            byte[] ldsBytes;
            try
            {
                ldsBytes = (byte[])new CmsSignedData(signedObject).SignedContent.GetContent();
            }
            catch (Exception)
            {
                throw new Exception("Invalid Security Object Signature");
            }
            VerifySignature("Security Object Signature", ldsBytes, signedObject, false);

            Dictionary<int, ushort> dataGroups = new Dictionary<int, ushort>();
            for (int i = 0; i + 2 < mapping.Length; i += 3)
            {
                dataGroups[mapping[i]] = (ushort)(mapping[i + 1] << 8 | mapping[i + 2]);
            }

            // LDSSecurityObject ::= SEQUENCE { version, hashAlgorithm, dataGroupHashValues }
            Asn1Sequence lds = Asn1Sequence.GetInstance(ldsBytes);
            string digestOid = AlgorithmIdentifier.GetInstance(lds[1]).Algorithm.Id;
            foreach (Asn1Encodable entry in Asn1Sequence.GetInstance(lds[2]))
            {
                Asn1Sequence dataGroupHash = Asn1Sequence.GetInstance(entry);
                int dataGroup = DerInteger.GetInstance(dataGroupHash[0]).Value.IntValue;
                byte[] signedHash = Asn1OctetString.GetInstance(dataGroupHash[1]).GetOctets();

                ushort containerId;
                byte[] containerBytes;
                if (!dataGroups.TryGetValue(dataGroup, out containerId) || !containerMap.TryGetValue(containerId, out containerBytes))
                {
                    logger.DebugFormat("Data group {0} was not read, its hash is not checked.", dataGroup);
                    continue;
                }

                byte[] hash = DigestUtilities.CalculateDigest(digestOid, containerBytes);
                if (!Org.BouncyCastle.Utilities.Arrays.AreEqual(hash, signedHash))
                {
                    throw new Exception(String.Format("Security object hash of container {0:X4} does not match.", containerId));
                }
                logger.DebugFormat("Security object hash of container {0:X4} matched.", containerId);
            }

            logger.Debug("Security object passed verification.");
        }
    }
}
