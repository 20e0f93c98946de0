/*
 * Builds random challenges sized to a certificate's public key and verifies a card's signed
 * response against that certificate. The constructor works out key type and size once.
 * ChallengeData then yields a fresh challenge of that size on every read, and AlgorithmID tells
 * the caller which key algorithm to request from the card. VerifyChallenge re-parses the stored
 * certificate to check the response.
 */
using System;
using System.Text;
using System.Security.Cryptography;

using Org.BouncyCastle.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Evsator.Commons.SmartCards;
using static Evsator.Commons.SmartCards.GscisCoreCardServices;

namespace Evsator.PIVCheckAPI
{
	class ChallengeVerifier : IChallengeVerifier
	{
		private readonly byte[] certificate;
		private readonly int challengeSize;
		private readonly byte algorithmID;

		public ChallengeVerifier(byte[] certificate)
		{
			this.certificate = certificate;
			X509Certificate x509Cert = new X509CertificateParser().ReadCertificate(certificate);
			AsymmetricKeyParameter asymmetricKeyParameter = x509Cert.GetPublicKey();

			// Find out which public key algorithm this certificate uses
			var keyType = new System.Security.Cryptography.X509Certificates.X509Certificate(certificate).GetKeyAlgorithm();
			switch (keyType)
			{
				case "1.2.840.113549.1.1.1": // RSA
					// The challenge length equals the modulus size in bytes; for example, a
					// 2048-bit modulus gives 256 bytes.
					challengeSize = ((RsaKeyParameters)asymmetricKeyParameter).Modulus.BitLength / 8;
					// RSA key (CARD_AUTH_KEY_ALG_1_ID = 6) 
					var pubKeySizeBits = ((RsaKeyParameters)x509Cert.GetPublicKey()).Modulus.BitLength;
					// Any modulus size other than 1024 bits is treated as 2048.
					algorithmID = pubKeySizeBits == 1024 ?
						(byte)Algorithms.RSA1024 :
						(byte)Algorithms.RSA2048;
					break;
				case "1.2.840.10045.2.1": // ECC
					// Uses the curve field size, so P-256 gives 32 bytes and P-384 gives 48.
					challengeSize = ((ECPublicKeyParameters)asymmetricKeyParameter).Q.Curve.FieldSize / 8;
					// ECC (CCM_AUTH_KEY_ALG_ECCP256_ID = 17, CCM_AUTH_KEY_ALG_ECCP384_ID = 20)
					var intPubKeySizeBits = ((ECPublicKeyParameters)x509Cert.GetPublicKey()).Q.Curve.FieldSize;
					algorithmID = intPubKeySizeBits == 256 ?
						(byte) Algorithms.ECC256 :
						(byte) Algorithms.ECC384;
					break;
				default:
					throw new ArgumentException("Unsupported public key algorithm: " + keyType);
			}
		}

		public byte[] ChallengeData
		{
			get
			{
				byte[] randomData = new byte[challengeSize];
				new RNGCryptoServiceProvider().GetBytes(randomData);
				// With a leading zero byte, a 256-byte challenge is numerically below any 2048-bit
				// modulus.
				randomData[0] = 0; // must set first byte to zero
				return randomData;
			}
		}

		public byte AlgorithmID
		{
			get { return algorithmID; }
		}

		public void VerifyChallenge(byte[] challenge, byte[] response)
		{
			try
			{
				X509Certificate x509Cert = new X509CertificateParser().ReadCertificate(certificate);
				var model = new PivDataModel(null, null);
				model.VerifyChallenge(x509Cert, challenge, response);
			}
			catch (Exception)
			{
				// Any failure, including a certificate parse error, becomes this exception, and
				// the original cause is not kept.
				throw new ChallengeVerificationFailedException("Could not verify the response against the challenge: ");
			}
		}
	}
}
