using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Management;
using System.Reflection;
using log4net;
using Microsoft.Win32;
using Unikey.Net.Apis;

namespace Evsator.Application.Framework {
	/// <summary>
	///	Implementation of the ILicenseController interface.
	/// </summary>
	public class LicenseController : ILicenseController {
		public static readonly DateTime MaxExpirationDate = new DateTime(2038, 1, 17);

		private DateTime _ExpirationDate = DateTime.Now;
		private string _LicenseKey = "";
		private readonly IDictionary<LicenseOptions, bool> _LicenseOptions = new Dictionary<LicenseOptions, bool>();
		private static string _MachineID = string.Empty;
		private static string _LegacySystemID = string.Empty;
		private string _SystemID = string.Empty;


		/// <summary>
		///	Initializes a new instance of the LicenseController class.
		/// </summary>
		public LicenseController() {
			ObtainSystemID();

			foreach (LicenseOptions option in GetLicenseOptionsArray()) {
				_LicenseOptions[option] = false;
			}
			ReadKey();
		}

		#region ILicenseController Members

		/// <summary>
		///	Gets the expiration date
		/// </summary>
		public DateTime ExpirationDate {
			get { return _ExpirationDate; }
		}

		/// <summary>
		///	Determines whether this instance is licensed.
		/// </summary>
		/// <returns><see langword="true"/> if this instance is licensed; otherwise, <see langword="false"/>.</returns>
		public bool IsLicensed {
			get {
				return _LicenseOptions[AppFramework.IsOmniCheck ? LicenseOptions.OMNICheck : LicenseOptions.PIVCheck] &&
				       _ExpirationDate > DateTime.Now;
			}
		}

		/// <summary>
		///	Determines whether this instance is licensed for PACS Plus functionality.
		/// </summary>
		/// <returns><see langword="true"/> if this instance is licensed for PACS Plus functionality; otherwise, <see langword="false"/>.</returns>
		public bool IsPlusLicensed {
			get {
				return IsLicensed &&
				       _LicenseOptions[AppFramework.IsOmniCheck ? LicenseOptions.OMNICheckPlus : LicenseOptions.PIVCheckPlus];
			}
		}

		public IDictionary<LicenseOptions, bool> Options {
			get { return _LicenseOptions; }
		}

		public string LicenseKey {
			get { return _LicenseKey; }
		}


		public string SystemID {
			get { return _SystemID; }
		}

		public string MachineID {
			get { return _MachineID; }
		}

		public string LegacySystemID {
			get { return _LegacySystemID; }
		}

		/// <summary>
		///	Installs the license key.
		/// </summary>
		/// <param name="licenseKey">The user-provided license key.</param>
		/// <exception cref="LicenseException"><paramref name="licenseKey"/> is invalid.</exception>
		public void InstallLicenseKey(string licenseKey) {
			InstallLicenseKey(licenseKey, true);
		}

		/// <summary>
		///	Installs the license key and saves it in the registry.
		/// </summary>
		/// <param name="licenseKey">The user-provided license key.</param>
		/// <param name="save">If <see langword="true" />, the license key will be saved to the registry.</param>
		/// <exception cref="LicenseException"><paramref name="licenseKey"/> is invalid.</exception>
		public void InstallLicenseKey(string licenseKey, bool save) {
			LoadKey(licenseKey);

			if (save) {
				Settings.Default[SettingsKey] = licenseKey;
			}
		}

		#endregion

		private string SettingsKey {
			get { return "license." + SystemID; }
		}

		private string LegacySettingsKey {
			get { return "license." + LegacySystemID; }
		}

		/// <summary>
		///	Reads a previously-saved license key from the license key file.
		///	The file will be deleted immediately afterwards, if found.
		///	
		///	If the license file is not found, or if the license file is empty,
		///	then any previously-cached license key will be used.
		/// </summary>
		private void ReadKey() {
			string licenseKey;
			try {
				licenseKey = Settings.Default.GetString(SettingsKey);

				if (licenseKey == "") {
					// Check for file
					if (File.Exists(LicenseFileName)) {
						using (StreamReader reader = File.OpenText(LicenseFileName)) {
							licenseKey = reader.ReadLine();
						}

						// Delete File
						File.Delete(LicenseFileName);
					} else if (File.Exists(OldLicenseFileName)) {
						using (StreamReader reader = File.OpenText(OldLicenseFileName)) {
							licenseKey = reader.ReadLine();
						}

						// Delete File
						File.Delete(OldLicenseFileName);
					}

					licenseKey = (licenseKey ?? "").ToUpper();

					// Save the settings
					if (licenseKey != "")
						Settings.Default[SettingsKey] = licenseKey;
				}

				string legacyLicenseKey = Settings.Default.GetString(LegacySettingsKey);
				if (legacyLicenseKey != "") {
					LoadKey(legacyLicenseKey);
				} else if (!string.IsNullOrEmpty(licenseKey)) {
					LoadKey(licenseKey);
				}
			} catch (LicenseException) {
			}
		}

