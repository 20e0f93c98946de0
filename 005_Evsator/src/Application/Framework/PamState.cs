/*
 * Keeps the persisted state of one PAM device, such as its address, firmware, timestamps, reader
 * states and dip switch states, in a settings file named after its cleaned MAC address under
 * pam\state. Static helpers find firmware files under pam\firmware and pick the newest one by its
 * parsed version. Reads and writes of the state file are wrapped in a GlobalLock keyed on the file
 * name.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;

namespace Evsator.Application.Framework
{
    public class PamState : Settings
    {
        public static string StateDir
        {
            get { return Path.Combine(AppFramework.ApplicationDirectory, @"pam\state"); }
        }
        public static string FirmwareDir
        {
            get { return Path.Combine(AppFramework.ApplicationDirectory, @"pam\firmware"); }
        }
        public static string ClientCertsDir
        {
            get { return Path.Combine(AppFramework.ApplicationDirectory, @"pam\clientcerts"); }
        }
        /// <summary>
        /// Takes the base name of _filename without its extension and adds .cer inside the
        /// client-certificate directory.
        /// </summary>
        public string DefaultClientCertPath
        {
            get { return Path.Combine(ClientCertsDir, Path.GetFileNameWithoutExtension(_filename) + ".cer"); }
        }

        public static string GetVersion(string firmware)
        {
            Match match = Regex.Match(firmware, @"-(\d+\.\d+\.\d+(?:\.\d+)?)");
            return match.Success ? match.Groups[1].Value : "";
        }

        public static string GetLatestAvailablePamFirmware()
        {
            return GetLatestAvailableFirmware("pam");
        }

        /// <summary>
        /// <para>Copies any files in the "Factory" firmware directory to the "installed" firmware  directory.</para>
        /// </summary>
        public static void InitializeFirmwareFiles()
        {
            String factoryFirmwareDir = Path.Combine(FirmwareDir, "factory");
            if (Directory.Exists(factoryFirmwareDir))
            {
                foreach (String factoryFirmware in Directory.GetFiles(factoryFirmwareDir, "*.fw"))
                {
                    String intsalledFirmware = Path.Combine(FirmwareDir, Path.GetFileName(factoryFirmware));
                    if (!File.Exists(intsalledFirmware))
                    {
                        File.Copy(factoryFirmware, intsalledFirmware);
                    }
                }
            }
        }
        /// <summary>
        /// Returns just the file name, not the full path, of the highest-versioned *.fw file
        /// starting with the prefix, or "" if there is none. Versions are compared as Version
        /// objects, so 1.10.0 beats 1.9.0. On equal versions the first file found is kept, and
        /// files without a version are skipped.
        /// </summary>
        public static string GetLatestAvailableFirmware(string prefix)
        {
            if (!Directory.Exists(FirmwareDir))
                return ""; 
            string bestVersion = "";
            string bestFirmware = "";
            foreach (string file in Directory.GetFiles(FirmwareDir, "*.fw"))
            {
                string firmware = Path.GetFileName(file);
                if (!string.IsNullOrEmpty(firmware) && firmware.StartsWith(prefix))
                {
                    string version = GetVersion(firmware);
                    if (version != "")
                    {
                        if (bestVersion == "" || new Version(bestVersion).CompareTo(new Version(version)) < 0)
                        {
                            bestVersion = version;
                            bestFirmware = firmware;
                        }
                    }
                }
            }
            return bestFirmware;
        }

        /// <summary>
        /// Strips colons, dashes and spaces and upper-cases the rest, so "00:1a-2B 3c" becomes
        /// "001A2B3C" and different spellings of one MAC share a state file.
        /// </summary>
        private static string CleanMac(string mac)
        {
            return mac.Replace(":", "").Replace("-", "").Replace(" ", "").ToUpper();
        }

        public PamState(string mac) : base(Path.Combine(StateDir, CleanMac(mac))) { }

        public string IP
        {
            get { return GetString("IPAddress"); }
            set { this["IPAddress"] = value; }
        }
        public bool InstallLatestFirmware
        {
            get { return GetBool("InstallLatestFirmware"); }
            set { this["InstallLatestFirmware"] = value; }
        }
        public string FirmwareVersion
        {
            get { return GetString("FirmwareVersion"); }
            set { this["FirmwareVersion"] = value; }
        }
        public string FirmwareType
        {
            get { return GetString("FirmwareType"); }
            set { this["FirmwareType"] = value; }
        }
        /// <summary>
        /// Returns DateTime.MinValue while no ping has been recorded, and the two timestamps below
        /// behave the same way.
        /// </summary>
        public DateTime LastPingTimestamp
        {
            get { return GetDateTime("LastPingTimestamp", DateTime.MinValue); }
            set { this["LastPingTimestamp"] = value; }
        }
        public DateTime LastActivityTimestamp
        {
            get { return GetDateTime("LastActivityTimestamp", DateTime.MinValue); }
            set { this["LastActivityTimestamp"] = value; }
        }
        public DateTime LastConfigDownload
        {
            get { return GetDateTime("LastConfigDownload", DateTime.MinValue); }
            set { this["LastConfigDownload"] = value; }
        }
        /// <summary>
        /// The key is built from the reader id, for example "Reader2State" for readerId "2". A
        /// reader with no stored state reads as Online.
        /// </summary>
        public PamReaderState GetReaderState(String readerId)
        {
            return GetEnum<PamReaderState>(typeof(PamReaderState), "Reader" + readerId + "State", PamReaderState.Online);
        }
        public void SetReaderState(String readerId, PamReaderState state)
        {
            this["Reader" + readerId + "State"] = state;
        }
        /// <summary>
        /// Keys look like "Dip3State", and a switch with nothing stored reads as Unknown.
        /// </summary>
        public DipSwitchState GetDipSwitchState(int dipSwitch)
        {
            return GetEnum<DipSwitchState>(typeof(DipSwitchState), "Dip" + dipSwitch + "State", DipSwitchState.Unknown);
        }
        public void SetDipSwitchState(int dipSwitch, DipSwitchState state)
        {
            this["Dip" + dipSwitch + "State"] = state;
        }

        /// <summary>
        /// The global lock is held for the whole base save, and the load below uses the same lock.
        /// </summary>
        protected override void Save()
        {
            using (new GlobalLock(_filename))
            {
                base.Save();
            }
        }
        protected override void LoadFromFile()
        {
            using (new GlobalLock(_filename))
            {
                base.LoadFromFile();
            }
        }
    }
}
