/*
 * Entry point of the API: constructing it installs and checks a license, and its properties hand
 * out the biometrics, PKI, hotlist and smart card managers. The biometrics, hotlist and smart card
 * managers are created lazily and kept for the life of this object. PKI managers, registration
 * managers and challenge verifiers are created new on each request. Static members cover logging
 * setup, version, system ID and license download, and Dispose releases the smart card manager and
 * logs out of the framework.
 */
using System;
using System.IO;
using System.Net;
using Evsator.Application.Framework;
using Evsator.PivCheck.Blacklists.Plugins;
using log4net;
using log4net.Config;
using log4net.Repository.Hierarchy;

namespace Evsator.PIVCheckAPI
{
	public class PIVCheckAPICore: IDisposable
	{
		private SmartCardManager smartCardManager;
		private BiometricsManager biometricsManager;
		private CclManager cclManager;

		static PIVCheckAPICore()
		{
			// force logging file creation
			XmlConfigurator.Configure(new FileInfo(Path.Combine(AppFramework.ApplicationDirectory, "logging.xml")));
			ILog log = LogManager.GetLogger("");
		}

		/// <summary>
		/// Sets the level of the root logger.
		/// </summary>
		public static LogLevel LogLevel
		{
			set
			{
				var hierarchy = (Hierarchy) LogManager.GetRepository();
				var root = hierarchy.Root;
				// Off and Info map directly, and any other value sets Debug.
				root.Level = value == LogLevel.Off ? log4net.Core.Level.Off :
					(value == LogLevel.Info ? log4net.Core.Level.Info : log4net.Core.Level.Debug);
			}
		}

		/// <summary>
		/// Gets the version number of this PIVCheckAPI.
		/// </summary>
		public static string Version
		{
			get { return AppFramework.ApplicationVersion; }
		}

		public static LicenseInfo DownloadLicense(string purchaseId)
		{
			var req = WebRequest.Create(string.Format(
				"http://licenses.example/pivcheck.cgi?machineid={0}&systemid={1}&idxcomputerid={2}&app=fips201sdk&lsystemid={3}&pid=${4}",
				AppFramework.Init(false).LicenseController.MachineID,
				AppFramework.Init(false).LicenseController.SystemID,
				AppFramework.Init(false).VerificationController.ComputerID,
				AppFramework.Init(false).LicenseController.LegacySystemID,
				purchaseId ?? ""));

			using (var response = req.GetResponse().GetResponseStream())
			using (var reader = new StreamReader(response))
			{
				// The reply is comma-separated as license, matcher customer ID, then matcher
				// license; a reply with fewer than three parts throws IndexOutOfRangeException.
				var values = reader.ReadToEnd().Split(',');
				return new LicenseInfo(values[0], values[1], values[2]);
			}
		}

		public static string SystemID
		{
			get { return AppFramework.Init(false).LicenseController.SystemID; }
		}

		public PIVCheckAPICore(string license)
		{
			try
			{
				ILicenseController controller = AppFramework.Init(false).LicenseController;
				controller.InstallLicenseKey(license, false);
				// The license must be unexpired and must include the PivCheck option.
				if ((controller.ExpirationDate <= DateTime.Now) ||
				    (!controller.Options[LicenseOptions.PivCheck]))
				{
					throw new LicenseException("Invalid license");
				}
			}
			catch (Exception exception)
			{
				// Every failure, including the LicenseException above, is rethrown as a
				// LicenseException carrying only the message.
				throw new LicenseException(exception.Message);
			}
		}

		public IBiometricsManager BiometricsManager
		{
			get { return biometricsManager ?? (biometricsManager = new BiometricsManager()); }
		}

		public IPKIManager PKIManager
		{
			get
			{
				// the PKI plugin needs to be registered when new IPKIManager instance is requested
				var application = AppFramework.Init(false);
				// Registers the PKI plugin with the framework's configuration and license
				// controller before each new manager is returned.
				new PkiPlugin().Initialize(application.ConfigSerializer, application.LicenseController);

				return new PKIManager();
			}
		}

		public ICclManager CclManager
		{
			get { return cclManager ?? (cclManager = new CclManager()); }
		}

		public ISmartCardManager SmartCardManager
		{
			get { return smartCardManager ?? (smartCardManager = new SmartCardManager()); }
		}

		public IRegistrationManager GetRegistrationManager(string ip, int port)
		{
			return new RegistrationManager(ip, port); 
		}

		public IChallengeVerifier GetChallengeVerifier(byte[] certificate)
		{
			return new ChallengeVerifier(certificate);
		}

		public void Dispose()
		{
			if (smartCardManager != null)
			{
				smartCardManager.Dispose();
				smartCardManager = null;
			}

			AppFramework.Init(false).Logout();
		}
	}
}