		/// <summary>
		///	Loads the key provided.
		/// </summary>
		/// <param name="licenseKey">The Base32-encoded license key.</param>
		/// <exception cref="LicenseException"><paramref name="licenseKey"/> is invalid.</exception>
		private void LoadKey(string licenseKey) {
			if (string.IsNullOrEmpty(licenseKey)) {
				throw new ArgumentNullException("licenseKey");
			}

			byte[] licenseBytes = Base32.FromBase32(licenseKey);


			// Validate the checksum
			if (licenseBytes.Length != 12) {
				throw new LicenseException("The license key " + licenseKey + " is invalid.");
			}
			byte[] uint16Value = {
			                     	licenseBytes[2],
			                     	licenseBytes[6],
			                     	0x00,
			                     	0x00
			                     };

			UInt16 checksum = BitConverter.ToUInt16(uint16Value, 0);
			licenseBytes[2] = licenseBytes[6] = 0x00;
			UInt16 calculatedChecksum = new Crc16().ComputeChecksum(licenseBytes);

			if (checksum != calculatedChecksum) {
				throw new LicenseException("The license key " + licenseKey.ToUpper() + " is invalid.");
			}

			// Validate the System ID / MACHINE ID
			byte[] uint32Value = new byte[4];
			uint32Value[0] = licenseBytes[0];
			uint32Value[1] = licenseBytes[4];
			uint32Value[2] = licenseBytes[8];
			uint32Value[3] = licenseBytes[10];

			uint UintHostID = BitConverter.ToUInt32(uint32Value, 0);
			uint hostID = new Crc32().ComputeChecksum(Base32.FromBase32(SystemID));
			uint legacy = LegacySystemID == "" ? 0 : new Crc32().ComputeChecksum(Base32.FromBase32(LegacySystemID));

			if( hostID != UintHostID) {
				if (legacy == UintHostID) {
					// Previous versions got the license for the WRONG ID
					// We use the legacy systemID to fix the problem
					_SystemID = _LegacySystemID;
					_MachineID = _LegacySystemID;
				} else {
					throw new LicenseException("The license key " + licenseKey.ToUpper() + " is invalid.");
				}
			}

			// Get the expiration date
			uint32Value[0] = licenseBytes[1];
			uint32Value[1] = licenseBytes[5];
			uint32Value[2] = licenseBytes[9];
			uint32Value[3] = licenseBytes[11];


			int seconds = BitConverter.ToInt32(uint32Value, 0);

			DateTime unixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
			_ExpirationDate = unixEpoch.AddSeconds(seconds).ToLocalTime();


			// Get the License Options
			uint16Value[0] = licenseBytes[3];
			uint16Value[1] = licenseBytes[7];


			UInt16 flagsValue = BitConverter.ToUInt16(uint16Value, 0);

			_LicenseKey = licenseKey.ToUpper();
			_LicenseOptions.Clear();

			foreach (LicenseOptions option in GetLicenseOptionsArray()) {
				bool value = (flagsValue & (1 << (int) option)) != 0;
				_LicenseOptions[option] = value;
			}

		}

		private string LicenseFileName {
			get { return Path.Combine(AppFramework.ApplicationDirectory, "license." + SystemID + ".txt"); }
		}

		private static string OldLicenseFileName {
			get { return Path.Combine(AppFramework.ApplicationDirectory, "license.txt"); }
		}

		private static Array GetLicenseOptionsArray() {
			var licenseFields = new List<LicenseOptions>();
			FieldInfo[] fields = typeof (LicenseOptions).GetFields(
				BindingFlags.Static
				| BindingFlags.Public);

			foreach (FieldInfo fi in fields) {
				licenseFields.Add((LicenseOptions) fi.GetValue(null));
			}

			return licenseFields.ToArray();
		}

		private static string GetProductID() {
			string value = (Registry.GetValue(
				@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion",
				"ProductId",
				"") ?? "").ToString();

			string hexString = "";

			foreach (char c in value) {
				hexString += Convert.ToInt32(c).ToString("X2");
			}

			return hexString;
		}


