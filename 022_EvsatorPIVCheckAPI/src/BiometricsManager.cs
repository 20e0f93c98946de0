/*
 * Wraps the shared application framework for fingerprint work: license setup, capturing a template
 * to a file, matching a stored file against a template, and reading finger positions out of a
 * template. Capture selects a configured scanner by display name and writes the acquired bytes to
 * the given path. Matching later reads such a file back as the sample to compare. The class keeps
 * no state of its own, and framework errors are rethrown as the API's exception types carrying
 * only the message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Evsator.Application.Framework;

namespace Evsator.PIVCheckAPI
{
	// separates biometrics processing (works with byte arrays) from the capture (fs and ui)
	class BiometricsManager : IBiometricsManager
	{
		public string ComputerID
		{
			get { return AppFramework.Init(false).VerificationController.ComputerID; }
		}

		private static void VerifyLicense()
		{
			if (!AppFramework.Init(false).VerificationController.ValidLicense)
				throw new LicenseException("Invalid biometrics license");
		}

		public void SetLicense(string customerID, string license)
		{
			AppFramework.Init(false).VerificationController.CustomerID = customerID;
			AppFramework.Init(false).VerificationController.LicenseString = license;
			// The values stay stored even when the check fails, so a bad license is left on the
			// controller and LicenseException is thrown.
			VerifyLicense();
		}

		public int MatchFingerprint(string fingerprintFile, byte[] template)
		{
			// Runs outside the try block, so a LicenseException reaches the caller unwrapped
			// rather than as BiometricException.
			VerifyLicense();
			Evsator.Application.Framework.CurrentPlatform.Platform.SelectFingerprint();
			try {
				ICardholderCredentials credentials = new CardholderCredentials();
				credentials.FingerprintTemplates.Add(template);

				var session = new AuditSession();

				byte[] track;
				using (FileStream fs = File.OpenRead(fingerprintFile)) {
					track = new byte[new FileInfo(fingerprintFile).Length];
					// The buffer is sized from the file length, so the whole file becomes the
					// sample passed to Authenticate.
					fs.Read(track, 0, track.Length);
				}

				// A non-match is not an error here: the exception is swallowed and the score
				// recorded in the session is still returned, leaving the threshold to the caller.
				try {
					AppFramework.Init(false).VerificationController.Authenticate(credentials, track, session);
				} catch (NonMatchVerificationException) {
				}

				return session.MatchScore;
			} catch (Exception exception) {
				throw new BiometricException(exception.Message);
			}
		}

		public void CaptureFingerprint(string fingerprintFile, CaptureDevice device, bool displayUI, FingerType[] fingerTypes)
		{
			string platformName;
			switch(device)
			{
			case CaptureDevice.Identix:
				platformName = "Identix Capture Device";
				break;
			case CaptureDevice.MorphoTrak:
				platformName = "MorphoTrak Capture Device";
				break;
			case CaptureDevice.SecuGen:
				platformName = "SecuGen Capture Device";
				break;
			case CaptureDevice.UPEK:
				platformName = "UPEK Capture Device";
				break;
			case CaptureDevice.AuthenTec:
				platformName = "AuthenTec Capture Device";
				break;
			case CaptureDevice.Lumidigm:
				platformName = "Lumidigm Capture Device";
				break;
			default:
				throw new InvalidParameterException("Unknown device: " + device);
			}

			IApplicationConfiguration config = AppFramework.Init(false).Configuration;
			foreach(IFingerprintScannerConfiguration captureDevice in config.CaptureDevices)
			{
				// If no configured device has this exact name, the loop ends without a change and
				// capture uses whatever device was already set.
				if (captureDevice.Name == platformName)
				{
					config.SetCaptureDevice(captureDevice);
					break;
				}
			}

			try
			{
				byte[] template = AppFramework.Init(false).CaptureController.Acquire(ConvertFingerTypes(fingerTypes), displayUI);

				// An existing file is removed first so the new template replaces it entirely.
				if (File.Exists(fingerprintFile))
					File.Delete(fingerprintFile);

				File.WriteAllBytes(fingerprintFile, template);
			}
			catch (Exception exception)
			{
				throw new FingerprintCaptureException(exception.Message);
			}
		}

		private static FingerTypes[] ConvertFingerTypes(FingerType[] fingerTypes)
		{
			if (fingerTypes == null ||
				fingerTypes.Length == 0)
			{
				// default to "Any Finger"
				return new FingerTypes[] {FingerTypes.AnyFinger,};
			}

			var ccs = new FingerTypes[fingerTypes.Length];
			for (var i = 0; i < fingerTypes.Length; i++)
				ccs[i] = (FingerTypes)fingerTypes[i];

			return ccs;
		}

		public void CancelCapture()
		{
			// Stop is called only once the controller is configured, so cancelling before any
			// capture does nothing.
			if(AppFramework.Init(false).CaptureController.IsConfigured)
				AppFramework.Init(false).CaptureController.Stop();
		}

		public FingerType[] GetFingerTypes(byte[] fingerprint)
		{
			try
			{
				FingerTypes[] fingerTypes = new FmrExtractor().GetFingerTypes(new List<byte[]>(new byte[][] { fingerprint }));
				FingerType[] result = new FingerType[fingerTypes.Length];
				var idx = 0;
				foreach (var fingerType in fingerTypes)
					result[idx++] = (FingerType)fingerType;
				return result;
			}
			catch (Exception exception)
			{
				throw new PIVCheckAPIException(exception.Message);
			}
		}
	}
}
