/*
 * Contract for certificate checks through a context object, OCSP, SCVP or CPV, plus extracting a
 * certificate from a signature.
 */
namespace Evsator.PIVCheckAPI {
    public interface IPKIManager {
        void ValidateCertificate(CertificateValidationContext context);
        void ValidateOCSP(byte[] certificate,string[] servers,int timeout,CPVFlags flags,bool enforceCriticalKeyUsageExtension);
        /// <summary>
        /// Same as the shorter overload, with two added switches for strict AKID and name chaining;
        /// the CPV overloads follow the same pattern.
        /// </summary>
        void ValidateOCSP(byte[] certificate,string[] servers,int timeout,CPVFlags flags,bool enforceCriticalKeyUsageExtension,bool useStrictAkidChaining,bool useStrictNameChaining);
        void ValidateSCVP(byte[] certificate, string server, int timeout, string validationPolicy);
        void ValidateCPV(byte[] certificate, CPVFlags flags, string policy, bool enforceCriticalKeyUsageExtension);
        void ValidateCPV(byte[] certificate,CPVFlags flags,string policy,bool enforceCriticalKeyUsageExtension,bool useStrictAkidChaining,bool useStrictNameChaining);
        /// <summary>
        /// Takes signature bytes and returns certificate bytes, which can then be passed to the
        /// Validate methods.
        /// </summary>
        byte[] ExtractCertificate(byte[] signature);
    }
}