		private static string GetMachineName() {
			string hexString = "";

			string value = Environment.MachineName;

			foreach (char c in value) {
				hexString += Convert.ToInt32(c).ToString("X2");
			}

			return hexString;
		}

		private static string GetMacAddress() {
			try {
				return GetMacAddressFromWmi();
			} catch (Exception ex) when (ex is NotImplementedException || ex is PlatformNotSupportedException || ex is ManagementException || ex is TypeInitializationException) {
				// no WMI on this platform (Mono)
				return string.Empty;
			}
		}

		private static string GetMacAddressFromWmi() {
			ManagementClass mc = new ManagementClass("Win32_NetworkAdapterConfiguration");
			ManagementObjectCollection moc = mc.GetInstances();
			string value = string.Empty;

			foreach (ManagementObject o in moc) {
				using (o) {
					if (!string.IsNullOrEmpty(value))
						continue;

					if ((bool) o["IPEnabled"] == true) {
						// Don't return the IP, the IP will change if DHCP is changed.

						value = o["MacAddress"].ToString();
						value = value.Replace(":", "");
					}
				}
			}

			return value;
		}

		private static string GetProcessorID() {
			try {
				return GetProcessorIDFromWmi();
			} catch (Exception ex) when (ex is NotImplementedException || ex is PlatformNotSupportedException || ex is ManagementException || ex is TypeInitializationException) {
				// no WMI on this platform (Mono)
				return string.Empty;
			}
		}

		private static string GetProcessorIDFromWmi() {
			ManagementClass mc = new ManagementClass("Win32_Processor");
			ManagementObjectCollection moc = mc.GetInstances();
			string value = string.Empty;

			foreach (ManagementObject o in moc) {
				using (o) {
					if (!string.IsNullOrEmpty(value))
						continue;

					// Processor ID not available in virtual machines
					if (o.Properties["ProcessorId"].Value != null) {
						value = o.Properties["ProcessorId"].Value.ToString();
					}
				}
			}
			return value;
		}

		private static string GetVolumeSerialNo() {
			try {
				return GetVolumeSerialNoFromWmi();
			} catch (Exception ex) when (ex is NotImplementedException || ex is PlatformNotSupportedException || ex is ManagementException || ex is TypeInitializationException) {
				// no WMI on this platform (Mono)
				return string.Empty;
			}
		}

		private static string GetVolumeSerialNoFromWmi() {
			using (
				ManagementObject disk = new ManagementObject("win32_logicaldisk.deviceid=\"C:\""))
			{
				disk.Get();
				return disk["VolumeSerialNumber"].ToString();
			}
		}

		private void ObtainSystemID() {
			if (_MachineID != "") {
				_SystemID = _MachineID;
				return;
			}

			long[] handles;
			long[] ids;

			long bufferLen = 0;

			long uResult = UnikeyAppApis.UniKey_Find(out handles, out ids, ref bufferLen);

			if (uResult == 0) {
				byte[] bytes = new byte[4];
				bytes[0] = (byte) (ids[0]);
				bytes[1] = (byte) (ids[0] >> 0x08);
				bytes[2] = (byte) (ids[0] >> 0x10);
				bytes[3] = (byte) (ids[0] >> 0x18);

				LogManager.GetLogger(typeof (LicenseController)).InfoFormat("Found USB dongle ID: {0}", ids[0]);
				// We found a dongle
				_MachineID = ConvertInfoToSystemID(bytes);
			}
			else {
				_MachineID = ConvertInfoToSystemID(GetMachineName()
				                                   + "FF" + GetProductID()
				                                   + "FF" + GetProcessorID()
				                                   + "FF" + GetVolumeSerialNo());
				_LegacySystemID = ConvertInfoToSystemID(GetMacAddress()
				                                        + "FF" + GetProcessorID()
				                                        + "FF" + GetVolumeSerialNo());
			}
			_SystemID = _MachineID;
		}


		private static string ConvertInfoToSystemID(string info) {
			byte[] buffer = new byte[info.Length/2];
			for (int i = 0; i < buffer.Length; i++) {
				buffer[i] = Byte.Parse(info.Substring(i*2, 2), NumberStyles.HexNumber);
			}
			return ConvertInfoToSystemID(buffer);
		}

		private static string ConvertInfoToSystemID (byte[] infoBytes) {
			var crc32 = new Crc32();
			var temp = new byte[4];

			UInt32 checksum = crc32.ComputeChecksum(infoBytes);

			temp = BitConverter.GetBytes(checksum);
			return Base32.ToBase32(temp);
		}



	}
}
