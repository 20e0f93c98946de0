/*
 * Turns a multi-PACS license key into the number of licensed PACSes for this system. Setting the
 * key Base32-decodes it, decrypts the 8-byte block with Triple DES, checks four bytes against the
 * CRC32 of the license controller's system ID, and reads the other four bytes as the count. The
 * key is read from settings under a name tied to the system ID, and is written back only by Save.
 */
using System;
using System.Security.Cryptography;

namespace Evsator.Application.Framework {
	public class MpxLicenseController : IMpxLicenseController {
		private readonly IApplicationFramework _framework;
		private int _licensedPacses;
		private string _licenseKey = "";

		internal MpxLicenseController(IApplicationFramework framework) {
			_framework = framework;
			LicenseKey = Settings.Default.GetString(SettingsKey);
		}

		#region IMpxLicenseController Members

		public string LicenseKey {
			get { return _licenseKey; }
			set {
				_licenseKey = value;
				
				// The count is reset first, so each early return below leaves it at 0.
				_licensedPacses = 0;
				byte[] input = Base32.FromBase32(_licenseKey);

				// licenses are fixed length
				if (input.Length != 8)
					return;

				TripleDESCryptoServiceProvider des = new TripleDESCryptoServiceProvider();

				des.Padding = PaddingMode.None;
				des.IV = new byte[] {
				                    	0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07
				                    };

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


				// quick integrity check
				byte[] dword = new byte[4];

				// The checksum and count bytes are interleaved: positions 0, 2, 4 and 7 carry the
				// checksum, and positions 1, 3, 5 and 6 carry the count read below.
				dword[0] = input[0];
				dword[1] = input[2];
				dword[2] = input[4];
				dword[3] = input[7];

				uint hashCode = BitConverter.ToUInt32(dword, 0);
				
				uint actual = new Crc32().ComputeChecksum(Base32.FromBase32(_framework.LicenseController.SystemID));
				// bad checksum
				if (actual != hashCode)
					return;

				dword[0] = input[1];
				dword[1] = input[3];
				dword[2] = input[5];
				dword[3] = input[6];

				_licensedPacses = BitConverter.ToInt32(dword, 0);
			}
		}

		public int LicensedPacses {
			get { return _licensedPacses; }
		}

		public void Save() {
			Settings.Default[SettingsKey] = _licenseKey;
		}
		#endregion
		
		private string SettingsKey
		{
			get { return "mpxlicense." + _framework.LicenseController.SystemID; }
		}
	}
}
