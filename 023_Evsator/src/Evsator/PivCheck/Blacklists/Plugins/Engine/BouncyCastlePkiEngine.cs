using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using Com.Evsator.PivCheck.Crl;
using Com.Evsator.PivCheck.Crl.BouncyCastle;
using Com.Evsator.PivCheck.Crl.SQLite;
using log4net;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Pkix;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.Utilities.Date;
using Org.BouncyCastle.X509;
using X509Certificate2 = System.Security.Cryptography.X509Certificates.X509Certificate2;
using X509Store = System.Security.Cryptography.X509Certificates.X509Store;
using StoreName = System.Security.Cryptography.X509Certificates.StoreName;
using StoreLocation = System.Security.Cryptography.X509Certificates.StoreLocation;
using OpenFlags = System.Security.Cryptography.X509Certificates.OpenFlags;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// Managed chain validation for platforms without CAPI. The chain is built from the system
    /// certificate stores (Root and AuthRoot trusted, CA as intermediates), checked with
    /// BouncyCastle's PKIX path validation, and each certificate below the root is looked up in
    /// the CRLs of the CRL folder (.qcrl, then .crl), then in the CRL its distribution point
    /// names, fetched into the CRL distribution point folder. NextUpdate is the earliest
    /// NextUpdate of the CRLs used.
    /// </summary>
    public class BouncyCastlePkiEngine : IPkiEngine
    {
        private readonly X509CertificateParser parser = new X509CertificateParser();

        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(BouncyCastlePkiEngine)); }
        }

        public PkiEngineType Type
        {
            get { return PkiEngineType.BouncyCastle; }
        }

        public void Dispose()
        {
        }

        public ICertValidationResult ValidateCertificateChain(ICertValidationContext context)
        {
            var flags = context.Flags;
            var certificate = parser.ReadCertificate(context.CertificateBytes);
            var anchors = ReadStores(StoreName.Root, StoreName.AuthRoot);
            var pool = new List<X509Certificate>(anchors);
            pool.AddRange(ReadStores(StoreName.CertificateAuthority));

            // End entity first, root last, as the CAPI engine hands the chain on.
            var chain = new List<X509Certificate> { certificate };
            for (var current = certificate; !IsSelfSigned(current);)
            {
                var issuer = pool.Find(c => c.SubjectDN.Equivalent(current.IssuerDN) && SignedBy(current, c) && !chain.Contains(c));
                if (issuer == null)
                    break;
                chain.Add(issuer);
                current = issuer;
            }

            var root = chain[chain.Count - 1];
            bool trusted = IsSelfSigned(root) && anchors.Exists(a => a.Equals(root));
            if (!trusted && (flags & PKIFlags.AllowUnknownCertificateAuthority) == 0)
                throw new Exception("Could not validate certificate:" + Environment.NewLine +
                                    "A certificate chain could not be built to a trusted root authority.");

            var validationDate = DateTime.UtcNow;
            foreach (var cert in chain)
            {
                if (cert.IsValid(DateTime.UtcNow))
                    continue;
                if ((flags & PKIFlags.IgnoreNotTimeValid) == 0)
                    throw new Exception("Could not validate certificate:" + Environment.NewLine +
                                        "A required certificate is not within its validity period (" + cert.SubjectDN + ").");
                // Validates the path at the latest start of validity instead.
                validationDate = MaxNotBefore(chain);
            }

            // PKIX path validation of everything below the root, with the root as anchor.
            var pathCerts = new ArrayList();
            for (int i = 0; i < chain.Count - 1; i++)
                pathCerts.Add(chain[i]);
            var parameters = new PkixParameters(new HashSet(new[] { new TrustAnchor(root, null) }));
            parameters.IsRevocationEnabled = false;
            parameters.Date = new DateTimeObject(validationDate);
            try
            {
                if (pathCerts.Count > 0)
                    new PkixCertPathValidator().Validate(new PkixCertPath(pathCerts), parameters);
            }
            catch (Exception e)
            {
                while (e.InnerException != null)
                    e = e.InnerException;
                throw new Exception("Could not validate certificate:" + Environment.NewLine + e.Message);
            }

            // Revocation, as CAPI's online check of the entire chain except the root.
            var nextUpdate = DateTime.MaxValue;
            bool unknown = false;
            for (int i = 0; i < chain.Count - 1; i++)
            {
                var cert = chain[i];
                var status = GetRevocationStatus(cert, chain[i + 1], context.URLRetrievalTimeout, ref nextUpdate);
                if (status == RevocationStatus.Revoked)
                    throw new Exception("Could not validate certificate:" + Environment.NewLine +
                                        "The certificate is revoked (" + cert.SubjectDN + ").");
                if (status == RevocationStatus.OK)
                    continue;
                var ignore = i == 0 ? PKIFlags.IgnoreEndRevocationUnknown : PKIFlags.IgnoreCertificateAuthorityRevocationUnknown;
                if ((flags & ignore) == 0)
                    unknown = true;
            }
            if (unknown)
                throw new Exception("Could not validate certificate:" + Environment.NewLine +
                                    "The revocation function was unable to check revocation for the certificate.",
                                    new Exception("unknown revocation"));

            var result = new SimpleCertValidationResult();
            result.Certificate = context.Certificate;
            result.NextUpdate = nextUpdate;
            foreach (var cert in chain)
                result.CertificateChain.Add(cert);
            return result;
        }

        private static DateTime MaxNotBefore(IEnumerable<X509Certificate> chain)
        {
            var date = DateTime.MinValue;
            foreach (var cert in chain)
                if (cert.NotBefore > date)
                    date = cert.NotBefore;
            return date;
        }

        private RevocationStatus GetRevocationStatus(X509Certificate cert, X509Certificate issuer, int timeout, ref DateTime nextUpdate)
        {
            var folders = new PKIConfigInfo();
            var storages = new List<ICrlStorage>
            {
                new SQLiteCrlStorage(folders.CrlFolder),
                new BouncyCastleCrlStorage(folders.CrlFolder),
                new BouncyCastleCrlStorage(folders.CrlDistributionPointFolder)
            };
            var status = RevocationStatus.CrlNotFound;
            for (int i = 0; i < storages.Count && status != RevocationStatus.OK && status != RevocationStatus.Revoked; i++)
            {
                if (!Directory.Exists(i < 2 ? folders.CrlFolder : folders.CrlDistributionPointFolder))
                    continue;
                if (i == 2)
                    FetchDistributionPointCrls(cert, issuer, folders.CrlDistributionPointFolder, timeout);
                status = storages[i].GetRevocationStatus(cert.IssuerDN, cert.SerialNumber, false);
                if (status == RevocationStatus.OK || status == RevocationStatus.Revoked)
                    foreach (var crl in storages[i].GetCrls(cert.IssuerDN))
                        if (crl.NextUpdate < nextUpdate)
                            nextUpdate = crl.NextUpdate;
            }
            Logger.DebugFormat("Revocation status of {0}: {1}", cert.SubjectDN, status);
            return status;
        }

        /// <summary>
        /// Downloads the HTTP CRLs the certificate's distribution points name, keeping those its
        /// issuer signed, as [issuer thumbprint].crl.
        /// </summary>
        private static void FetchDistributionPointCrls(X509Certificate cert, X509Certificate issuer, string folder, int timeout)
        {
            var extension = cert.GetExtensionValue(X509Extensions.CrlDistributionPoints);
            if (extension == null)
                return;
            var points = CrlDistPoint.GetInstance(Org.BouncyCastle.X509.Extension.X509ExtensionUtilities.FromExtensionValue(extension));
            foreach (var point in points.GetDistributionPoints())
            {
                var names = point.DistributionPointName == null ? null : point.DistributionPointName.Name as GeneralNames;
                if (names == null)
                    continue;
                foreach (var name in names.GetNames())
                {
                    var url = name.TagNo == GeneralName.UniformResourceIdentifier ? name.Name.ToString() : "";
                    if (!url.StartsWith("http", StringComparison.OrdinalIgnoreCase))
                        continue;
                    try
                    {
                        var request = WebRequest.Create(url);
                        request.Timeout = timeout * 1000;
                        byte[] data;
                        using (var response = request.GetResponse())
                        using (var stream = response.GetResponseStream())
                        using (var memory = new MemoryStream())
                        {
                            stream.CopyTo(memory);
                            data = memory.ToArray();
                        }
                        var crl = new X509CrlParser().ReadCrl(data);
                        crl.Verify(issuer.GetPublicKey());
                        File.WriteAllBytes(Path.Combine(folder, BitConverter.ToString(
                            new System.Security.Cryptography.SHA1Managed().ComputeHash(issuer.GetEncoded())).Replace("-", "") + ".crl"), data);
                        return;
                    }
                    catch (Exception e)
                    {
                        Logger.DebugFormat("Could not fetch CRL {0}: {1}", url, e.Message);
                    }
                }
            }
        }

        private List<X509Certificate> ReadStores(params StoreName[] names)
        {
            var certs = new List<X509Certificate>();
            foreach (var name in names)
                foreach (var location in new[] { StoreLocation.CurrentUser, StoreLocation.LocalMachine })
                {
                    var store = new X509Store(name, location);
                    try
                    {
                        store.Open(OpenFlags.ReadOnly);
                        foreach (X509Certificate2 cert in store.Certificates)
                            certs.Add(parser.ReadCertificate(cert.RawData));
                    }
                    catch (Exception e)
                    {
                        Logger.DebugFormat("Could not read the {0} {1} store: {2}", location, name, e.Message);
                    }
                    finally
                    {
                        store.Close();
                    }
                }
            return certs;
        }

        private static bool IsSelfSigned(X509Certificate cert)
        {
            return cert.SubjectDN.Equivalent(cert.IssuerDN) && SignedBy(cert, cert);
        }

        private static bool SignedBy(X509Certificate cert, X509Certificate issuer)
        {
            try
            {
                cert.Verify(issuer.GetPublicKey());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
