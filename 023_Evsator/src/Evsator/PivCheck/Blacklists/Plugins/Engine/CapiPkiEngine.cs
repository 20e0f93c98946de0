/*
 * Validates a certificate chain through .NET's X509Chain, with online revocation checking for
 * every certificate in the path. It then reads the native CryptoAPI structures behind
 * X509Chain.ChainContext to find the earliest CRL nextUpdate among the CRLs used. A failed build
 * throws. A successful one returns a SimpleCertValidationResult holding the chain as BouncyCastle
 * certificates, end entity first, together with that earliest nextUpdate. Before the build status
 * is checked, every element and a chain summary are written to the debug log. The BouncyCastle
 * parser is created on first use and kept for the lifetime of the instance.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using log4net;
using Org.BouncyCastle.X509;
using Evsator.PivCheck.Blacklists.Plugins.Engine.CAPI;
using Evsator.Application.Framework;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    /// <summary>
    /// PKI engine for Windows CAPI.
    /// </summary>
    public class CapiPkiEngine: IPkiEngine
    {
        #region Private, Protected Variables

        /// <summary>
        /// Created lazily by BouncyCastleCertificateParser and reused for every later validation on
        /// this instance.
        /// </summary>
        private X509CertificateParser bcCertificateParser;

        #endregion

        #region IPkiEngine Members

        /// <summary>
        /// Nothing is released here; the only state kept between calls is the managed parser.
        /// </summary>
        public void Dispose()
        {
        }

        #endregion

        #region Private Static Properties

        /// <summary>
        /// A logger is fetched from LogManager on every access rather than cached in a field.
        /// </summary>
        private static ILog Logger
        {
            get { return LogManager.GetLogger(typeof(CapiPkiEngine)); }
        }

        #endregion

        #region IPkiEngine Members

        public PkiEngineType Type
        {
            get { return PkiEngineType.Capi; }
        }

        #endregion

        /// <summary>
        /// Converts the supplied FILETIME structure to the .NET DateTime structure.
        /// </summary>
        private static DateTime FileTimeToDateTime(System.Runtime.InteropServices.ComTypes.FILETIME fileTime)
        {
            // A FILETIME splits a count of 100-nanosecond ticks since 1601-01-01 UTC into two
            // 32-bit ints. Each half goes through uint first so that a negative low half is not
            // sign-extended over the high bits. For example, high 1 and low -1 (0xFFFFFFFF) give
            // 0x1FFFFFFFF, not -1.
            return DateTime.FromFileTimeUtc((long)(((ulong)(uint)fileTime.dwHighDateTime << 32) | (uint)fileTime.dwLowDateTime));
        }

        /// <summary>
        /// Converts the supplied FILETIME structure to the a string.
        /// </summary>
        private static String FileTimeToString(System.Runtime.InteropServices.ComTypes.FILETIME fileTime)
        {
            // Format "u" prints the universal sortable pattern ending in Z; the value from
            // FileTimeToDateTime is already UTC, so no conversion is applied.
            return FileTimeToDateTime(fileTime).ToString("u");
        }

        /// <summary>
        /// Collects the base and delta CRL_INFO of each element from the native chain. It then logs
        /// each element from the highest index (the root end) down to index 0, the end entity, and
        /// finally a summary. The per-element CRL times feed a chain-wide window made of the latest
        /// thisUpdate and the earliest nextUpdate across all elements.
        /// </summary>
        private static void EmitCertificateChainDebugInformation(X509Chain chain, X509Certificate2 certificate)
        {
            // Indexed like chain.ChainElements; an entry stays null when its element has no
            // revocation or CRL data.
            CRL_INFO?[] baseCrlInfo = new CRL_INFO?[chain.ChainElements.Count];
            CRL_INFO?[] deltaCrlInfo = new CRL_INFO?[chain.ChainElements.Count];
            var chainContext = PtrToStructure<CERT_CHAIN_CONTEXT>(chain.ChainContext);

            if (chainContext.rgpChain != IntPtr.Zero)
            {
                IntPtr simpleChainPtr = IntPtr.Zero;
                // Each pass overwrites simpleChainPtr, so only the last simple chain, at index
                // cChain - 1, is inspected.
                for (var i = 0; i < chainContext.cChain; i++)
                {
                    simpleChainPtr = Marshal.ReadIntPtr(chainContext.rgpChain, System.IntPtr.Size * i);
                }

                if (simpleChainPtr != IntPtr.Zero)
                {
                    var simpleChain = PtrToStructure<CERT_SIMPLE_CHAIN>(simpleChainPtr);
                    // elementIndex indexes both the native element array and the two CRL_INFO
                    // arrays, tying each CRL to the managed chain element at the same position.
                    for (int elementIndex = 0; elementIndex < simpleChain.cElement; elementIndex++)
                    {
                        var chainElementPtr = Marshal.ReadIntPtr(simpleChain.rgpElement, System.IntPtr.Size * elementIndex);
                        var chainElement = PtrToStructure<CERT_CHAIN_ELEMENT>(chainElementPtr);
                        var revocationInfoPtr = chainElement.pRevocationInfo;
                        // Elements without revocation info are skipped, which leaves their entries
                        // null and logged as "None".
                        if (revocationInfoPtr == IntPtr.Zero) continue;
                        var revocationInfo = PtrToStructure<CERT_REVOCATION_INFO>(revocationInfoPtr);

                        if (revocationInfo.pCrlInfo != IntPtr.Zero)
                        {
                            var revocationCrlInfo = PtrToStructure<CERT_REVOCATION_CRL_INFO>(revocationInfo.pCrlInfo);
                            if (revocationCrlInfo.pBaseCRLContext != IntPtr.Zero)
                            {
                                var baseCrlContext = PtrToStructure<CRL_CONTEXT>(revocationCrlInfo.pBaseCRLContext);
                                // CRL_CONTEXT.pCrlInfo points to the decoded CRL body whose
                                // ThisUpdate and NextUpdate fields are read below; the struct is
                                // copied into the nullable array.
                                baseCrlInfo[elementIndex] = PtrToStructure<CRL_INFO>(baseCrlContext.pCrlInfo);
                            }

                            if (revocationCrlInfo.pDeltaCRLContext != IntPtr.Zero)
                            {
                                var deltaCrlContext = PtrToStructure<CRL_CONTEXT>(revocationCrlInfo.pDeltaCRLContext);
                                deltaCrlInfo[elementIndex] = PtrToStructure<CRL_INFO>(deltaCrlContext.pCrlInfo);
                            }
                        }
                    }
                }
            }

            String endEntityBaseCrlNotAfter = "None";
            String endEntityBaseCrlNotBefore = "None";
            String endEntityDeltaCrlNotAfter = "None";
            String endEntityDeltaCrlNotBefore = "None";

            // The notAfter only ever moves down and the notBefore only up, so a value still at its
            // starting extreme means no CRL time was found and prints as "None".
            DateTime chainCrlNotAfter = DateTime.MaxValue;
            DateTime chainCrlNotBefore = DateTime.MinValue;

            // Walks from the last element toward index 0, so the log reads root first and end
            // entity last.
            for (Int32 index = chain.ChainElements.Count - 1; index >= 0; index--)
            {
                var unwrappedChainElement = chain.ChainElements[index];
                var element = unwrappedChainElement.Certificate;

                var chainElementStatus = new StringBuilder();
                foreach (X509ChainStatus chainElementChainStatus in unwrappedChainElement.ChainElementStatus)
                {
                    // Statuses are joined with ", ", and the separator is added only after
                    // something has been appended.
                    chainElementStatus.Append((chainElementStatus.Length != 0) ? ", " : "").Append(chainElementChainStatus.Status);
                }
                if (chainElementStatus.Length == 0) chainElementStatus.Append("No errors found");
                bool endEntity = (index == 0);
                // Self-issued certificates (subject equal to issuer) are labelled Root whatever
                // their index; otherwise index 0 is the end entity and the rest are intermediates.
                var certificateType = element.Subject.Equals(element.Issuer) ? "Root" : ((endEntity) ? "End Entity" : "Intermediate CA");

                DateTime baseCrlNotAfter = DateTime.MaxValue;
                String baseCrlNotAfterString = "None";
                DateTime baseCrlNotBefore = DateTime.MinValue;
                String baseCrlNotBeforeString = "None";
                if (baseCrlInfo[index].HasValue)
                {
                    // A FILETIME with both halves zero is treated as unset, so the DateTime
                    // sentinel and the "None" string stay in place for that field.
                    if (baseCrlInfo[index].Value.NextUpdate.dwHighDateTime != 0 || baseCrlInfo[index].Value.NextUpdate.dwLowDateTime != 0)
                    {
                        baseCrlNotAfter = FileTimeToDateTime(baseCrlInfo[index].Value.NextUpdate);
                        baseCrlNotAfterString = FileTimeToString(baseCrlInfo[index].Value.NextUpdate);
                        if (endEntity) endEntityBaseCrlNotAfter = baseCrlNotAfterString;
                    }
                    if (baseCrlInfo[index].Value.ThisUpdate.dwHighDateTime != 0 || baseCrlInfo[index].Value.ThisUpdate.dwLowDateTime != 0)
                    {
                        baseCrlNotBefore = FileTimeToDateTime(baseCrlInfo[index].Value.ThisUpdate);
                        baseCrlNotBeforeString = FileTimeToString(baseCrlInfo[index].Value.ThisUpdate);
                        if (endEntity) endEntityBaseCrlNotBefore = baseCrlNotBeforeString;
                    }
                }

                DateTime deltaCrlNotAfter = DateTime.MaxValue;
                String deltaCrlNotAfterString = "None";
                DateTime deltaCrlNotBefore = DateTime.MinValue;
                String deltaCrlNotBeforeString = "None";
                if (deltaCrlInfo[index].HasValue)
                {
                    if (deltaCrlInfo[index].Value.NextUpdate.dwHighDateTime != 0 || deltaCrlInfo[index].Value.NextUpdate.dwLowDateTime != 0)
                    {
                        deltaCrlNotAfter = FileTimeToDateTime(deltaCrlInfo[index].Value.NextUpdate);
                        deltaCrlNotAfterString = FileTimeToString(deltaCrlInfo[index].Value.NextUpdate);
                        if (endEntity) endEntityDeltaCrlNotAfter = deltaCrlNotAfterString;
                    }
                    if (deltaCrlInfo[index].Value.ThisUpdate.dwHighDateTime != 0 || deltaCrlInfo[index].Value.ThisUpdate.dwLowDateTime != 0)
                    {
                        deltaCrlNotBefore = FileTimeToDateTime(deltaCrlInfo[index].Value.ThisUpdate);
                        deltaCrlNotBeforeString = FileTimeToString(deltaCrlInfo[index].Value.ThisUpdate);
                        if (endEntity) endEntityDeltaCrlNotBefore = deltaCrlNotBeforeString;
                    }
                }

                // Keeps the earliest nextUpdate and the latest thisUpdate seen so far. For
                // example, a base CRL due in two days and a delta due in one day leave
                // chainCrlNotAfter at the delta's time.
                if (chainCrlNotAfter > baseCrlNotAfter) chainCrlNotAfter = baseCrlNotAfter;
                if (chainCrlNotAfter > deltaCrlNotAfter) chainCrlNotAfter = deltaCrlNotAfter;
                if (chainCrlNotBefore < baseCrlNotBefore) chainCrlNotBefore = baseCrlNotBefore;
                if (chainCrlNotBefore < deltaCrlNotBefore) chainCrlNotBefore = deltaCrlNotBefore;

                Logger.Debug("Certificate Chain " +
                    certificateType + " Element [" + index + "] ");
                Logger.Debug(" - Chain element issuer subject name ... : " + element.Issuer);
                // Only the subject passes through Redactor.Redact; issuer, serial number and
                // thumbprint are logged as they are.
                Logger.Debug(" - Chain element subject name .......... : " + Redactor.Redact(element.Subject));
                Logger.Debug(" - Chain element serial number ......... : " + element.SerialNumber);
                Logger.Debug(" - Chain element thumbprint ............ : " + element.Thumbprint);
                Logger.Debug(" - Chain element base CRL notBefore .... : " + baseCrlNotBeforeString);
                Logger.Debug(" - Chain element base CRL notAfter ..... : " + baseCrlNotAfterString);
                Logger.Debug(" - Chain element delta CRL notBefore ... : " + deltaCrlNotBeforeString);
                Logger.Debug(" - Chain element delta CRL notAfter .... : " + deltaCrlNotAfterString);
                Logger.Debug(" - Chain element chain status .......... : " + chainElementStatus);
            }

            var chainStatus = new StringBuilder();
            foreach (X509ChainStatus element in chain.ChainStatus)
            {
                chainStatus.Append((chainStatus.Length != 0) ? ", " : "")
                    .Append(element.Status);
            }
            if (chainStatus.Length == 0) chainStatus.Append("No errors found");
            String chainCrlNotAfterString = "None";
            // A sentinel still in place, at either extreme, prints as "None".
            if (chainCrlNotAfter != DateTime.MaxValue && chainCrlNotAfter != DateTime.MinValue) chainCrlNotAfterString = chainCrlNotAfter.ToString("u");
            String chainCrlNotBeforeString = "None";
            if (chainCrlNotBefore != DateTime.MaxValue && chainCrlNotBefore != DateTime.MinValue) chainCrlNotBeforeString = chainCrlNotBefore.ToString("u");
            Logger.Debug("Certificate Chain Summary");
            Logger.Debug(" - End-entity issuer subject name ...... : " + certificate.Issuer);
            Logger.Debug(" - End-entity subject name ............. : " + Redactor.Redact(certificate.Subject));
            Logger.Debug(" - End-entity serial number ............ : " + certificate.SerialNumber);
            Logger.Debug(" - End-entity thumbprint ............... : " + certificate.Thumbprint);
            Logger.Debug(" - End-entity base CRL notBefore ....... : " + endEntityBaseCrlNotBefore);
            Logger.Debug(" - End-entity base CRL notAfter ........ : " + endEntityBaseCrlNotAfter);
            Logger.Debug(" - End-entity delta CRL notBefore ...... : " + endEntityDeltaCrlNotBefore);
            Logger.Debug(" - End-entity delta CRL notAfter ....... : " + endEntityDeltaCrlNotAfter);
            Logger.Debug(" - Certificate chain CRL notBefore ..... : " + chainCrlNotBeforeString);
            Logger.Debug(" - Certificate chain CRL notAfter ...... : " + chainCrlNotAfterString);
            Logger.Debug(" - Certificate chain status ............ : " + chainStatus);
        }

        /// <summary>
        /// Copies the native memory at ptr into a new managed value of type T through the
        /// marshaler.
        /// </summary>
        private static T PtrToStructure<T>(IntPtr ptr)
        {
            return (T)Marshal.PtrToStructure(ptr, typeof(T));
        }

        /// <summary>
        /// Creates the parser on first access and returns the same one afterwards.
        /// </summary>
        private X509CertificateParser BouncyCastleCertificateParser
        {
            get
            {
                if (bcCertificateParser == null)
                {
                    bcCertificateParser = new X509CertificateParser();
                }
                return bcCertificateParser;
            }
        }

        #region IPkiEngine Members

        /// <summary>
        /// Builds the chain for context.CertificateBytes with a policy assembled from the context
        /// and throws if the chain does not build. Otherwise it walks the native revocation data to
        /// set NextUpdate, then converts the managed chain elements into the result.
        /// </summary>
        public ICertValidationResult ValidateCertificateChain(ICertValidationContext context)
        {
            X509ChainPolicy policy = new X509ChainPolicy();
            // EntireChain together with Online mode checks revocation for every certificate in the
            // path and fetches CRLs over the network when needed.
            policy.RevocationFlag = X509RevocationFlag.EntireChain;
            policy.RevocationMode = X509RevocationMode.Online;
            // The numeric bits of context.Flags are reinterpreted as X509VerificationFlags, so
            // each PKIFlags value maps to the X509VerificationFlags member with the same value.
            policy.VerificationFlags = (X509VerificationFlags)context.Flags;
            policy.VerificationTime = DateTime.Now;
            // URLRetrievalTimeout is in seconds and is split into the hours, minutes and seconds
            // arguments of TimeSpan; for 90 that gives 0, 1 and 30, a minute and a half.
            policy.UrlRetrievalTimeout = new TimeSpan(context.URLRetrievalTimeout / 3600, context.URLRetrievalTimeout / 60, context.URLRetrievalTimeout % 60);
            X509Chain chain = new X509Chain();
            chain.ChainPolicy = policy;
            var certificate = new X509Certificate2(context.CertificateBytes);
            // Build returns false when chain status problems remain that the policy's verification
            // flags do not ignore.
            var certificateStatusCode = chain.Build(certificate);

            // Logging runs before the status check so that failing chains are recorded as well.
            EmitCertificateChainDebugInformation(chain, certificate);

            if (!certificateStatusCode)
            {
                String chainStatusInformation = String.Empty;
                var chainStatus = X509ChainStatusFlags.NoError;
                // All status flags are ORed together and their texts concatenated for the
                // exception message.
                foreach (X509ChainStatus element in chain.ChainStatus)
                {
                    chainStatus |= element.Status;
                    chainStatusInformation += element.StatusInformation;
                }
                // Masking clears the two revocation-unknown flags. When they were the only flags set,
                // the result is zero and the inner exception reads "unknown revocation", which
                // tells callers the failure was only an unresolved revocation check.
                chainStatus = chainStatus & ~(X509ChainStatusFlags.RevocationStatusUnknown | X509ChainStatusFlags.OfflineRevocation);
                throw new Exception("Could not validate certificate:" + Environment.NewLine + chainStatusInformation, ((int)chainStatus) == 0 ? new Exception("unknown revocation") : null);
            }

            // Lowered to the earliest base or delta CRL nextUpdate found; it stays
            // DateTime.MaxValue if no element has a CRL.
            DateTime crlNotAfter = DateTime.MaxValue;

            // Walks the native structures the same way as EmitCertificateChainDebugInformation,
            // but keeps only the minimum nextUpdate instead of storing CRL_INFO per element.
            if (chain.ChainContext != IntPtr.Zero)
            {
                var chainContext = PtrToStructure<CERT_CHAIN_CONTEXT>(chain.ChainContext);
                if (chainContext.rgpChain != IntPtr.Zero)
                {
                    IntPtr simpleChainPtr = IntPtr.Zero;
                    for (var i = 0; i < chainContext.cChain; i++)
                    {
                        simpleChainPtr = Marshal.ReadIntPtr(chainContext.rgpChain, System.IntPtr.Size * i);
                    }

                    if (simpleChainPtr != IntPtr.Zero)
                    {
                        var simpleChain = PtrToStructure<CERT_SIMPLE_CHAIN>(simpleChainPtr);
                        for (int elementIndex = 0; elementIndex < simpleChain.cElement; elementIndex++)
                        {
                            var chainElementPtr = Marshal.ReadIntPtr(simpleChain.rgpElement, System.IntPtr.Size * elementIndex);
                            var chainElement = PtrToStructure<CERT_CHAIN_ELEMENT>(chainElementPtr);
                            var revocationInfoPtr = chainElement.pRevocationInfo;
                            if (revocationInfoPtr == IntPtr.Zero) continue;
                            var revocationInfo = PtrToStructure<CERT_REVOCATION_INFO>(revocationInfoPtr);

                            if (revocationInfo.pCrlInfo != IntPtr.Zero)
                            {
                                var revocationCrlInfo = PtrToStructure<CERT_REVOCATION_CRL_INFO>(revocationInfo.pCrlInfo);
                                if (revocationCrlInfo.pBaseCRLContext != IntPtr.Zero)
                                {
                                    var baseCrlContext = PtrToStructure<CRL_CONTEXT>(revocationCrlInfo.pBaseCRLContext);
                                    var baseCrlInfo = PtrToStructure<CRL_INFO>(baseCrlContext.pCrlInfo);
                                    var baseCrlNotAfter = FileTimeToDateTime(baseCrlInfo.NextUpdate);
                                    if (baseCrlNotAfter < crlNotAfter) crlNotAfter = baseCrlNotAfter;
                                }

                                if (revocationCrlInfo.pDeltaCRLContext != IntPtr.Zero)
                                {
                                    var deltaCrlContext = PtrToStructure<CRL_CONTEXT>(revocationCrlInfo.pDeltaCRLContext);
                                    var deltaCrlInfo = PtrToStructure<CRL_INFO>(deltaCrlContext.pCrlInfo);
                                    var deltaCrlNotAfter = FileTimeToDateTime(deltaCrlInfo.NextUpdate);
                                    if (deltaCrlNotAfter < crlNotAfter) crlNotAfter = deltaCrlNotAfter;
                                }

                                // A CRL reported as having a freshness time whose value is zero
                                // aborts validation with an ApplicationException, even though the
                                // chain itself built.
                                if (revocationInfo.fHasFreshnessTime != 0 && revocationInfo.dwFreshnessTime == 0) throw new ApplicationException("A CRL for a certificate in the certificate path has a CRL notBefore date that is not valid.");
                            }
                        }
                    }
                }
            }

            var result = new SimpleCertValidationResult();
            result.Certificate = context.Certificate;
            result.NextUpdate = crlNotAfter;
            // ChainElements are in end-entity-first order, and each element's DER RawData is
            // reparsed with BouncyCastle, so the result's IssuerCertificate (index 1) is the end
            // entity's issuer.
            foreach (var element in chain.ChainElements)
            {
                var bcCert = BouncyCastleCertificateParser.ReadCertificate(element.Certificate.RawData);
                result.CertificateChain.Add(bcCert);
            }
            return result;
        }

        #endregion
    }
}
