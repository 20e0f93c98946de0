using System.Linq;
using Evsator.Application.Framework;

namespace Evsator.Applications.Verification.Config_controls
{
	/// <summary>
	/// The Reader Services client dialog: AddSdkClient filled from, and written back to, one client.
	/// </summary>
	public class ReaderServicesClientForm : AddSdkClient
	{
		private readonly IApplicationFramework framework;
		private ISdkClient client;

		public ReaderServicesClientForm(IApplicationFramework framework)
			: base(framework.Configuration.AssuranceProfiles.Select(p => p.Name), true, framework.PACSController.IsMultiPACS, true)
		{
			this.framework = framework;
			AvailablePacsPlugins = framework.Configuration.PACSPlugins;
		}

		/// <summary>
		/// Setting fills the fields; reading after OK copies them onto the same client. The
		/// reader limit is the licensed readers less those of the other configured clients.
		/// </summary>
		public ISdkClient ReaderServicesClient
		{
			get
			{
				if (DialogResult == System.Windows.Forms.DialogResult.OK)
				{
					client.IPAddress = IPAddress;
					client.Description = Description;
					client.AssuranceProfile = AssuranceProfile;
					client.IsJavelin = IsJavelin;
					client.Readers = ReaderLicenses;
					client.PivWiegandFormat = PivWiegandFormat;
					if (framework.PACSController.IsMultiPACS)
					{
						client.PACS = PacsPlugin;
					}
				}
				return client;
			}
			set
			{
				client = value;
				int licensed = framework.SdkLicenseController == null ? 0 : framework.SdkLicenseController.LicensedClients;
				int used = framework.Configuration.SdkClients.Where(c => c != value).Sum(c => c.Readers);
				ReaderLicenseLimit = System.Math.Max(licensed - used, value.Readers);
				IPAddress = value.IPAddress;
				Description = value.Description;
				AssuranceProfile = value.AssuranceProfile;
				IsJavelin = value.IsJavelin;
				PacsPlugin = value.PACS;
				ReaderLicenses = value.Readers;
				PivWiegandFormat = value.PivWiegandFormat;
			}
		}
	}
}
