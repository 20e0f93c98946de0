using System;
using System.Security.Cryptography;

namespace Evsator.Application.Framework {
	/// <summary>
	/// Reads the IdPublish licence key the way MpxLicenseController reads its own: 8 bytes that
	/// decrypt to CRC32(SystemID) and the licensed registration count.
	/// </summary>
	public class IdPublishLicenseController : IIdPublishLicenseController {
		private readonly IApplicationFramework _framework;
		private int _licensedRegistrations;
		private string _licenseKey = "";

		internal IdPublishLicenseController(IApplicationFramework framework) {
			_framework = framework;
			LicenseKey = Settings.Default.GetString(SettingsKey);
		}

		public string LicenseKey {
			get { return _licenseKey; }
			set {
				_licenseKey = value;
				_licensedRegistrations = 0;
				byte[] input = Base32.FromBase32(_licenseKey);
				if (input.Length != 8)
					return;

				TripleDESCryptoServiceProvider des = new TripleDESCryptoServiceProvider();
				des.Padding = PaddingMode.None;
				des.IV = new byte[] { 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07 };
				des.Key = new byte[] {
					0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0A, 0x0B, 0x0C, 0x0D, 0x0E, 0x0F, 0x10, 0x11, 0x12, 0x13,
					0x14, 0x15, 0x16, 0x17
				};
				try {
					input = des.CreateDecryptor().TransformFinalBlock(input, 0, input.Length);
				}
				catch (Exception) {
					return;
				}

				byte[] dword = { input[0], input[2], input[4], input[7] };
				uint actual = new Crc32().ComputeChecksum(Base32.FromBase32(_framework.LicenseController.SystemID));
				if (actual != BitConverter.ToUInt32(dword, 0))
					return;

				dword = new[] { input[1], input[3], input[5], input[6] };
				_licensedRegistrations = BitConverter.ToInt32(dword, 0);
			}
		}

		public int LicensedRegistrations {
			get { return _licensedRegistrations; }
		}

		public void Save() {
			Settings.Default[SettingsKey] = _licenseKey;
		}

		private string SettingsKey {
			get { return "idpublishlicense." + _framework.LicenseController.SystemID; }
		}
	}
}
