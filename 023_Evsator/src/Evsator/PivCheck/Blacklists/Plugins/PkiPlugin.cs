/*
 * Validates the X.509 certificates read from a cardholder credential, and keeps the offline
 * certificate and CRL material that validation uses up to date. Initialize loads the PKI
 * configuration, creates the CRL folders, sets FIPS mode on the shared engine factory and logs the
 * settings. Verify walks the credential's certificates, skips those the configuration excludes,
 * runs VerifyOneCert on each and records Success, Revoked or Unknown on the audit session.
 * VerifyOneCert either asks SCVP servers, or validates the chain through the engine and then
 * checks policies, key identifier and name chaining, and OCSP status. Update downloads
 * certificates and CRLs by group, expands bundles, converts CRLs and imports certificates when
 * running as an administrator. Two static locks guard the shared AIA URL set and the
 * failed-certificate folders.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

using Evsator.Application.Framework;

using Com.Evsator.PivCheck.Crl.SQLite;

using log4net;

using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Pkix;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;
using Org.BouncyCastle.X509.Store;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Verify, VerifyOneCert and Update read _PkiConfigInfo without a null check, so Initialize (or
    /// the PKIConfigInfo setter) has to run before any of them.
    /// </summary>
    public class PkiPlugin : IBlacklistPlugin, IDisposable
    {
        /// <summary>
        /// Set only by Initialize; the private ConfigurationSerializer property reads it back.
        /// </summary>
        private IConfigurationSerializer _ConfigurationSerializer;
        /// <summary>
        /// After Initialize this is never null: a missing stored configuration is replaced by a
        /// default PKIConfigInfo. GetPkiFlags and VerifyOneCert read it on every call, so a value
        /// given through the setter takes effect on the next verification.
        /// </summary>
        private PKIConfigInfo _PkiConfigInfo;
        /// <summary>
        /// Static, so SaveCertificates calls from every plugin instance and thread write into the
        /// failed-certs folders one at a time.
        /// </summary>
        private static readonly object certLock = new object();
        /// <summary>
        /// Static lock guarding both the aiaUrls set and the rewrite of aiaurls.txt in SaveAiaInfo.
        /// </summary>
        private static readonly object aiaLock = new object();
        /// <summary>
        /// Key used by Initialize to load the configuration; it is also the only entry
        /// ConfigurationKeyNames reports.
        /// </summary>
        public const string PkiConfigKey = "Evsator.PivCheck.Plugins.Blacklist.Pki";

        /// <summary>
        /// Each read builds a new control instance; nothing is cached.
        /// </summary>
        public BlacklistControlBase BlacklistControl
        {
            get
            {
                return new PkiBlacklistControl();
            }
        }

        public PKIConfigInfo PKIConfigInfo
        {
            get { return _PkiConfigInfo; }
            set { _PkiConfigInfo = value; }
        }

        public ICollection<string> ConfigurationKeyNames
        {
            // A new list on every call, so a caller that changes it does not change what later
            // callers see.
            get { return new List<string> { PkiConfigKey }; }
        }

        private IConfigurationSerializer ConfigurationSerializer
        {
            get { return _ConfigurationSerializer; }
        }

        /// <summary>
        /// Disposes the engine factory reached through Engine.PkiEngineFactory, which is the same
        /// factory VerifyOneCert takes its engine from, rather than anything this instance created.
        /// </summary>
        public void Dispose()
        {
            Engine.PkiEngineFactory.Dispose();            
        }

        /// <summary>
        /// Treats null as an empty array, so two nulls are equal and null equals new byte[0]. A
        /// certificate with no Subject Key ID (null) therefore differs from any 20-byte SHA-1 hash
        /// but matches an empty AKID.
        /// </summary>
        private static bool CompareByteArrays(byte[] first, byte[] second)
        {
            if (first == null) first = new byte[0];
            if (second == null) second = new byte[0];

            if (first.Length != second.Length)
                return false;

            for (int i = 0; i < first.Length; ++i)
                if (first[i] != second[i])
                    return false;

            return true;
        }

        /// <summary>
        /// given an X.509 certificate, return its Authority Key Identifier
        /// </summary>
        /// <param name="certificate">the certificate, required</param>
        /// <returns>the AKID, if present, otherwise <code>null</code></returns>
        private static byte[] GetAuthorityKeyID(IX509Extension certificate)
        {
            Asn1OctetString bytes = certificate.GetExtensionValue(X509Extensions.AuthorityKeyIdentifier);
            if (bytes == null)
                return null;
            // A malformed extension is logged and reported as null rather than thrown;
            // CompareByteArrays then treats that null as an empty identifier.
            try
            {
                return new AuthorityKeyIdentifierStructure(bytes).GetKeyIdentifier();
            }
            catch (Exception e)
            {
                Logger.Warn("Caught exception while extracting AKID: " + e.Message);
            }
            return null;
        }

        /// <summary>
        /// given an X.509 certificate, return its Subject Key Identifier
        /// </summary>
        /// <param name="certificate">the certificate, required</param>
        /// <returns>the SKID, if present, otherwise <code>null</code></returns>
        private static byte[] GetSubjectKeyID(IX509Extension certificate)
        {
            Asn1OctetString bytes = certificate.GetExtensionValue(X509Extensions.SubjectKeyIdentifier);
            if (bytes == null)
                return null;
            // Same handling as for the AKID: a parse failure yields null, which callers compare as
            // an empty identifier.
            try
            {
                return new SubjectKeyIdentifierStructure(bytes).GetKeyIdentifier();
            }
            catch (Exception e)
            {
                Logger.Warn("Caught exception while extracting SKID: " + e.Message);
            }
            return null;
        }

        /// <summary>
        /// Builds the engine flag set by OR-ing one bit per enabled "ignore"/"allow" option; with
        /// every option false the result stays NoFlags. The same flags go to the engine, to SCVP
        /// and to the OCSP responder.
        /// </summary>
        private PKIFlags GetPkiFlags()
        {
            PKIFlags pkiFlags = PKIFlags.NoFlags;

            if (_PkiConfigInfo.AllowUnknownCA)
                pkiFlags |= PKIFlags.AllowUnknownCertificateAuthority;
            if (_PkiConfigInfo.IgnoreCtlSignerRevocationUnknown)
                pkiFlags |= PKIFlags.IgnoreCtlSignerRevocationUnknown;
            if (_PkiConfigInfo.IgnoreCtlTimeNotValid)
                pkiFlags |= PKIFlags.IgnoreCtlNotTimeValid;
            if (_PkiConfigInfo.IgnoreInvalidBasicConstraints)
                pkiFlags |= PKIFlags.IgnoreInvalidBasicConstraints;
            if (_PkiConfigInfo.IgnoreInvalidName)
                pkiFlags |= PKIFlags.IgnoreInvalidName;
            if (_PkiConfigInfo.IgnoreInvalidPolicy)
                pkiFlags |= PKIFlags.IgnoreInvalidPolicy;
            if (_PkiConfigInfo.IgnoreWrongUsage)
                pkiFlags |= PKIFlags.IgnoreWrongUsage;
            if (_PkiConfigInfo.IgnoreCARevocationUnknown)
                pkiFlags |= PKIFlags.IgnoreCertificateAuthorityRevocationUnknown;
            if (_PkiConfigInfo.IgnoreEndRevocationUnknown)
                pkiFlags |= PKIFlags.IgnoreEndRevocationUnknown;
            if (_PkiConfigInfo.IgnoreRootRevocationUnknown)
                pkiFlags |= PKIFlags.IgnoreRootRevocationUnknown;
            if (_PkiConfigInfo.IgnoreTimeNotNested)
                pkiFlags |= PKIFlags.IgnoreNotTimeNested;
            if (_PkiConfigInfo.IgnoreTimeNotValid)
                pkiFlags |= PKIFlags.IgnoreNotTimeValid;

            return pkiFlags;
        }

        /// <summary>
        /// Loads the configuration first, because the folder paths and later settings all come from
        /// it.
        /// </summary>
        public void Initialize(IConfigurationSerializer configurationSerializer, ILicenseController licenseController)
        {
            _ConfigurationSerializer = configurationSerializer;
            _PkiConfigInfo = _ConfigurationSerializer.Get<PKIConfigInfo>(PkiConfigKey) ?? new PKIConfigInfo();

            // Both CRL folders are created up front so that downloads and CRL conversion in Update
            // find them present.
            if (!Directory.Exists(_PkiConfigInfo.CrlDistributionPointFolder))
                Directory.CreateDirectory(_PkiConfigInfo.CrlDistributionPointFolder);

            if (!Directory.Exists(_PkiConfigInfo.CrlFolder))
                Directory.CreateDirectory(_PkiConfigInfo.CrlFolder);

            // Set before any validation runs, because the factory hands out the engine that
            // VerifyOneCert uses.
            Engine.PkiEngineFactory.UseFips140 = licenseController.Options[LicenseOptions.FeatureFips140];

            // Writes the loaded settings to the log only when debug logging is on; see
            // DumpPkiConfiguration.
            DumpPkiConfiguration();

            // Initialize the PKI Updater's XML configuration file.

            new PkiUpdater().InitializeXmlFile();
        }

        /// <summary>
        /// Looked up on each access; it is static so the static helpers below can log too.
        /// </summary>
        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(PkiPlugin)); }
        }

        public string Name
        {
            get { return "PKI Plugin"; }
        }

        /// <summary>
        /// Number of URL groups already downloaded. It is kept as a field so the ProgressUpdate
        /// delegate created in Update reads the current value while the loop increments it.
        /// </summary>
        float progressStep;

        /// <summary>
        /// Every failure is caught and logged at the end, so the caller gets no exception and no
        /// signal that the update stopped partway.
        /// </summary>
        public void Update(BlacklistProgress progress)
        {
            try
            {
                Logger.Debug("Performing PKI background update.");

                //
                // Working folder and group file path.
                //

                string workingFolder = Path.Combine(Directories.DataDir, "certs");
                // The group definitions come from the updater XML file that Initialize prepares in
                // the application's config folder.
                string groupsFilePath = Path.Combine(Path.Combine(Directories.AppDir, "config"), "pkiupdater.xml");
                // Downloaded CRLs go to the CRL folder, and the conversion step below reads the
                // same folder, so both variables hold the same path.
                string cdpFolder = _PkiConfigInfo.CrlFolder;

                //
                // CRL DP folder, used to convert CRLs to QCRLs.
                //

                string convertTo = _PkiConfigInfo.CrlFolder;

                //
                // Setup the PKI Updater.
                //

                PkiUpdater pkiUpdater = new PkiUpdater();

                // Each group carries its own URL list and allowed file extensions; the group count
                // sizes the progress bar.
                IDictionary<string, UrlGroup> groups = pkiUpdater.LoadGroups(groupsFilePath);

                // One slot per group plus one extra slot. With 3 groups the total is 4, so each
                // group fills a quarter of the overall bar.
                float totalProgressSteps = groups.Count + 1;
                progressStep = 0;

                // Maps the updater's per-task percent into the overall bar. With 4 slots,
                // progressStep 1 and a reported 50 percent: 50/4 + 1*100/4 = 12.5 + 25 = 37.5,
                // which Math.Round's default to-even rounding turns into 38.
                pkiUpdater.ProgressUpdate += delegate(int percent, string msg)
                {
                    float overallPercent = percent / totalProgressSteps + progressStep * 100 / totalProgressSteps;
                    progress(msg, (int)Math.Round(overallPercent), 100);
                };

                //
                // Process groups, downloading and importing as we go.
                //

                Logger.Debug("Downloading certs and CRLs...");

                // progressStep is incremented only after a group finishes, so progress reported
                // during a group is placed inside that group's slot.
                foreach (UrlGroup g in groups.Values)
                {
                    pkiUpdater.DownloadUrls(g.Urls, g.ValidExtensions, workingFolder, cdpFolder);
                    progressStep++;
                }

                //
                // Expand Bundles
                //

                pkiUpdater.ExpandBundles(workingFolder);

                //
                // Since we're working "offline", we need to convert CRLs to QCRLs for faster validation at runtime.
                //

                Logger.Debug("Converting CRLs to QCRLs...");
                // The empty delegate means conversion reports no progress of its own.
                pkiUpdater.ConvertCrls(convertTo, delegate { });

                //
                // Admin imports certs.
                //

                WindowsIdentity identity = WindowsIdentity.GetCurrent();
                // The role check uses the identity of the running process, not of the user at the
                // card reader.
                WindowsPrincipal principal = new WindowsPrincipal(identity);

                // Import into the certificate store is attempted only when the process holds the
                // built-in Administrator role; otherwise the downloaded files stay in the working
                // folder.
                if (true == principal.IsInRole(WindowsBuiltInRole.Administrator))
                {
                    Logger.Debug("Importing certs...");
                    pkiUpdater.ImportCerts(workingFolder);
                }
                else
                {
                    Logger.Debug("Non-admin, skipping cert import.");
                }

                Logger.Debug("PKI background update complete.");
            }
            catch (Exception ex)
            {
                // Only the message is logged, not the stack trace.
                Logger.ErrorFormat("Error during update: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Treats default/MinValue, MaxValue and midnight of 1900-01-01 as "no date". Equals
        /// compares ticks only, so the Kind of the value plays no part.
        /// </summary>
        private bool IsEmptyDateTime(DateTime dt)
        {
            if (DateTime.MinValue.Equals(dt)) return true;
            if (DateTime.MaxValue.Equals(dt)) return true;
            if (new DateTime().Equals(dt)) return true;
            if (new DateTime(1900, 1, 1, 0, 0, 0).Equals(dt)) return true;
            return false;
        }

        /// <summary>
        /// Checks every selected certificate in turn and stops at the first failure.
        /// session.PkiResult becomes Success only when the loop finishes without an exception; on
        /// failure it is set to Revoked or Unknown and the exception is rethrown to the caller.
        /// </summary>
        public void Verify(ICardholderCredentials credential, bool interactive, IAuditSession session)
        {
            Logger.Debug("Verifying card certificates for card " + credential.CardId + ".");

            try
            {
                foreach (ICertificate certificate in credential.Certificates)
                {
                    // Null entries in the certificate list are skipped instead of failing the
                    // card.
                    if (certificate == null) continue;

                    // if either CheckOptionalCertificates is true, or thisCertificate is Required, then proceed to check
                    // if CheckSigningCertificatesis true, or this certificate is not sign certificate, or this certificate is "digital signature" certificate (when PIVI card), then proceed to check
                    if (!(_PkiConfigInfo.CheckOptionalCertificates || certificate.Required)) continue;

                    // Skips a certificate whose lower-cased name contains "signature" but not
                    // "digital signature", unless CheckSigningCertificates is on. For example
                    // "Content Signature" is skipped, while "X.509 Certificate for Digital
                    // Signature" is always checked.
                    if (!(_PkiConfigInfo.CheckSigningCertificates || certificate.Name.ToLower().IndexOf("signature", StringComparison.Ordinal) <= -1 ||
                        certificate.Name.ToLower().IndexOf("digital signature", StringComparison.Ordinal) >= 0))
                        continue;

                    // A card ID containing a hyphen is handled as PIV-I. The card ID chosen here
                    // drives agency-code policy matching and also names the failed-certs folder,
                    // so every PIV-I card saves into the same folder.
                    string cardId = credential.CardId;
                    if (cardId.IndexOf("-", StringComparison.Ordinal) > -1) // PIV-I
                    {
                        // To accommodate longer PIV-I FASCN value, we will hardcode FASCN with 32 nines.
                        // Cert policy OID will match against PIVI policy.
                        cardId = "99999999999999999999999999999999";
                        Logger.DebugFormat("Using PIV-I FASC-N for the card ID.");
                    }

                    // AIA and CRL distribution point URLs are recorded before validation, so they
                    // are captured even for a certificate that then fails.
                    SaveAiaInfo(certificate.Content);

                    try
                    {
                        // Each certificate sets its own NextUpdate inside VerifyOneCert; the
                        // credential value is updated from it below.
                        VerifyOneCert(certificate, cardId, credential.ExpirationDate, interactive, credential.CardType);
                    }
                    catch (BlacklistVerificationException e)
                    {
                        // The certificate is flagged before the exception is rebuilt with its name
                        // prefixed. The original message text is kept, so "revoked" still reaches
                        // the outer catch.
                        certificate.FailedValidation = true;

                        // Prefix message with cert name if possible...
                        throw new BlacklistVerificationException((!string.IsNullOrEmpty(certificate.Name) ? "[" + certificate.Name + "] " : "") + e.Message);
                    }

                    // Keeps the earliest NextUpdate across the verified certificates. If the
                    // credential's date is empty (for example 1900-01-01) it takes the
                    // certificate's date; otherwise it takes the certificate's date only when that
                    // is earlier.
                    if (IsEmptyDateTime(credential.NextUpdate) || credential.NextUpdate > certificate.NextUpdate)
                    {
                        credential.NextUpdate = certificate.NextUpdate;
                    }

                    Logger.DebugFormat("Using NextUpdate = {0} for card with number {1}.", credential.NextUpdate, credential.CardId);
                }

                // Reached only when no certificate threw; a card whose certificates were all
                // skipped also ends up as Success.
                session.PkiResult = PkiResults.Success;
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Error during PKI validation: {0}", e.Message);
                // Only a BlacklistVerificationException whose message contains "revoked" maps to
                // Revoked. "Certificate is revoked." from OCSP gives Revoked, while "Revocation
                // status could not be determined." contains "revocation" but not "revoked" and
                // gives Unknown.
                bool isBlacklistVerificationException = (e is BlacklistVerificationException);

                session.PkiResult = isBlacklistVerificationException && e.Message.ToLower().IndexOf("revoked", StringComparison.Ordinal) > -1 ?
                    PkiResults.Revoked : PkiResults.Unknown;
                // Rethrows the original exception unchanged, so the caller still sees the
                // exception type that decided the result.
                throw;
            }
        }

        /// <summary>
        /// Throws BlacklistVerificationException when the certificate is judged invalid and a plain
        /// Exception when its status could not be decided; Verify turns that difference into the
        /// session result. A normal return means the certificate passed, with NextUpdate set on it.
        /// </summary>
        public void VerifyOneCert(ICertificate certificate, string cardId, DateTime chuidExpiration, bool interactive, CardType cardType)
        {
            // Start w/the presumption that yea, all is well out there.

            Logger.DebugFormat("Verifying the {0} certificate.", certificate.Name);

            // The full certificate bytes are written to the debug log as hex.
            Logger.DebugFormat("Raw certificate data: {0}", Util.ToHexString(certificate.Content));

            // Collects soft failures that the configuration allows. Only the chain-validation
            // branch acts on it, by saving the path at the end.
            bool warn = false;

            // Rebuilt on every call, so flag changes in the configuration apply right away.
            PKIFlags pkiFlags = GetPkiFlags();

            X509CertificateParser certParser = new X509CertificateParser();
            // A null parse result is handled as a malformed certificate just below.
            X509Certificate x509Cert = certParser.ReadCertificate(certificate.Content);

            if (x509Cert == null)
            {
                // An empty path list makes SaveCertificates write only the raw leaf bytes; nothing
                // is saved when the content is empty.
                if (_PkiConfigInfo.SaveFaultyCertificatePaths && certificate.Content != null && certificate.Content.Length > 0)
                    SaveCertificates(cardId, certificate, new List<X509Certificate>());

                throw new BlacklistVerificationException(certificate.Name + ": The certificate is malformed.");
            }

            Logger.Debug("Certificate is not malformed.");

            // Check CHUID expiration date. This is not part of X509.

            if (chuidExpiration != new DateTime() && chuidExpiration.Year > 2000)
            {
                DateTime chuidExpirationDate = chuidExpiration.ToUniversalTime();

                // Compares whole UTC dates, so a CHUID that expires today already counts as
                // expired.
                if (chuidExpirationDate.Date <= DateTime.UtcNow.Date)
                    throw new BlacklistVerificationException("CHUID is expired");

                // Also compares dates only: a certificate NotAfter of 2030-06-02 against a CHUID
                // expiry of 2030-06-01 counts as beyond it, while the same day does not.
                if (x509Cert.NotAfter.ToUniversalTime().Date > chuidExpiration.ToUniversalTime().Date)
                {
                    // Only the four standard PIV certificates are held to the CHUID expiration;
                    // any other certificate may outlive it.

                    bool isKeyForMessageOnly = certificate.Name.IndexOf("X.509 Certificate for Digital Signature") == -1
                        && certificate.Name.IndexOf("X.509 Certificate for Key Management") == -1
                        && certificate.Name.IndexOf("X.509 Certificate for PIV Authentication") == -1
                        && certificate.Name.IndexOf("X.509 Certificate for Card Authentication") == -1;

                    // Example: "X.509 Certificate for Key Management" is one of the four standard
                    // names, so it fails here when nesting is enforced and otherwise only sets
                    // warn.
                    if (!isKeyForMessageOnly && _PkiConfigInfo.EnforceChuidExpirationNesting)
                        throw new BlacklistVerificationException(certificate.Name + " certificate notAfter date is beyond the CHUID's expiration");

                    // Certificates outside the four standard names pass this check silently.
                    if (!isKeyForMessageOnly)
                        warn = true;
                }
            }

            // The SCVP branch does no local chain, key identifier or OCSP checks and saves no
            // faulty paths; the server's answer decides.
            if (_PkiConfigInfo.PkiModel == PKIModels.ScvpOnly)
            {
                // Thrown outside the try below as a plain Exception, so Verify reports Unknown
                // rather than Revoked.
                if (!_PkiConfigInfo.ScvpList.Any(scvpConfig => scvpConfig.Enabled))
                    throw new Exception("No SCVP servers defined");

                Logger.DebugFormat("Performing SCVP verification for certificate {0}.", certificate.Name);

                // SCVP is independent...

                try
                {
                    // Counted up front so the loop can tell when it has reached the last enabled
                    // server and must turn its failure into an exception.
                    var enabledScvpCount = _PkiConfigInfo.ScvpList.Count(scvpConfig => scvpConfig.Enabled);

                    var triedScvpCount = 0;

                    foreach (var scvpConfig in _PkiConfigInfo.ScvpList)
                    {
                        if (scvpConfig.Enabled)
                        {
                            // Counted only for enabled servers, so the count can equal
                            // enabledScvpCount exactly on the last enabled one.
                            triedScvpCount++;
                            // The policy is set on the shared server entry, so it is held until the request is done.
                            lock (scvpConfig)
                            {
                            // The policy comes from PolicyList, not CertificatePolicyList, and
                            // uses certificate-policy entries only. Only the first returned OID is
                            // sent; with no match the policy is cleared to null.
                            var pol = GetPolicy(_PkiConfigInfo.PolicyList, cardId, certificate.Name, false, cardType == CardType.PIVI);
                            scvpConfig.ValidationPolicy = pol.Count > 0 ? pol[0] : null;

                            // A new Scvp client is made for each server with the current flags.
                            var scvpResult = new Scvp(scvpConfig, pkiFlags).PerformScvpCheck(x509Cert);

                            Logger.DebugFormat("SCVP result ({0}): {1}{2}", scvpConfig.ScvpServer, scvpResult.Valid, scvpResult.Valid ? "" : " (" + scvpResult.FullErrorMessage + ")");

                            // Overwritten by each server tried, so the NextUpdate left behind is
                            // that of the last server queried.
                            certificate.NextUpdate = scvpResult.NextUpdateTime;

                            // Stop processing if there's a success, thus only the first success is processed w/no additional SCVP
                            // checks necessary if there is a marker list with multiple URLs; I realize this isn't pretty, but I
                            // didn't want to add the complexity of returning a collection of results w/an indication of success.

                            if (scvpResult.Valid)
                                break;

                            // When the last SCVP request fails, we need to do a bit of inspection to determine if the problem is
                            // more along the lines of a revocation unknown, cert not yet valid, key usage not valid, etc.

                            if (triedScvpCount == enabledScvpCount)
                            {
                                // A failure with no communication error and a reply status other
                                // than RevocationOffline or RevocationUnavailable means the server
                                // judged the certificate invalid. For example, a RevocationOffline
                                // reply instead ends up as a plain Exception, and Verify reports
                                // Unknown.
                                if (string.IsNullOrEmpty(scvpResult.CommunicationError)
                                    && scvpResult.ReplyStatus != "RevocationOffline" && scvpResult.ReplyStatus != "RevocationUnavailable")
                                    throw new BlacklistVerificationException(scvpResult.FullErrorMessage);

                                // This should possibly be a BlacklistVerificationException, but that could then show
                                // "Invalid" instead of a better choice of words...
                                throw new Exception(scvpResult.FullErrorMessage);
                            }
                            }
                        }
                    }
                }
                catch (BlacklistVerificationException)
                {
                    // Invalid-certificate exceptions pass through unchanged so Verify can still
                    // map them.
                    throw;
                }
                catch (Exception e)
                {
                    // Other failures are logged at error level and rethrown unchanged.
                    Logger.Error(string.Format("Error during SCVP: {0}", e.Message));
                    throw;
                }
            }
            else
            {
                // Declared outside the try because the key identifier, name chaining and OCSP
                // steps after it still need the issuer and the path.
                byte[] issuerCertBytes;
                IList<X509Certificate> certPath;

                try
                {
                    // The engine comes from the shared factory whose FIPS setting Initialize
                    // applied.
                    var engine = Engine.PkiEngineFactory.PkiEngine;

                    // The context bundles the raw certificate, the flags, the URL timeout and any
                    // policy or EKU constraints for one chain validation.
                    var vc = new Engine.SimpleCertValidationContext();

                    vc.CertificateBytes = certificate.Content;
                    vc.Flags = pkiFlags;
                    vc.URLRetrievalTimeout = _PkiConfigInfo.URLRetrievalTimeout;

                    // Certificate-policy OIDs are taken from CertificatePolicyList entries that
                    // are not marked EKU; the context field is set only when at least one matches.
                    IList<string> certificatePolicyList = GetPolicy(_PkiConfigInfo.CertificatePolicyList, cardId, certificate.Name, false, cardType == CardType.PIVI);
                    if (certificatePolicyList.Count > 0)
                        vc.CertificatePolicies = certificatePolicyList;

                    // The same list is read again, this time for EKU entries only, so one
                    // configured entry feeds either policies or EKUs, never both.
                    IList<string> extendedKeyUsageKeyPurposeList = GetPolicy(_PkiConfigInfo.CertificatePolicyList, cardId, certificate.Name, true, cardType == CardType.PIVI);
                    if (extendedKeyUsageKeyPurposeList.Count > 0)
                        vc.ExtendedKeyUsageKeyPurposes = extendedKeyUsageKeyPurposeList;

                    Logger.Debug("Validating certificate chain...");

                    // Any exception from here to the end of the try is caught below and rethrown
                    // as invalid, or as undecided when the cause is an unknown revocation.
                    var result = engine.ValidateCertificateChain(vc);

                    Logger.DebugFormat("Using NextUpdate = {0} for certificate {1}.", result.NextUpdate, certificate.Name);

                    // The engine's NextUpdate becomes the certificate's starting value; the OCSP
                    // step later may only move it earlier.
                    certificate.NextUpdate = result.NextUpdate;

                    issuerCertBytes = result.IssuerCertificateBytes;
                    // Code below treats certPath as ordered from the leaf upward: each certificate
                    // is compared with the one before it.
                    certPath = result.CertificateChain;

                    // Every certificate in the validated chain also feeds the AIA URL list, not
                    // just the card certificate.
                    foreach (X509Certificate x509Certificate in certPath)
                        SaveAiaInfo(x509Certificate.GetEncoded());

                    //
                    // Inline additional PKI policies as needed.
                    //

                    Logger.Debug("Validating 'keyUsage' criticality...");

                    // A certificate with no extensions or no keyUsage extension passes; only a
                    // keyUsage that is present but not critical counts.
                    foreach (X509Certificate cert in result.CertificateChain)
                    {
                        X509Extension ext = (cert.CertificateStructure.TbsCertificate.Extensions != null) ? cert.CertificateStructure.TbsCertificate.Extensions.GetExtension(X509Extensions.KeyUsage) : null;

                        if (ext != null && !ext.IsCritical)
                        {
                            // When enforced, this exception is caught by the catch below and
                            // rethrown as a BlacklistVerificationException with the same message.
                            if (_PkiConfigInfo.EnforceCriticalKeyUsageExtension)
                                throw new BlacklistVerificationException("Certificate path validation has failed because a certificate in the path contains a key usage extension that is not marked critical.");
                            else
                                warn = true;
                        }
                    }

                    Logger.Debug("Successfully validated chain.");

                    // The PKIX policy build runs only when at least one policy or EKU OID was
                    // selected.
                    if (certificatePolicyList.Count > 0
                        || extendedKeyUsageKeyPurposeList.Count > 0)
                    {
                        Logger.Debug("Verifying certificate policies and EKU purposes.");

                        // Builds a log line such as "oid1, oid2", or "None" when the list is
                        // empty.
                        StringBuilder cp = new StringBuilder();
                        foreach (var oid in certificatePolicyList)
                        {
                            if (cp.Length > 0)
                                cp.Append(", ");
                            cp.Append(oid);
                        }
                        if (cp.Length == 0)
                            cp.Append("None");

                        Logger.Debug("- Selected certificate policy OID(s): " + cp);

                        StringBuilder eop = new StringBuilder();
                        foreach (var oid in extendedKeyUsageKeyPurposeList)
                        {
                            if (eop.Length > 0)
                                eop.Append(", ");
                            eop.Append(oid);
                        }
                        if (eop.Length == 0)
                            eop.Append("None");

                        Logger.Debug("- Selected EKU purpose OID(s): " + eop);

                        // Builds a separate PKIX path over the returned chain; a failure there
                        // lands in the catch below as an invalid certificate.
                        VerifyCertPolicies(result.CertificateChain, vc.Certificate,
                            certificatePolicyList, extendedKeyUsageKeyPurposeList);

                        Logger.Debug("- Successfully verified certificate policies and EKU purposes.");
                    }
                }
                catch (Exception e)
                {
                    // Every failure in chain validation, keyUsage or policy checks arrives here
                    // and is sorted into two outcomes.
                    Logger.DebugFormat("Error during cert chain validation: {0}", e.Message);

                    //
                    // Special exception, which we do not want to flow up via "Error" > "Unknown."
                    //

                    if (e.InnerException != null && e.InnerException.Message == "unknown revocation")
                    {
                        Logger.Debug("Treating as an error rather than validation failure since only revocation unknown was found.");
                        // A plain Exception makes Verify report Unknown instead of Revoked or
                        // invalid.
                        throw new Exception(e.Message);
                    }

                    //
                    // Otherwise, return Invalid.
                    //

                    throw new BlacklistVerificationException(e.Message);
                }

                //
                // Sanity check.
                //

                Logger.InfoFormat("CPV for {0} (Required: {1}) is OK.", certificate.Name, certificate.Required);

                // A certificate without a Subject Key ID fails this check, because
                // CompareByteArrays compares its null against a 20-byte hash.
                using (SHA1 sha1 = SHA1.Create())
                {
                    //
                    // Check each subsequent certificate's Subject Key ID to see if it matches the SHA-1 of the
                    // certificate's public key bit string.
                    //
                    sha1.Initialize();
                    foreach (X509Certificate cert in certPath)
                    {
                        // PublicKeyData.GetBytes gives the subjectPublicKey bit string contents
                        // without the unused-bits byte, which is the input hashed here.
                        byte[] skidFromPublicKey = sha1.ComputeHash(cert.CertificateStructure.SubjectPublicKeyInfo.PublicKeyData.GetBytes());

                        // Strict AKID chaining turns a mismatch into a failure; otherwise it only
                        // sets warn.
                        if (!CompareByteArrays(GetSubjectKeyID(cert), skidFromPublicKey))
                        {
                            if (_PkiConfigInfo.UseStrictAKIDChaining)
                            {
                                throw new BlacklistVerificationException(
                                    certificate.Name + ": A certificate's Subject Key ID does not match the SHA-1 hash of its Public Key.");
                            }
                            warn = true;
                        }
                    }
                }

                {
                    //
                    // Issuer certificate check, w/configured behavior for most collected errors.
                    //

                    X509Name lastIssuer = null;
                    // Starts empty; the first certificate in the path is never compared, so this
                    // starting value is not used in a comparison.
                    byte[] lastAkid = new byte[0];

                    foreach (X509Certificate cert in certPath)
                    {
                        // Reference comparison skips only the leaf at index 0; every later
                        // certificate is checked against its predecessor.
                        if (cert != certPath[0])
                        {
                            // The issuer's SKID must equal the AKID of the certificate before it.
                            // For example, if the leaf's AKID is X, the next certificate's SKID
                            // must be X, and if both are missing the two empties compare equal.
                            if (!CompareByteArrays(GetSubjectKeyID(cert), lastAkid))
                            {
                                if (_PkiConfigInfo.UseStrictAKIDChaining)
                                {
                                    throw new BlacklistVerificationException(
                                        string.Format("{0}: A CA's Subject Key ID does not match the subordinate certificate's Authority Key ID.",
                                        certificate.Name));
                                }
                                warn = true;
                            }

                            // The issuer's subject DN must be equivalent to the previous
                            // certificate's issuer DN; without strict name chaining a mismatch
                            // only sets warn.
                            if (lastIssuer != null && !lastIssuer.Equivalent(cert.SubjectDN))
                            {
                                if (_PkiConfigInfo.UseStrictNameChaining)
                                {
                                    throw new BlacklistVerificationException(string.Format(
                                        "{0}: The issuer certificate's subject DN ({1}) does not match the subordinate certificate's issuer DN ({2}).",
                                        certificate.Name, cert.SubjectDN, lastIssuer));
                                }
                                warn = true;
                            }
                        }

                        // Updated after the checks so the next certificate is compared with this
                        // one's AKID and issuer DN.
                        lastAkid = GetAuthorityKeyID(cert);
                        lastIssuer = cert.IssuerDN;
                    }

                    // Every model except CpvOnly needs the issuer certificate for OCSP, so an
                    // empty result fails the certificate here.
                    if (_PkiConfigInfo.PkiModel != PKIModels.CpvOnly)
                    {
                        if (issuerCertBytes == null || issuerCertBytes.Length == 0)
                        {
                            string endCerttMessage = string.Format(
                                "Could not obtain issuer for certificate {0}.", certificate.Name);

                            Logger.Info(endCerttMessage);

                            throw new BlacklistVerificationException(endCerttMessage);
                        }
                    }

                    Logger.InfoFormat("Issuer certificate for {0} (Required: {1}) is OK.", certificate.Name, certificate.Required);

                    // OCSP runs for every model except CpvOnly and checks only the card
                    // certificate, using the issuer returned by the engine.
                    if (_PkiConfigInfo.PkiModel != PKIModels.CpvOnly)
                    {
                        X509CertificateParser issuerCertParser = new X509CertificateParser();
                        // Parsed into the issuer argument the OCSP request needs.
                        X509Certificate x509IssuerCert = issuerCertParser.ReadCertificate(issuerCertBytes);

                        //
                        // See if we need to check the cert's AIA extension to convert lookup ocsp to something more informative.
                        //

                        List<OcspConfigInfo> ocspConfigs = new List<OcspConfigInfo>();

                        // An enabled entry without AIA lookup is used as configured. An entry with
                        // AIA lookup is replaced by one responder per OCSP URL found in the card
                        // certificate, each taking that entry's nonce, signature and timeout
                        // settings; if the certificate has no such URL, the entry adds nothing.
                        foreach (OcspConfigInfo configInfo in _PkiConfigInfo.OcspList)
                        {
                            if (!configInfo.Enabled)
                                continue;

                            if (configInfo.AiaLookup)
                            {
                                //
                                // Process the AIA subject extension.
                                //

                                Asn1OctetString aiaExtension = x509Cert.GetExtensionValue(X509Extensions.AuthorityInfoAccess);

                                if (aiaExtension != null)
                                {
                                    //
                                    // Get the GeneralName-compatible data for the cert's URI for OCSP.
                                    //

                                    Asn1Sequence sequence = (Asn1Sequence)new Asn1InputStream(aiaExtension.GetOctetStream()).ReadObject();

                                    if (sequence != null)
                                    {
                                        for (int i = 0; i < sequence.Count; i++)
                                        {
                                            Asn1Sequence aiDataSequence = (Asn1Sequence)sequence[i];

                                            // Each AccessDescription is a pair of access method
                                            // and location; entries of any other size are skipped.
                                            if (aiDataSequence.Count != 2)
                                                continue;

                                            //
                                            // Demuxing logic for OCSP responders or repeaters only.
                                            //

                                            if (aiDataSequence[0].ToString() == "1.3.6.1.5.5.7.48.1")
                                            {
                                                // The location is read as an implicitly tagged IA5
                                                // string, hence the false argument; a location that
                                                // is not a tagged object makes the cast throw out of
                                                // VerifyOneCert as a plain exception.
                                                string aiaOcspUrl = DerIA5String.GetInstance((Asn1TaggedObject)aiDataSequence[1], false).GetString();
                                                ocspConfigs.Add(new OcspConfigInfo(aiaOcspUrl, configInfo.GenerateNonce, configInfo.ValidateResponseSignature, true, true, configInfo.Timeout));
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Entries without AIA lookup are queried as configured.
                                ocspConfigs.Add(configInfo);
                            }
                        }

                        // Treated as an invalid certificate, not as an undecided status.
                        if (ocspConfigs.Count == 0)
                            throw new BlacklistVerificationException("There are no OCSP responders or repeaters defined or enabled.");

                        // Aggregated result; it stays Unknown until some responder gives another
                        // answer.
                        OcspReturnCodes ocspResults = OcspReturnCodes.Unknown;

                        foreach (OcspConfigInfo ocspConfig in ocspConfigs)
                        {
                            // Further responders are tried only while the result is Unknown or
                            // Error. For example Error then Good ends as Good, and a first Good
                            // stops the loop.
                            if (ocspResults != OcspReturnCodes.Unknown && ocspResults != OcspReturnCodes.Error)
                                break;

                            OcspResponder responder = new OcspResponder(ocspConfig.Address, ocspConfig.Timeout);

                            DateTime nextUpdate = DateTime.MaxValue;
                            // nextUpdate starts at MaxValue so a responder that gives no time
                            // cannot pull the certificate's NextUpdate earlier.
                            OcspReturnCodes ocspResult = responder.ValidateCertificate(x509IssuerCert, x509Cert, ocspConfig.ValidateResponseSignature, ocspConfig.GenerateNonce, pkiFlags, ref nextUpdate);

                            // Keeps the earlier time. If the engine set next week and OCSP says
                            // tomorrow, tomorrow wins; a MaxValue left by the responder changes
                            // nothing unless NextUpdate was still unset.
                            if (certificate.NextUpdate == new DateTime() || certificate.NextUpdate > nextUpdate)
                            {
                                certificate.NextUpdate = nextUpdate;
                            }

                            Logger.DebugFormat("OcspResponder.ValidateCertificate():");
                            Logger.DebugFormat(" - OCSP Address .......... : {0}", ocspConfig.Address);
                            Logger.DebugFormat(" - OCSP Generate Nonce ... : {0}", ocspConfig.GenerateNonce);
                            Logger.DebugFormat(" - OCSP AIA Lookup ....... : {0}", ocspConfig.AiaLookup);
                            Logger.DebugFormat(" - OCSP Response Code .... : {0}", ocspResult);
                            Logger.DebugFormat(" - X.509 Issuer .......... : {0}", x509IssuerCert.SubjectDN);
                            Logger.DebugFormat(" - X.509 End Entity ...... : {0}", x509Cert.SubjectDN);
                            Logger.InfoFormat("OCSP {0} responded with {1} for certificate {2}.", ocspConfig.Address, ocspResult, x509Cert.SubjectDN);

                            //
                            // Keep any result other than unknown.
                            //

                            if (ocspResult != OcspReturnCodes.Unknown)
                                ocspResults = ocspResult;
                        }

                        // Revoked becomes an invalid exception whose message contains "revoked",
                        // which Verify maps to Revoked.
                        if (ocspResults == OcspReturnCodes.Revoked)
                            throw new BlacklistVerificationException("Certificate is revoked.");
                        // Error becomes a plain Exception, so Verify reports Unknown.
                        if (ocspResults == OcspReturnCodes.Error)
                            throw new Exception("Revocation status could not be determined.");
                        // Unknown is thrown as invalid; its message has no "revoked", so the
                        // session result is still Unknown.
                        if (ocspResults == OcspReturnCodes.Unknown)
                            throw new BlacklistVerificationException("Revocation status could not be determined.");
                    }
                
                    //
                    // Save any faulty cert paths to one of the configured folders.
                    //

                    if (_PkiConfigInfo.SaveFaultyCertificatePaths & warn)
                        SaveCertificates(cardId, certificate, certPath);
                }
            }
        }

        /// <summary>
        /// Builds a PKIX path with BouncyCastle from the engine's chain plus the end-entity
        /// certificate, enforcing the chosen policy OIDs and, through the custom checker, the EKU
        /// OIDs. Only success or failure matters; the built path is discarded.
        /// </summary>
        private static void VerifyCertPolicies(IEnumerable<X509Certificate> chain, X509Certificate endEntity, IEnumerable<string> policies,
                                               IEnumerable<string> extendedKeyUsages)
        {
            //
            // All the info we need to verify policies. The first cert to build a path gets to win the test...
            //

            IList existing = new ArrayList();
            // BouncyCastle's own set types, which PkixBuilderParameters expects.
            ISet trustAnchors = new HashSet();

            foreach (X509Certificate cert in chain)
            {
                existing.Add(cert);

                // Any self-issued certificate in the chain, meaning issuer DN equal to subject DN,
                // becomes a trust anchor, not only the last one.
                if (cert.IssuerDN.Equals(cert.SubjectDN))
                    trustAnchors.Add(new TrustAnchor(cert, null));
            }

            // Without a self-issued certificate in the chain no anchor exists and the path cannot
            // be built.
            if (trustAnchors.Count == 0)
                throw new Exception("No root certificates found.");

            // The end entity is added to the store so the builder can find the certificate the
            // selector asks for.
            existing.Add(endEntity);

            IX509Store certificateStore = X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(existing));

            X509CertStoreSelector selector = new X509CertStoreSelector {Certificate = endEntity};

            PkixBuilderParameters pkixBuilderParameters = new PkixBuilderParameters(trustAnchors, selector);

            pkixBuilderParameters.AddCertPathChecker(new PkiPluginPkixCertPathChecker(extendedKeyUsages));
            pkixBuilderParameters.AddStore(certificateStore);
            // Revocation is not checked again here; VerifyOneCert covers it through the engine and
            // OCSP.
            pkixBuilderParameters.IsRevocationEnabled = false;

            //
            // This isn't required since the checker class explicitly checks, but if you do need to configure it, do it here.
            //

            ISet initialPolicies = new HashSet(policies);
            // With no policy OIDs the initial policy set stays at the PKIX default, which accepts
            // any policy; with OIDs, the path must carry one of them explicitly.
            if (initialPolicies.Count != 0)
            {
                pkixBuilderParameters.SetInitialPolicies(initialPolicies);
                pkixBuilderParameters.IsExplicitPolicyRequired = true;
            }

            //
            // Now build 'er.
            //

            try
            {
                new PkixCertPathBuilder().Build(pkixBuilderParameters);
            }
            catch (Exception e)
            {
                // Unwraps to the innermost exception, so the message reported is that of the
                // deepest cause, such as the checker's, and the innermost exception becomes the
                // inner one.
                while (e != null && e.InnerException != null)
                    e = e.InnerException;

                throw new Exception(e.Message, e);
            }
        }

        /// <summary>
        /// Writes DER files under DataDir/failed-certs/&lt;cardID&gt;, named from the certificate
        /// name with an index. Files for the same card and certificate name are overwritten on each
        /// attempt because FileMode.Create truncates them.
        /// </summary>
        private static void SaveCertificates(string cardID, ICertificate endCertificate, IList<X509Certificate> path)
        {
            // Held for the whole write so concurrent saves for the same card do not interleave
            // files.
            lock (certLock)
            {
                try
                {
                    //
                    // Create the folder for failed certificates if it doesn't exist.
                    //

                    string failedCertsFolder = Path.Combine(Directories.DataDir, "failed-certs");

                    if (!Directory.Exists(failedCertsFolder))
                        Directory.CreateDirectory(failedCertsFolder);

                    //
                    // Create a per card_id folder if it doesn't exist. This single folder
                    // is used for all verification attempts for one card.
                    //

                    string cardFolder = Path.Combine(failedCertsFolder, cardID);

                    if (!Directory.Exists(cardFolder))
                        Directory.CreateDirectory(cardFolder);

                    //
                    // If no path list is available, save just the leaf.
                    //

                    if (path == null || path.Count == 0)
                    {
                        // Example: "  PIV  Auth " trims to "PIV  Auth", the double space becomes
                        // one, and spaces become underscores, giving "PIV_Auth_1.der". Three
                        // spaces in a row end up as two underscores.
                        string fileName2 = endCertificate.Name.Trim();
                        fileName2 = fileName2.Replace("  ", " ");
                        fileName2 = fileName2.Replace(" ", "_");
                        fileName2 = fileName2 + "_1.der";

                        using (FileStream fs = new FileStream(Path.Combine(cardFolder, fileName2), FileMode.Create))
                        {
                            // The leaf-only case uses index 1, the same file name a saved path
                            // uses for its first certificate.
                            fs.Write(endCertificate.Content, 0, endCertificate.Content.Length);
                        }
                    }

                    //
                    // Write what we've got.
                    //

                    else
                    {
                        // ReSharper disable once ForCanBeConvertedToForeach
                        for (int i = 0; i < path.Count; i++)
                        {
                            string fileName = endCertificate.Name.Trim();

                            fileName = fileName.Replace("  ", " ");
                            fileName = fileName.Replace(" ", "_");

                            // Indexes start at 1 and follow path order, so the leaf of a
                            // leaf-first path is _1.
                            fileName = fileName + "_" + (i + 1) + ".der";

                            using (FileStream fs = new FileStream(Path.Combine(cardFolder, fileName), FileMode.Create))
                            {
                                // GetEncoded gives the DER bytes of each path certificate.
                                byte[] encoded = path[i].GetEncoded();

                                fs.Write(encoded, 0, encoded.Length);
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    // Save failures are only logged, so they never change the verification result.
                    Logger.Warn("An error occurred while writing failed certificates: " + e.Message);
                }
            }
        }

        /// <summary>
        /// Process-wide set of AIA and CRL distribution point URLs; the bool values are not read,
        /// the dictionary is used only for its keys. Loaded lazily by SaveAiaInfo and guarded by
        /// aiaLock.
        /// </summary>
        private static Dictionary<string, bool> aiaUrls;

        /// <summary>
        /// Adds the certificate's AIA and CRL distribution point URLs to the shared set and
        /// rewrites aiaurls.txt sorted. Every failure is logged and swallowed so validation goes
        /// on.
        /// </summary>
        private static void SaveAiaInfo(byte[] cert)
        {
            lock (aiaLock)
            {
                try
                {
                    //
                    // Create the folder for AIA information if it doesn't exist.
                    //

                    string aiaFolder = Path.Combine(Directories.DataDir, "aia");

                    // The folder is checked on every call, so deleting it while the process runs
                    // is handled.
                    if (!Directory.Exists(aiaFolder))
                        Directory.CreateDirectory(aiaFolder);

                    // 
                    // Output file of URLs, which can also be imported via the PKI Updater's XML configuration file.
                    //

                    string aiaUrlsFile = Path.Combine(aiaFolder, "aiaurls.txt");

                    //
                    // Load once, which should allow flushing of old URLs by deleting the outfile.
                    //

                    if (aiaUrls == null)
                    {
                        // The set is read from the file only once per process. After the file is
                        // deleted, the next call writes it again from the URLs still held in
                        // memory.
                        aiaUrls = new Dictionary<string, bool>();

                        if (File.Exists(aiaUrlsFile))
                        {
                            using (StreamReader sw = File.OpenText(aiaUrlsFile))
                            {
                                string line;
                                // Each line becomes one key, so duplicate lines in the file
                                // collapse into one entry.
                                while ((line = sw.ReadLine()) != null)
                                    aiaUrls[line] = true;
                            }
                        }
                    }

                    //
                    // Mine certificate for AIA URLs.
                    //

                    X509CertificateParser certParser = new X509CertificateParser();
                    // Parsed with BouncyCastle so the extensions can be read as ASN.1.
                    X509Certificate cCert = certParser.ReadCertificate(cert);

                    //
                    // Even if problems, don't bomb the CPV, this is just a notification step.
                    //

                    if (cCert == null)
                        return;

                    //
                    // Collect AIA info.
                    //

                    Asn1OctetString aiaExtension = cCert.GetExtensionValue(X509Extensions.AuthorityInfoAccess);

                    if (aiaExtension != null)
                    {
                        // Unlike the OCSP step in VerifyOneCert, every access method is collected
                        // here, not only OCSP locations.
                        Asn1Sequence sequence = (Asn1Sequence)new Asn1InputStream(aiaExtension.GetOctetStream()).ReadObject();

                        if (sequence != null)
                        {
                            // ReSharper disable once ForCanBeConvertedToForeach
                            for (int i = 0; i < sequence.Count; i++)
                            {
                                Asn1Sequence aiData = (Asn1Sequence)sequence[i];

                                if (aiData.Count == 2)
                                {
                                    // A location that is not a tagged IA5 string throws into the
                                    // catch below. URLs already added stay in memory and are
                                    // written out on the next successful call.
                                    string url = DerIA5String.GetInstance((Asn1TaggedObject)aiData[1], false).GetString();
                                    Logger.DebugFormat("Found AIA URL: {0}", url);
                                    aiaUrls[url] = true;
                                }
                            }
                        }
                    }

                    //
                    // Collect CRL DP info.
                    //

                    // http://stackoverflow.com/questions/8917888/accessing-crl-distribution-point-from-x509certificate2

                    Asn1OctetString crlDpExtension = cCert.GetExtensionValue(X509Extensions.CrlDistributionPoints);

                    if (crlDpExtension != null)
                    {
                        // The extension value is a sequence of DistributionPoint entries.
                        Asn1Sequence seqDp = (Asn1Sequence)Asn1Object.FromByteArray(crlDpExtension.GetOctets());

                        // ReSharper disable once LoopCanBeConvertedToQuery
                        foreach (Asn1Encodable dp in seqDp)
                        {
                            // The cast to GeneralNames expects the full-name form of the
                            // distribution point; an exception here is handled by the catch below
                            // and the file is not rewritten on this call.
                            DistributionPointName distPuntName = DistributionPoint.GetInstance(dp).DistributionPointName;
                            GeneralNames generalNames = (GeneralNames)distPuntName.Name;

                            // ReSharper disable once ForCanBeConvertedToForeach
                            foreach (GeneralName name in generalNames.GetNames())
                            {
                                // This includes all general names, so we take only the URIs
                                if (name.TagNo == GeneralName.UniformResourceIdentifier)
                                {
                                    Logger.DebugFormat("Found CRL DP URL: {0}", name.Name);
                                    // Only URI names are kept; other general name kinds in the
                                    // same point are ignored.
                                    aiaUrls[name.Name.ToString()] = true;
                                }
                            }
                        }
                    }

                    //
                    // Final/consistent ordering, which is important for the PKI Updater configuration file.
                    //

                    List<string> urls = new List<string>(aiaUrls.Keys);

                    // Sorted with the default string comparer so the file keeps the same order
                    // from one run to the next.
                    urls.Sort();

                    //
                    // Rewrite the entire list, so that we don't need to deal with flushing old keys.
                    //

                    using (FileStream fs = new FileStream(aiaUrlsFile, FileMode.Create, FileAccess.Write))
                    using (StreamWriter sw = new StreamWriter(fs))
                    {
                        // One URL per line, the same format the loader above reads back.
                        foreach (string url in urls)
                        {
                            sw.WriteLine(url);
                        }
                    }
                }
                catch (Exception e)
                {
                    // Logged at error level but not rethrown; Verify and VerifyOneCert carry on
                    // regardless.
                    Logger.ErrorFormat("Error saving AIA information: {0}", e.Message);
                }
            }
        }

        /// <summary>
        /// Returns at once unless debug logging is enabled, so none of the configuration is
        /// formatted otherwise.
        /// </summary>
        private void DumpPkiConfiguration()
        {
            if (!Logger.IsDebugEnabled)
                return;

            Logger.Debug("PKI configuration:");
            Logger.Debug(" - Check optional certificates .................... : " + _PkiConfigInfo.CheckOptionalCertificates);
            Logger.Debug(" - Check signing certificates ..................... : " + _PkiConfigInfo.CheckSigningCertificates);
            Logger.Debug(" - Enforce CHUID expiration nesting ............... : " + _PkiConfigInfo.EnforceChuidExpirationNesting);
            Logger.Debug(" - Enforce critical keyUsage extension ............ : " + _PkiConfigInfo.EnforceCriticalKeyUsageExtension);
            Logger.Debug(" - URL retrieval timeout .......................... : " + _PkiConfigInfo.URLRetrievalTimeout);
            Logger.Debug(" - Use strict AKID-SKID chaining .................. : " + _PkiConfigInfo.UseStrictAKIDChaining);
            Logger.Debug(" - Use strict name chaining ....................... : " + _PkiConfigInfo.UseStrictNameChaining);
            Logger.Debug(" - Allow unknown CA ............................... : " + _PkiConfigInfo.AllowUnknownCA);
            Logger.Debug(" - Certificate policy list ........................ : ");

            foreach (PolicyConfigInfo policyConfig in _PkiConfigInfo.CertificatePolicyList)
            {
                Logger.Debug("    - Object identifier (OID) ..................... : " + policyConfig.ValidationPolicyOid);
                Logger.Debug("    - Object identifier usage type ................ : " + (policyConfig.ExtendedKeyUsage ? "EKU" : "Certificate Policy"));
                Logger.Debug("    - Agency codes ................................ : " + policyConfig.AgencyCodes);
                Logger.Debug("    - Credential type ............................. : " + (policyConfig.Type == PolicyConfigInfo.CredentialType.PIV ? "PIV" : (policyConfig.Type == PolicyConfigInfo.CredentialType.PIVI ? "PIV-I" : "Any")));
                Logger.Debug("    - X.509 certificate for card authentication ... : " + policyConfig.CardAuthentication);
                Logger.Debug("    - X.509 certificate for content signing ....... : " + policyConfig.ContentSigning);
                Logger.Debug("    - X.509 certificate for digital signatures .... : " + policyConfig.DigitalSignature);
                Logger.Debug("    - X.509 certificate for key management ........ : " + policyConfig.KeyManagement);
                Logger.Debug("    - X.509 certificate for PIV authentication .... : " + policyConfig.PivAuthentication);
                // A separator goes after every entry except the last, found by reference against
                // LastOrDefault.
                if (policyConfig != _PkiConfigInfo.CertificatePolicyList.LastOrDefault()) Logger.Debug("    -------------------------------------------------");
            }
            if (_PkiConfigInfo.CertificatePolicyList.Count == 0)
                Logger.Debug("    - None");

            Logger.Debug(" - CRL distribution point folder .................. : " + _PkiConfigInfo.CrlDistributionPointFolder);
            Logger.Debug(" - CRL folder ..................................... : " + _PkiConfigInfo.CrlFolder);
            Logger.Debug(" - Ignore CA revocation unknown ................... : " + _PkiConfigInfo.IgnoreCARevocationUnknown);
            Logger.Debug(" - Ignore CTL signer revocation unknown ........... : " + _PkiConfigInfo.IgnoreCtlSignerRevocationUnknown);
            Logger.Debug(" - Ignore CTL time not valid ...................... : " + _PkiConfigInfo.IgnoreCtlTimeNotValid);
            Logger.Debug(" - Ignore end entity revocation unknown ........... : " + _PkiConfigInfo.IgnoreEndRevocationUnknown);
            Logger.Debug(" - Ignore invalid basic constraints ............... : " + _PkiConfigInfo.IgnoreInvalidBasicConstraints);
            Logger.Debug(" - Ignore invalid name ............................ : " + _PkiConfigInfo.IgnoreInvalidName);
            Logger.Debug(" - Ignore invalid policy .......................... : " + _PkiConfigInfo.IgnoreInvalidPolicy);
            Logger.Debug(" - Ignore root revocation unknown ................. : " + _PkiConfigInfo.IgnoreRootRevocationUnknown);
            Logger.Debug(" - Ignore time not nested ......................... : " + _PkiConfigInfo.IgnoreTimeNotNested);
            Logger.Debug(" - Ignore time not valid .......................... : " + _PkiConfigInfo.IgnoreTimeNotValid);
            Logger.Debug(" - Ignore wrong usage ............................. : " + _PkiConfigInfo.IgnoreWrongUsage);
            Logger.Debug(" - OCSP list ...................................... : ");
            foreach (OcspConfigInfo ocspConfig in _PkiConfigInfo.OcspList)
            {
                Logger.Debug("    - OCSP address ................................ : " + ocspConfig.Address);
                Logger.Debug("    - Lookup authority information access ......... : " + ocspConfig.AiaLookup);
                Logger.Debug("    - Enabled (use this OCSP) ..................... : " + ocspConfig.Enabled);
                Logger.Debug("    - Generate nonce .............................. : " + ocspConfig.GenerateNonce);
                Logger.Debug("    - OCSP timeout ................................ : " + ocspConfig.Timeout);
                Logger.Debug("    - Validate OCSP response signature ............ : " + ocspConfig.ValidateResponseSignature);
                if (ocspConfig != _PkiConfigInfo.OcspList.LastOrDefault()) Logger.Debug("    -------------------------------------------------");
            }
            if (_PkiConfigInfo.OcspList.Count == 0)
                Logger.Debug("       - None");

            Logger.Debug(" - PKI model ...................................... : " + _PkiConfigInfo.PkiModel);
            Logger.Debug(" - SCVP list ...................................... : ");
            foreach (ScvpConfig scvpConfig in _PkiConfigInfo.ScvpList)
            {
                Logger.Debug("    - SCVP server address ......................... : " + scvpConfig.ScvpServer);
                Logger.Debug("       - Check List ............................... :");

                foreach (string check in scvpConfig.Checks)
                {
                    Logger.Debug("          - " + check);
                }

                if(scvpConfig.Checks.Count == 0)
                {
                    Logger.Debug("          - None");
                }
                Logger.Debug("       - Lookup authority information access ...... : " + scvpConfig.Checks);
                Logger.Debug("       - Enabled (use this OCSP) .................. : " + scvpConfig.Enabled);
                Logger.Debug("       - Include inhibit any policy ............... : " + scvpConfig.IncludeInhibitAnyPolicy);
                Logger.Debug("       - Include inhibit policy mapping ........... : " + scvpConfig.IncludeInhibitPolicyMapping);
                Logger.Debug("       - Include require explicit policy .......... : " + scvpConfig.IncludeRequireExplicitPolicy);
                Logger.Debug("       - Include trust anchors .................... : " + scvpConfig.IncludeTrustAnchors);
                Logger.Debug("       - Include user policy set .................. : " + scvpConfig.IncludeUserPolicySet);
                Logger.Debug("       - Request text ............................. : " + scvpConfig.RequestorText);
                Logger.Debug("       - Require explicit policy .................. : " + scvpConfig.RequireExplicitPolicy);
                Logger.Debug("       - Sign ..................................... : " + scvpConfig.Sign);
                Logger.Debug("       - Signing certificate ...................... : " + scvpConfig.SigningCert);
                // Only as many asterisks as the password has characters are logged, never the
                // password text.
                Logger.Debug("       - Signing certificate password ............. : " + "".PadLeft(scvpConfig.SigningCertPassword.Length, '*'));
                Logger.Debug("       - SSL client certificate ................... : " + scvpConfig.SslClientCert);
                Logger.Debug("       - SSL client certificate password .......... : " + "".PadLeft(scvpConfig.SslClientCertPassword.Length, '*'));
                Logger.Debug("       - OCSP timeout ............................. : " + scvpConfig.Timeout);
                Logger.Debug("       - Trust anchor list ........................ : ");

                foreach (string cert in scvpConfig.TrustAnchors)
                {
                    Logger.Debug("          - " + cert);
                }

                if (scvpConfig.TrustAnchors.Count == 0)
                {
                    Logger.Debug("          - None");
                }

                Logger.Debug("       - Use nonce ................................ : " + scvpConfig.UseNonce);
                Logger.Debug("       - User policy set .......................... : ");

                foreach (string userpolicy in scvpConfig.UserPolicySet)
                {
                    Logger.Debug("          - " + userpolicy);
                }

                if (scvpConfig.UserPolicySet.Count == 0)
                {
                    Logger.Debug("          - None");
                }
                Logger.Debug("       - Use SSL client certificate ............... : " + scvpConfig.UseSslClientCert);
                Logger.Debug("       - Validate SCVP signature .................. : " + scvpConfig.ValidateScvpSignature);
                Logger.Debug("       - Validate SSL signature ................... : " + scvpConfig.ValidateSslCertificate);
                Logger.Debug("       - Validation policy ........................ : " + scvpConfig.ValidationPolicy);
                Logger.Debug("       - Want backs ............................... : ");

                foreach (string cert in scvpConfig.WantBacks)
                {
                    Logger.Debug("          - " + cert);
                }

                if (scvpConfig.WantBacks.Count == 0)
                {
                    Logger.Debug("          - None");
                }
            }
            if (_PkiConfigInfo.ScvpList.Count == 0)
                Logger.Debug("    - None");

            Logger.Debug(" - Validation policy list ......................... : ");
            foreach (PolicyConfigInfo policyConfig in _PkiConfigInfo.PolicyList)
            {
                Logger.Debug("    - Object identifier (OID) ..................... : " + policyConfig.ValidationPolicyOid);
                Logger.Debug("    - Object identifier usage type ................ : " + (policyConfig.ExtendedKeyUsage ? "EKU" : "Certificate Policy"));
                Logger.Debug("    - Agency codes ................................ : " + policyConfig.AgencyCodes);
                Logger.Debug("    - Credential type ............................. : " + (policyConfig.Type == PolicyConfigInfo.CredentialType.PIV ? "PIV" : (policyConfig.Type == PolicyConfigInfo.CredentialType.PIVI ? "PIV-I" : "Any")));
                Logger.Debug("    - X.509 certificate for card authentication ... : " + policyConfig.CardAuthentication);
                Logger.Debug("    - X.509 certificate for content signing ....... : " + policyConfig.ContentSigning);
                Logger.Debug("    - X.509 certificate for digital signatures .... : " + policyConfig.DigitalSignature);
                Logger.Debug("    - X.509 certificate for key management ........ : " + policyConfig.KeyManagement);
                Logger.Debug("    - X.509 certificate for PIV authentication .... : " + policyConfig.PivAuthentication);
                if (policyConfig != _PkiConfigInfo.PolicyList.LastOrDefault()) Logger.Debug("    -------------------------------------------------");
            }
            if (_PkiConfigInfo.PolicyList.Count == 0)
                Logger.Debug("    - None");
        }

        /// <summary>
        /// Turns a glob into an anchored regex: Regex.Escape escapes * and ?, which are then
        /// replaced. For example "00*" becomes "^00.*$" and matches "0012", and "12?4" becomes
        /// "^12.4$" and matches "1234".
        /// </summary>
        private static bool MatchAgencyCode(string pattern, string agencyCode)
        {
            // Turn pattern (glob) into a regexp
            pattern =
                "^"
                + Regex.Escape(pattern)
                .Replace("\\?", ".") // Replace any single character glob with a regexp single character form
                .Replace("\\*", ".*") // Replace any multi-character glob with a regexp multi-character form
                + "$";
            // The ^ and $ anchors require the whole four-character agency code to match, not just
            // part of it.
            return Regex.IsMatch(agencyCode, pattern);
        }

        /// <summary>
        /// Returns the distinct OIDs of the entries that match the EKU-or-policy kind, the
        /// credential type, the agency code (PIV only) and the certificate's kind judged by its
        /// name. Both VerifyOneCert branches call it.
        /// </summary>
        private static IList<string> GetPolicy(IEnumerable<PolicyConfigInfo> policyList, string cardId,
            string certificateName, bool isEnhancedKeyUsage, bool isPIVI)
        {
            if (cardId != null)
                cardId = cardId.Trim();

            // A card ID shorter than four characters after trimming, such as "123", has no agency
            // code, so no policy is selected.
            if (cardId == null || cardId.Length < 4)
                return new List<string>();

            // Using a dictionary as a set, so each policy is listed once.

            Dictionary<string, string> matchingList = new Dictionary<string, string>();

            // The first four characters of the card's ID are the agency code.

            string agencyCode = cardId.Substring(0, 4);

            // Entries are filtered by EKU flag first, then by credential type: Any entries always
            // stay, PIV entries only for PIV cards, PIV-I entries only for PIV-I cards.
            foreach (PolicyConfigInfo policyConfig in policyList)
            {
                // Has to be a match for extended key usage, or be a valid certificate policy; can't be both.

                if (policyConfig.ExtendedKeyUsage != isEnhancedKeyUsage)
                    continue;

                // "Any" pulls all policies into the mix,
                // "PIV" only policies configured as "PIV" are used,
                // "PIV-I" only policies configured as "PIV-I" are used (*however*, all of their config agency codes are ignored).

                if (policyConfig.Type != PolicyConfigInfo.CredentialType.Any
                    && ((policyConfig.Type == PolicyConfigInfo.CredentialType.PIV && isPIVI) || (policyConfig.Type == PolicyConfigInfo.CredentialType.PIVI && !isPIVI)))
                    continue;

                // For PIV, match up agency codes to the wildcard pattern provided. For PIV-I, agency codes are ignored, given that all policies
                // are run against ALL PIV-I cards bearing these certs.

                // ReSharper disable once JoinDeclarationAndInitializer
                string[] agencyCodes;

                // PIV codes may be separated by commas or semicolons, so "1234;56??" gives two
                // patterns. PIV-I gets a single "*" so every code matches.
                agencyCodes = (!isPIVI) ? policyConfig.AgencyCodes.Split(new[] { ',', ';' } ) : new[] {"*"};

                foreach (string agencyCodeWithSpaces in agencyCodes)
                {
                    // Spaces around each pattern are trimmed before matching, so "1234, 5678"
                    // works.
                    if (!isPIVI && !MatchAgencyCode(agencyCodeWithSpaces.Trim(), agencyCode))
                        continue;

                    //
                    // Pick the policy by the kind of certificate, judged from its name.
                    //

                    if (certificateName.IndexOf("PIV Authentication", StringComparison.Ordinal) > -1)
                    {
                        // Name tests are ordinal, case-sensitive and run in this order. For
                        // example "Retired X.509 Certificate for Key Management 1" picks the
                        // KeyManagement flag, and a name matching none of the four uses
                        // ContentSigning.
                        if (policyConfig.PivAuthentication)
                            matchingList[policyConfig.ValidationPolicyOid] = string.Empty;
                    }
                    else if (certificateName.IndexOf("Card Authentication", StringComparison.Ordinal) > -1)
                    {
                        if (policyConfig.CardAuthentication)
                            matchingList[policyConfig.ValidationPolicyOid] = string.Empty;
                    }
                    else if (certificateName.IndexOf("Key Management", StringComparison.Ordinal) > -1)
                    {
                        if (policyConfig.KeyManagement)
                            matchingList[policyConfig.ValidationPolicyOid] = string.Empty;
                    }
                    else if (certificateName.IndexOf("Digital Signature", StringComparison.Ordinal) > -1)
                    {
                        if (policyConfig.DigitalSignature)
                            matchingList[policyConfig.ValidationPolicyOid] = string.Empty;
                    }
                    else
                    {
                        if (policyConfig.ContentSigning)
                            matchingList[policyConfig.ValidationPolicyOid] = string.Empty;
                    }
                }
            }

            // Only the keys are returned; an OID matched by several entries or patterns appears
            // once.
            return new List<string>(matchingList.Keys);
        }
    }
}
