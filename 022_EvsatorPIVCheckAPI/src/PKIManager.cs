/*
 * Validates certificates through a PkiPlugin or an Scvp checker, and pulls signer certificates out
 * of CMS signatures. ValidateCertificate, ValidateOCSP and ValidateCPV each build a fresh
 * PKIConfigInfo with the validation model, chaining options and policy entries. They copy the
 * CPVFlags bits into it through SetCPVFlags, attach it to a new PkiPlugin and call VerifyOneCert.
 * ValidateSCVP instead hands the certificate to an Scvp checker and turns an invalid result into
 * an exception. The class keeps no state between calls, and in every validation method a
 * BlacklistVerificationException is rethrown as PKIException with the same message.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.X509.Store;

namespace Evsator.PIVCheckAPI
{
	internal class PKIManager : IPKIManager
	{
		/// <summary>
		/// Builds one policy entry that accepts any agency code ("*"), enables all five key
		/// categories and applies to both credential types. The eku argument goes straight into
		/// ExtendedKeyUsage, so the same OID string is marked either as a certificate policy or as
		/// an extended key usage.
		/// </summary>
		private PivCheck.Blacklists.Plugins.PolicyConfigInfo AddPolicy(string oid, bool eku)
		{
			PivCheck.Blacklists.Plugins.PolicyConfigInfo policyConfig = new PivCheck.Blacklists.Plugins.PolicyConfigInfo();

			policyConfig.AgencyCodes = "*";
			policyConfig.CardAuthentication = true;
			policyConfig.ContentSigning = true;
			policyConfig.DigitalSignature = true;
			policyConfig.KeyManagement = true;
			policyConfig.PivAuthentication = true;
			policyConfig.Type = PivCheck.Blacklists.Plugins.PolicyConfigInfo.CredentialType.Both;
			policyConfig.ExtendedKeyUsage = eku;
			policyConfig.ValidationPolicyOid = oid;

			return policyConfig;
		}

		public void ValidateCertificate(CertificateValidationContext context)
		{
			try
			{
				PivCheck.Blacklists.Plugins.PKIConfigInfo config = new PivCheck.Blacklists.Plugins.PKIConfigInfo();

				// CPV is the default model and is replaced by OCSP only when at least one server
				// is given, so a null or empty Servers array leads to CPV validation.
				config.PkiModel = PivCheck.Blacklists.Plugins.PKIModels.CpvOnly;

				if ((context.Servers != null) && (context.Servers.Length > 0))
				{
					config.PkiModel = PivCheck.Blacklists.Plugins.PKIModels.OcspOnly;

					List<PivCheck.Blacklists.Plugins.OcspConfigInfo> servers = new List<PivCheck.Blacklists.Plugins.OcspConfigInfo>();

					foreach (string server in context.Servers)
					{
						// One OcspConfigInfo per server string, all sharing context.Timeout. The
						// fifth argument is true only for an entry equal to the literal
						// "lookupaia", the same way ValidateOCSP builds its list.
						servers.Add(new PivCheck.Blacklists.Plugins.OcspConfigInfo(server,
																			 false,
																			 true,
																			 true,
																			 server == "lookupaia",
																			 context.Timeout));
					}

					config.OcspList = servers;
				}

				config.EnforceCriticalKeyUsageExtension = context.EnforceCriticalKeyUsageExtension;
				config.UseStrictAKIDChaining = context.UseStrictAkidChaining;
				config.UseStrictNameChaining = context.UseStrictNameChaining;

				// SetCPVFlags overwrites all twelve Ignore/Allow booleans, so any flag missing
				// from context.Flags ends up false.
				SetCPVFlags(context.Flags, config);

				// Policy OIDs are added before EKU OIDs, and the finished list replaces
				// CertificatePolicyList instead of appending to it. Example: Policies {"A"} and
				// ExtendedKeyUsages {"B","C"} give three entries in the order A (eku false), B, C
				// (eku true). Null or empty arrays add nothing.
				List<PivCheck.Blacklists.Plugins.PolicyConfigInfo> policies = new List<PivCheck.Blacklists.Plugins.PolicyConfigInfo>();

				if (context.Policies != null && context.Policies.Length > 0)
				{
					foreach (string policy in context.Policies)
					{
						policies.Add(AddPolicy(policy, false));
					}
				}

				if (context.ExtendedKeyUsages != null && context.ExtendedKeyUsages.Length > 0)
				{
					foreach (string eku in context.ExtendedKeyUsages)
					{
						policies.Add(AddPolicy(eku, true));
					}
				}

				config.CertificatePolicyList = policies;

				PivCheck.Blacklists.Plugins.PkiPlugin plugin = new PivCheck.Blacklists.Plugins.PkiPlugin();
				plugin.PKIConfigInfo = config;

				// The method has no result: the certificate is accepted when VerifyOneCert returns
				// without throwing.
				plugin.VerifyOneCert(
							 new Application.Framework.Certificate("", context.Certificate, true),
							 "55555", DateTime.MaxValue, true, Application.Framework.CardType.PIVII);

			}
			catch (Application.Framework.BlacklistVerificationException e)
			{
				throw new PKIException(e.Message);
			}
		}

		/// <summary>
		/// Runs the full OCSP check with both strict chaining options switched off.
		/// </summary>
		public void ValidateOCSP(byte[] certificate, string[] servers, int timeout, CPVFlags flags, bool enforceCriticalKeyUsageExtension)
		{
			ValidateOCSP(certificate, servers, timeout, flags, enforceCriticalKeyUsageExtension, false, false);
		}

		/// <summary>
		/// Checks the certificate against the given OCSP responders only. A null servers array
		/// fails in the foreach with a NullReferenceException, which is not converted to
		/// PKIException. An empty array still selects OcspOnly, but with an empty responder list.
		/// </summary>
		public void ValidateOCSP(byte[] certificate, string[] servers, int timeout, CPVFlags flags, bool enforceCriticalKeyUsageExtension, bool useStrictAkidChaining, bool useStrictNameChaining)
		{
			try
			{
				List<PivCheck.Blacklists.Plugins.OcspConfigInfo> serverList = new List<PivCheck.Blacklists.Plugins.OcspConfigInfo>();

                foreach (string server in servers)
				{
                    serverList.Add(new PivCheck.Blacklists.Plugins.OcspConfigInfo(server, 
                                                                                false, 
                                                                                true, 
                                                                                true, 
                                                                                server == "lookupaia", 
                                                                                timeout));
				}
				
				PivCheck.Blacklists.Plugins.PKIConfigInfo config = new PivCheck.Blacklists.Plugins.PKIConfigInfo();
				config.PkiModel = PivCheck.Blacklists.Plugins.PKIModels.OcspOnly;
				config.OcspList = serverList;
				
				config.EnforceCriticalKeyUsageExtension = enforceCriticalKeyUsageExtension;
				config.UseStrictAKIDChaining = useStrictAkidChaining;
				config.UseStrictNameChaining = useStrictNameChaining;

				SetCPVFlags(flags, config);

				PivCheck.Blacklists.Plugins.PkiPlugin plugin = new PivCheck.Blacklists.Plugins.PkiPlugin();
				plugin.PKIConfigInfo = config;

                plugin.VerifyOneCert(
                             new Application.Framework.Certificate("", certificate, true),
                             "", DateTime.MaxValue, true, Application.Framework.CardType.PIVII);

			}
			catch (Application.Framework.BlacklistVerificationException e)
			{
				throw new PKIException(e.Message);
			}
		}

		/// <summary>
		/// Asks the given SCVP server about the certificate, always passing PKIFlags.AllFlags. The
		/// raw bytes are parsed with X509Certificate2 and converted to a BouncyCastle certificate,
		/// so bytes that fail to parse throw the parser's exception unwrapped.
		/// </summary>
		public void ValidateSCVP(byte[] certificate, string server, int timeout, string validationPolicy)
		{
			try
			{
				PivCheck.Blacklists.Plugins.ScvpConfig config = new PivCheck.Blacklists.Plugins.ScvpConfig();
				config.ScvpServer = server;
				config.Timeout = timeout;
				config.ValidationPolicy = validationPolicy;

				PivCheck.Blacklists.Plugins.Scvp scvp = new PivCheck.Blacklists.Plugins.Scvp(config, PivCheck.Blacklists.Plugins.PKIFlags.AllFlags);
				PivCheck.Blacklists.Plugins.ScvpResult result = scvp.PerformScvpCheck(Org.BouncyCastle.Security.DotNetUtilities.FromX509Certificate(new System.Security.Cryptography.X509Certificates.X509Certificate2(certificate)));

                // An invalid result without a communication error becomes a
                // BlacklistVerificationException, which the catch below turns into PKIException.
                // When CommunicationError is set, a plain Exception leaves the method unchanged,
                // so callers can tell a rejected certificate from a failed exchange.
                if (!result.Valid)
                {
                    if (string.IsNullOrEmpty(result.CommunicationError))
                    {
                        throw new Application.Framework.BlacklistVerificationException(result.FullErrorMessage);
                    }
                    else
                    {
                        throw new Exception(result.FullErrorMessage);
                    }
                }
			}
			catch (Application.Framework.BlacklistVerificationException e)
			{
				throw new PKIException(e.Message);
			}
		}

		/// <summary>
		/// Runs the CPV check with strict AKID and name chaining switched off.
		/// </summary>
		public void ValidateCPV(byte[] certificate, CPVFlags flags, string policy, bool enforceCriticalKeyUsageExtension)
		{
			ValidateCPV(certificate, flags, policy, enforceCriticalKeyUsageExtension, false, false);
		}

		public void ValidateCPV(byte[] certificate, CPVFlags flags, string policy, bool enforceCriticalKeyUsageExtension, bool useStrictAkidChaining, bool useStrictNameChaining)
		{
			try
			{
				PivCheck.Blacklists.Plugins.PKIConfigInfo config = new PivCheck.Blacklists.Plugins.PKIConfigInfo();
			    config.PkiModel = PivCheck.Blacklists.Plugins.PKIModels.CpvOnly;

			    config.EnforceCriticalKeyUsageExtension = enforceCriticalKeyUsageExtension;
			    config.UseStrictAKIDChaining = useStrictAkidChaining;
			    config.UseStrictNameChaining = useStrictNameChaining;

                // Creates the folder named by the new config's CrlFolder if it is missing;
                // CreateDirectory also creates any missing parent folders.
                if (!System.IO.Directory.Exists(config.CrlFolder))
                {
                    System.IO.Directory.CreateDirectory(config.CrlFolder);
                }

                SetCPVFlags(flags, config);

                // With a non-null policy, two entries are appended to the config's existing list:
                // first the caller's OID as a certificate policy, then the fixed OID as an
                // extended key usage. A null policy adds nothing.
                if (policy != null)
				{
                    PivCheck.Blacklists.Plugins.PolicyConfigInfo policyConfig = new PivCheck.Blacklists.Plugins.PolicyConfigInfo();
                    policyConfig.AgencyCodes = "*";
                    policyConfig.CardAuthentication = true;
                    policyConfig.ContentSigning = true;
                    policyConfig.DigitalSignature = true;
                    policyConfig.KeyManagement = true;
                    policyConfig.PivAuthentication = true;
                    policyConfig.ValidationPolicyOid = policy;
                    config.CertificatePolicyList.Add(policyConfig);

                    policyConfig = new PivCheck.Blacklists.Plugins.PolicyConfigInfo();
                    policyConfig.AgencyCodes = "*";
                    policyConfig.CardAuthentication = true;
                    policyConfig.ContentSigning = true;
                    policyConfig.DigitalSignature = true;
                    policyConfig.KeyManagement = true;
                    policyConfig.PivAuthentication = true;
                    policyConfig.ExtendedKeyUsage = true;
                    policyConfig.ValidationPolicyOid = "2.16.840.1.101.3.6.8";
                    config.CertificatePolicyList.Add(policyConfig);
				}

				PivCheck.Blacklists.Plugins.PkiPlugin plugin = new PivCheck.Blacklists.Plugins.PkiPlugin();
				plugin.PKIConfigInfo = config;

				plugin.VerifyOneCert(
							 new Application.Framework.Certificate("", certificate, true),
							 "55555", DateTime.MaxValue, true, Application.Framework.CardType.PIVII);

			}
			catch (Application.Framework.BlacklistVerificationException e)
			{
				throw new PKIException(e.Message);
			}
		}

		/// <summary>
		/// Parses CMS SignedData and returns the DER encoding of a certificate matching the first
		/// signer. The first signer either yields a certificate or throws "signature does not
		/// contain a signer", so later signers are never examined. With no signers at all, the
		/// method ends with "invalid signature data". When several certificates match, the first
		/// one in the collection is returned.
		/// </summary>
		public byte[] ExtractCertificate(byte[] signature)
		{
			CmsSignedData data = new CmsSignedData(signature);

			foreach (SignerInformation information in data.GetSignerInfos().GetSigners())
			{
				System.Collections.ICollection matches = data.GetCertificates("Collection").GetMatches(information.SignerID);

				if (matches.Count == 0)
				{
					throw new InvalidParameterException("signature does not contain a signer");
				}

				foreach (Org.BouncyCastle.X509.X509Certificate certificate in matches)
				{
					return certificate.GetEncoded();
				}
			}

			throw new InvalidParameterException("invalid signature data");
		}

		/// <summary>
		/// Copies each of the twelve single-bit CPVFlags into its config boolean; a field is true
		/// only when its bit is set. Example: flags 0x21 (IgnoreNotTimeValid | IgnoreWrongUsage)
		/// set IgnoreTimeNotValid and IgnoreWrongUsage true and the other ten false. AllFlags
		/// (0xFFF) sets all twelve true, and NoFlags sets all false.
		/// </summary>
		private static void SetCPVFlags(CPVFlags flags, PivCheck.Blacklists.Plugins.PKIConfigInfo config)
		{
			config.IgnoreTimeNotValid = (flags & CPVFlags.IgnoreNotTimeValid) == CPVFlags.IgnoreNotTimeValid;
			config.IgnoreCtlTimeNotValid = (flags & CPVFlags.IgnoreCtlNotTimeValid) == CPVFlags.IgnoreCtlNotTimeValid;
			config.IgnoreTimeNotNested = (flags & CPVFlags.IgnoreNotTimeNested) == CPVFlags.IgnoreNotTimeNested;
			config.IgnoreInvalidBasicConstraints = (flags & CPVFlags.IgnoreInvalidBasicConstraints) == CPVFlags.IgnoreInvalidBasicConstraints;
			config.AllowUnknownCA = (flags & CPVFlags.AllowUnknownCertificateAuthority) == CPVFlags.AllowUnknownCertificateAuthority;
			config.IgnoreWrongUsage = (flags & CPVFlags.IgnoreWrongUsage) == CPVFlags.IgnoreWrongUsage;
			config.IgnoreInvalidName = (flags & CPVFlags.IgnoreInvalidName) == CPVFlags.IgnoreInvalidName;
			config.IgnoreInvalidPolicy = (flags & CPVFlags.IgnoreInvalidPolicy) == CPVFlags.IgnoreInvalidPolicy;
			config.IgnoreEndRevocationUnknown = (flags & CPVFlags.IgnoreEndRevocationUnknown) == CPVFlags.IgnoreEndRevocationUnknown;
			config.IgnoreCtlSignerRevocationUnknown = (flags & CPVFlags.IgnoreCtlSignerRevocationUnknown) == CPVFlags.IgnoreCtlSignerRevocationUnknown;
			config.IgnoreCARevocationUnknown = (flags & CPVFlags.IgnoreCertificateAuthorityRevocationUnknown) == CPVFlags.IgnoreCertificateAuthorityRevocationUnknown;
			config.IgnoreRootRevocationUnknown = (flags & CPVFlags.IgnoreRootRevocationUnknown) == CPVFlags.IgnoreRootRevocationUnknown;
		}
	}
}
