/*
 * Carries the inputs for validating one certificate as a settable property bag; nothing here
 * checks or uses the values.
 */
namespace Evsator.PIVCheckAPI {
	public class CertificateValidationContext {

		public byte[] Certificate { get; set; }
		public string[] Servers { get; set; }
		public int Timeout { get; set; }
		public CPVFlags Flags { get; set; }
		public bool EnforceCriticalKeyUsageExtension { get; set; }
		public bool UseStrictAkidChaining { get; set; }
		public bool UseStrictNameChaining { get; set; }
		public string[] Policies { get; set; }
		public string[] ExtendedKeyUsages { get; set; }

		/// <summary>
		/// Defaults are no certificate, servers, policies or extended key usages, a timeout of 5,
		/// and no flags. All three strictness options (critical key usage, AKID chaining and name
		/// chaining) are switched on.
		/// </summary>
		public CertificateValidationContext():this(null, null, 5, CPVFlags.NoFlags, true, true, true, null, null) {}

		public CertificateValidationContext(byte[] certificate, string[] servers, int timeout, CPVFlags flags,
			bool enforceCriticalKeyUsageExtension, bool useStrictAkidChaining, bool useStrictNameChaining,
			string[] policies, string[] extendedKeyUsages) {
			Certificate = certificate;
			Servers = servers;
			Timeout = timeout;
			Flags = flags;
			EnforceCriticalKeyUsageExtension = enforceCriticalKeyUsageExtension;
			UseStrictAkidChaining = useStrictAkidChaining;
			UseStrictNameChaining = useStrictNameChaining;
			Policies = policies;
			ExtendedKeyUsages = extendedKeyUsages;
		}
	}
}
