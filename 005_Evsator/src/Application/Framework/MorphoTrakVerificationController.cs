/*
 * Compares a fingerprint template with each record taken from the supplied CBEFFs through the
 * native MorphoTrak library and returns the highest score, turning matcher error codes into logged
 * exceptions.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using log4net;

namespace Evsator.Application.Framework {
	internal class MorphoTrakVerificationController : BaseVerificationController {
		public MorphoTrakVerificationController(IApplicationFramework framework) : base(framework) {}

		public static ILog L {
			get { return LogManager.GetLogger(typeof (MorphoTrakVerificationController)); }
		}

		public override string Matcher {
			get { return "MorphoTrak"; }
		}

		public override int DefaultThreshold {
			get { return 4000; }
		}

		[DllImport("MorphoTrakFingerprint.dll", EntryPoint = "CompareTemplates")]
		private static extern int CompareTemplates(byte[] template1, UInt32 template1Length, byte[] template2, UInt32 template2Length, out UInt32 score);

		protected override float PerformAuthentication(ICollection<byte[]> cbeffs, byte[] fingerprint) {
			UInt32 score = 0;
			foreach (byte[] fmr in GetFmrs(cbeffs, false, true)) {
				uint s;
				// Lengths are passed explicitly because the native call receives raw arrays.
				int result = CompareTemplates(fmr, (uint) fmr.Length, fingerprint, (uint) fingerprint.Length, out s);
				score = Math.Max(score, s);
				// Result codes 0 and -8 are both tolerated; any other code is logged with its
				// message and aborts the whole comparison, even if an earlier record already
				// scored.
				if (result != 0 && result != -8) {
					string message = Evsator.PivCheck.Fingerprints.Plugins.MorphoTrakErrors.GetErrorMessage(result);
					L.ErrorFormat("MorphoTrak matcher error #{0}: {1}", result, message);
					throw new Exception("Error comparing fingerprints: " + message);
				}
			}

			return score;
		}
	}
}
