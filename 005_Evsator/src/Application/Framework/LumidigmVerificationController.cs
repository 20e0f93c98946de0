/*
 * Scores a live fingerprint against the fingerprint records taken from the supplied CBEFFs using
 * the Lumidigm matcher, and keeps the best match score.
 */
using log4net;

namespace Evsator.Application.Framework {
	internal class LumidigmVerificationController : BaseVerificationController {

		public LumidigmVerificationController(IApplicationFramework framework) : base(framework) {}

		public override string Matcher {
			get { return "Lumidigm"; }
		}

		public override int DefaultThreshold {
			get {
				return 20000;
			}
		}

		protected override float PerformAuthentication(System.Collections.Generic.ICollection<byte[]> cbeffs, byte[] fingerprint) {
			var filtered = Evsator.PivCheck.Fingerprints.Plugins.LumiInOpAPIWrapper.GetAnsiTemplate(fingerprint);

			uint score = 0;

			// The best score across all records is kept; with no records the result stays 0.
			foreach (var vector in GetFmrs(cbeffs, false, true)) {
				score = System.Math.Max(score, Evsator.PivCheck.Fingerprints.Plugins.LumiInOpAPIWrapper.MatchAnsiTemplates(filtered, vector));
			}

			return score;
		}
	}
}
