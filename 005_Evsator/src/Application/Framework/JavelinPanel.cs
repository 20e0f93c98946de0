/*
 * Holds the settings of one access-control panel and works out its live status from files on disk
 * or from a PamState object. Most settings are plain properties over fields that start with
 * default values. The status members (State, FirmwareVersion, IsConfigured, IsOnline,
 * IsUpdatePending, LastActivityTimestamp) are recomputed on every read. For PanelType.PAMv4 that
 * status comes from a status file named after PamLockId. For any other type it comes from a
 * PamState that State creates when first read. Panels can be built empty, copied from another
 * IJavelinPanel, or filled from a long argument list, and they compare field by field with a
 * matching hash.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Security.Cryptography.X509Certificates;

using log4net;
using CompactFormatter.Attributes;
using Evsator.Application.Framework.Source;
using System.Security.Cryptography;
using System.Management;

namespace Evsator.Application.Framework
{
    /// <summary>
    /// Readers live in a list that Equals compares element by element in order, while GetHashCode
    /// uses only the list's size. Because of that, two panels with equal readers always hash the
    /// same.
    /// </summary>
    public class JavelinPanel: IJavelinPanel
    {
        #region fields
        /// <summary>
        /// Measured in seconds, so the default of 28800 is eight hours. CacheTtl starts at the same
        /// value.
        /// </summary>
        private int cacheGracePeriod = 28800;
        private int cacheTtl = 28800;
        private int cardCacheSize = 10000;
        private string description = string.Empty;
        private bool debug;
        private string group = string.Empty;
        private string ip = string.Empty;
        /// <summary>
        /// Default port for JavNet connections. The copy constructor and the long constructor both
        /// overwrite it.
        /// </summary>
        private int javNetPort = 10201;
        private bool javNetRemoteEnabled;
        private bool javNetSslEnabled;
        private DateTime lastModified;
        private int licenseCheckTimeout = 10;
        private int licensedReaders;
        private string pacs = string.Empty;
        private int pingInterval = 60;
        private PanelType type = PanelType.PAMv5;
        private List<IJavelinReader> readers;
        /// <summary>
        /// Measured in minutes, as the property comment says, so the default of 1440 is 24 hours.
        /// The TWIC variant below starts at the same value.
        /// </summary>
        private long pamDegradedModeTimeout = 1440;
        private long pamDegradedModeTimeoutTwic = 1440;
        private string pamGateway = "0.0.0.0";
        private uint pamLockId;
        private string pamNetmask = "255.255.255.0";
        private long pamPacsServiceSilenceInterval = 120;
        /// <summary>
        /// IsOnline reads this value as milliseconds when the panel is PAMv4. The default of 30000
        /// then adds 30 seconds to the online window.
        /// </summary>
        private long pamPacsServiceTimeout = 30000;
        private long pamPanelTimeout = 1500;
        private ushort pamPortNumber = 1971;
        private bool pamPowerFailEnabled;
        private bool pamPowerFailNormallyOpen;
        private bool pamSendWiegandOutput;
        private bool pamTamperEnabled;
        private bool pamTamperNormallyOpen;
        /// <summary>
        /// Not serialized. After deserialization it is null, and the State getter builds it again
        /// on first read.
        /// </summary>
        [NotSerialized]
        private PamState state = null;
        private int uuidGuidOutputFormat = 7;
        /// <summary>
        /// Backs both FascNOutputFormat and WiegandFormat, so setting either one changes the other.
        /// </summary>
        private int wiegandFormat = 9;
        private int eventLogBufferSize = 10000;
        /// <summary>
        /// Starts at DateTime.MinValue. The copy constructor copies it, but Equals and GetHashCode
        /// ignore it.
        /// </summary>
        private DateTime pamWiegandTimestamp = DateTime.MinValue;
        private WiegandPINFormat pinOutputFormat = WiegandPINFormat.BCD;
        private bool usePacsCardId;
        #endregion

        #region properties
        /// <summary>
        /// Stays null for PAMv4 panels, so every caller must check for null. For other types it is
        /// created once, from the IP value at the first read, and reused after that.
        /// </summary>
        public PamState State
        {
            get
            {
                if (state == null && Type != PanelType.PAMv4)
                {   //We must construct the URI here so that it updates if the IP ever gets updated
                    state = new PamState(IP);
                }

                return state;
            }
        }

        public Version FirmwareVersion
        {
            get
            {
                string version = "0.0.0.0";
                if (State != null && !string.IsNullOrWhiteSpace(State.FirmwareVersion))
                    version = State.FirmwareVersion;

                return new Version(version);
            }
        }

        public bool IsNewFirmwareAvailable
        {
            get
            {
                if (State == null)
                    return false;

                string latestFirmware = PamState.GetLatestAvailableFirmware(!string.IsNullOrWhiteSpace(State.FirmwareType) ? State.FirmwareType : "pam");
                if (String.IsNullOrEmpty(latestFirmware))
                    return false;

                return new Version(PamState.GetVersion(latestFirmware)).CompareTo(FirmwareVersion) > 0;
            }
        }

        public PanelType Type
        {
            get { return type; }
            set { type = value; }
        }

        /// <summary>
        /// Trims and maps null to empty on both read and write. This matters because the long
        /// constructor writes the field directly, so "  A1 " stored there still reads as "A1".
        /// </summary>
        public string Pacs
        {
            get { return (pacs ?? String.Empty).Trim(); }
            set { pacs = (value ?? String.Empty).Trim(); }
        }

        public string IP
        {
            get { return ip; }
            set { ip = value; }
        }

        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        public bool Debug
        {
            get { return debug; }
            set { debug = value; }
        }

        public int EventLogBufferSize
        {
            get { return eventLogBufferSize; }
            set { eventLogBufferSize = value; }
        }

        /// <summary>
        /// Non-PAMv4 panels always count as configured. A PAMv4 panel counts only once its status
        /// file has a non-empty first line, and checking that means reading the file on every
        /// access.
        /// </summary>
        public bool IsConfigured
        {
            get
            {
                return ((Type != PanelType.PAMv4) || (PamFirmwareVersion != string.Empty));
            }
        }

        /// <summary>
        /// True if the panel has shown activity within its ping interval plus timeout.
        /// </summary>
        public bool IsOnline
        {
            get
            {
                // A panel with no IP is never online, whatever its timestamps say.
                if (string.IsNullOrEmpty(IP))
                    return false;

                // State is never null here because the type is not PAMv4. The panel is offline
                // until PamState has an IP of its own.
                if ((Type != PanelType.PAMv4) && string.IsNullOrEmpty(State.IP))
                    return false;

                if ((Type == PanelType.PAMv4) && (PamFirmwareVersion == string.Empty))
                    return false;

                // The online window is a ping interval plus a timeout, each clamped at zero. For
                // non-PAMv4 with PingInterval 60 and LicenseCheckTimeout 10, that is 60000 + 10000
                // ms, so activity in the last 70 s means online. PAMv4 uses a fixed 60 s plus
                // PamPacsServiceTimeout in milliseconds, which is 90 s with the defaults.
                double pingIntervalMs = (Math.Max(Type != PanelType.PAMv4 ? PingInterval : 60, 0) * 1000.0);
                double timeoutMs = Math.Max(Type != PanelType.PAMv4 ? LicenseCheckTimeout * 1000.0 : PamPacsServiceTimeout, 0);
                DateTime cutoff = DateTime.Now - TimeSpan.FromMilliseconds(pingIntervalMs + timeoutMs);
                // For non-PAMv4 panels, reading this reloads the state. For PAMv4 a missing file
                // gives MinValue, which always falls before the cutoff.
                DateTime lastActivityTimestamp = LastActivityTimestamp;
                return (lastActivityTimestamp >= cutoff);
            }
        }

        /// <summary>
        /// Reports true when any of three things is newer than the last configuration download: the
        /// panel settings, the shared certs folder, or a reader's assurance profile. PAMv4 panels
        /// have no State and always report false.
        /// </summary>
        public bool IsUpdatePending
        {
            get
            {
                if (State == null)
                    return false;

                bool appHasChanged = (LastModified > State.LastConfigDownload);

                // The certs folder is shared by every panel under the application directory, so a
                // change there marks every non-PAMv4 panel as pending. A missing folder counts as
                // unchanged.
                string certsFolder = Path.Combine(Path.Combine(AppFramework.ApplicationDirectory, "pam"), "certs");
                bool certsHaveChanged = Directory.Exists(certsFolder) && new DirectoryInfo(certsFolder).LastWriteTime > State.LastConfigDownload;

                bool readersHaveChanged = false;
                if (Readers != null && Readers.Count > 0)
                    foreach (IJavelinReader reader in Readers)
                    {
                        // Reader profiles are compared with the last ping time, not with
                        // LastConfigDownload. The loop stops at the first newer profile.
                        if (reader.AssuranceProfileLastModified > State.LastPingTimestamp)
                        {
                            readersHaveChanged = true;
                            break;
                        }
                    }

                return appHasChanged || certsHaveChanged || readersHaveChanged;
            }
        }

        /// <summary>
        /// Timestamp of the last activity from the device
        /// </summary>
        public DateTime LastActivityTimestamp
        {
            get
            {
                // Non-PAMv4 panels reload the state first so the timestamps are current. The
                // result is whichever is later, the last ping or the last activity.
                if (Type != PanelType.PAMv4)
                {
                    State.Reload();
                    return ((State.LastPingTimestamp > State.LastActivityTimestamp) ? State.LastPingTimestamp : State.LastActivityTimestamp);
                }
                else
                    return PamStatusWriteTime;
            }
        }

        public bool UsePacsCardID
        {
            get { return usePacsCardId; }
            set { usePacsCardId = value; }
        }

        public int LicensedReaders
        {
            get { return licensedReaders; }
            set { licensedReaders = value; }
        }

        public int LicenseCheckTimeout
        {
            get { return licenseCheckTimeout; }
            set { licenseCheckTimeout = value; }
        }

        /// <summary>
        /// Full path to log file for this PAM
        /// </summary>
        public string LogPath
        {
            // Builds the file name from the raw description field with every file-name-invalid and
            // path-invalid character removed. For example, "Gate 1/North" becomes "Gate
            // 1North.log" under pam\logs. A null or empty description gives ".log".
            get
            {
                string filename = description ?? "";
                string invalidchars = new string(Path.GetInvalidFileNameChars());
                string invalidpaths = new string(Path.GetInvalidPathChars());
                string invalids = invalidchars + invalidpaths;
                for (int i = 0; i < invalids.Length; ++i)
                {
                    char charact = invalids[i];
                    // Each invalid character is removed wherever it appears. A character found in
                    // both invalid sets is simply removed twice, which has no further effect.
                    filename = filename.Replace("" + charact, "");
                }
                return Path.Combine(AppFramework.ApplicationDirectory, Path.Combine(@"pam\logs", filename + ".log"));
            }
        }

        /// Number of cache entries on the Lock (Javelin v3 only)
        public int CardCacheSize
        {
            get { return cardCacheSize; }
            set { cardCacheSize = value; }
        }

        /// Time in seconds that an ID is stored in cache (Javelin v3 only)
        public int CacheTtl
        {
            get { return cacheTtl; }
            set { cacheTtl = value; }
        }

        /// Time in seconds that an ID is revoked after it has expired in cache (Javelin v3 only)
        public int CacheGracePeriod
        {
            get { return cacheGracePeriod; }
            set { cacheGracePeriod = value; }
        }

        public string Group
        {
            // The getter only maps null to empty. The setter also trims, but a value written
            // straight to the field, such as by the long constructor, keeps its spaces.
            get { return group ?? String.Empty; }
            set { group = (value ?? String.Empty).Trim(); }
        }

        /// <summary>
        /// Enables or disables remote Java Notification connections.
        /// (i.e.Java Notification connections that are not originating
        /// from the Monitoring Center's application server.)
        /// </summary>
        public bool JavNetRemoteEnabled
        {
            get { return javNetRemoteEnabled; }
            set { javNetRemoteEnabled = value; }
        }

        /// <summary>
        /// The port on which Java Notification connections are accepted.
        /// </summary>
        public int JavNetPort
        {
            get { return javNetPort; }
            set { javNetPort = value; }
        }

        /// <summary>
        /// Enables or disables SSL encrypted Java Notification connections.
        /// </summary>
        public bool JavNetSslEnabled
        {
            get { return javNetSslEnabled; }
            set { javNetSslEnabled = value; }
        }

        /// <summary>
        /// Frequency at which the connection between the Monitoring Center
        /// and the Java Notification PAM is confirmed. 
        /// </summary>
        public int PingInterval
        {
            get { return pingInterval; }
            set { pingInterval = value; }
        }

        /// <summary>
        /// The readers.
        /// </summary>
        public List<IJavelinReader> Readers
        {
            get { return readers; }
            set { readers = value; }
        }

        /// <summary>
        /// The last modified.
        /// </summary>
        public DateTime LastModified
        {
            get { return lastModified; }
            set { lastModified = value; }
        }

        /// <summary>
        /// The amount of time in minutes beyond which when the device has 
        /// not been able to communicate with the Monitoring Center that 
        /// the credential offline cache is 
        /// invalidated, forcing credential re-enrollment.
        /// </summary>
        public long PamDegradedModeTimeout
        {
            get { return pamDegradedModeTimeout; }
            set { pamDegradedModeTimeout = value; }
        }

        /// <summary>
        /// The amount of time in minutes beyond which when the device has 
        /// not been able to communicate with the Monitoring Center that 
        /// the TWIC credential offline cache is 
        /// invalidated, forcing credential re-enrollment.
        /// </summary>
        public long PamDegradedModeTimeoutTwic
        {
            get { return pamDegradedModeTimeoutTwic; }
            set { pamDegradedModeTimeoutTwic = value; }
        }

        /// <summary>
        /// Firmware version read from the PAM status file.
        /// Empty if no value was received.
        /// </summary>
        public string PamFirmwareVersion
        {
            // Makes up to 100 attempts, with no delay, while the status file exists. Each attempt
            // opens the file and returns the trimmed first line if it is non-empty. Any exception
            // is swallowed and the next attempt runs, and an empty first line also leads to
            // another attempt. The result is empty if the file is missing or never yields a line.
            // IsConfigured and IsOnline both call this, so each of their reads can hit the disk
            // many times.
            get
            {
                //Try to open the file N times.  It may be locked while we write to it
                for (int i = 0; i < 100 && File.Exists(PamStatusPath); ++i)
                    try
                    {
                        using (FileStream fs = File.OpenRead(PamStatusPath))
                            using (TextReader tr = new StreamReader(fs))
                            {
                                string result = tr.ReadLine();
                                if (!String.IsNullOrEmpty(result))
                                    return result.Trim();
                            }
                    }
                    catch { }

                return String.Empty;
            }
        }

        /// <summary>
        /// Sets the Gateway for static network connections.
        /// For DHCP connections, this value is ignored.
        /// </summary>
        public string PamGateway
        {
            get { return pamGateway; }
            set { pamGateway = value; }
        }

        /// <summary>
        /// The lock identifier of the PAM.
        /// </summary>
        public uint PamLockId
        {
            get { return pamLockId; }
            set { pamLockId = value; }
        }

        /// <summary>
        /// Sets the subnet mask for static network connections.
        /// For DHCP connections, this value is ignored.
        /// </summary>
        public string PamNetmask
        {
            get { return pamNetmask; }
            set { pamNetmask = value; }
        }

        /// <summary>
        /// The amount of time the PAM retries communication with 
        /// the server without notifying the device.
        /// </summary>
        public long PamPacsServiceSilenceInterval
        {
            get { return pamPacsServiceSilenceInterval; }
            set { pamPacsServiceSilenceInterval = value; }
        }

        /// <summary>
        /// The amount of time to wait for a response from the Monitoring Center
        /// when a credential is evaluated.
        /// </summary>
        public long PamPacsServiceTimeout
        {
            get { return pamPacsServiceTimeout; }
            set { pamPacsServiceTimeout = value; }
        }

        /// <summary>
        /// The amount of time that the PAM waits for a device response 
        /// when the Monitoring Center requests for device input.
        /// </summary>
        public long PamPanelTimeout
        {
            get { return pamPanelTimeout; }
            set { pamPanelTimeout = value; }
        }

        /// <summary>
        /// The port on which the PAM is listening.
        /// </summary>
        public ushort PamPortNumber
        {
            get { return pamPortNumber; }
            set { pamPortNumber = value; }
        }

        /// <summary>
        /// Enables or disables Power Fail lock status monitoring.
        /// </summary>
        public bool PamPowerFailEnabled
        {
            get { return pamPowerFailEnabled; }
            set { pamPowerFailEnabled = value; }
        }

        /// <summary>
        /// Contact Polarity of Power Fail input.
        /// </summary>
        public bool PamPowerFailNormallyOpen
        {
            get { return pamPowerFailNormallyOpen; }
            set { pamPowerFailNormallyOpen = value; }
        }

        /// <summary>
        /// Enable to dispatch Wiegand output on PAM.
        /// </summary>
        public bool PamSendWiegandOutput
        {
            get { return pamSendWiegandOutput; }
            set { pamSendWiegandOutput = value; }
        }

        /// <summary>
        /// File containing PAM status information such as firmware version.
        /// </summary>
        public string PamStatusPath
        {
            // The lock identifier is written in decimal as the file name. For example, PamLockId
            // 42 maps to pam\status\42 under the application directory.
            get { return Path.Combine(AppFramework.ApplicationDirectory, @"pam\" + @"status\" + Convert.ToString(pamLockId)); }
        }

        /// <summary>
        /// Last time the PAM firmware updated the status file.
        /// </summary>
        public DateTime PamStatusWriteTime
        {
            // Any error while checking or reading the file, or a missing file, gives
            // DateTime.MinValue. IsOnline then treats a PAMv4 panel as offline.
            get
            {
                try
                {
                    if (File.Exists(PamStatusPath))
                        return File.GetLastWriteTime(PamStatusPath);
                }
                catch { }

                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// Enables or disables Tamper lock status monitoring.
        /// </summary>
        public bool PamTamperEnabled
        {
            get { return pamTamperEnabled; }
            set { pamTamperEnabled = value; }
        }

        /// <summary>
        /// Contact Polarity of Tamper input.
        /// </summary>
        public bool PamTamperNormallyOpen
        {
            get { return pamTamperNormallyOpen; }
            set { pamTamperNormallyOpen = value; }
        }

        /// <summary>
        /// Timestamp in memory used to track Wiegand sends.
        /// </summary>
        public DateTime PamWiegandTimestamp
        {
            get { return pamWiegandTimestamp; }
            set { pamWiegandTimestamp = value; }
        }


        /// <summary>
        /// Wiegand output format for the FASC-N
        /// </summary>
        public int FascNOutputFormat
        {
            get { return wiegandFormat; }
            set { wiegandFormat = value; }
        }

        /// <summary>
        /// Specifies the wiegand output format for UUID guid
        /// </summary>
        public int UuidGuidOutputFormat
        {
            get { return uuidGuidOutputFormat; }
            set { uuidGuidOutputFormat = value; }
        }

        /// Same value as FascNOutputFormat
        public int WiegandFormat
        {
            get { return wiegandFormat; }
            set { wiegandFormat = value; }
        }

        /// Output format of the PIN
        public WiegandPINFormat PINOutputFormat
        {
            get { return pinOutputFormat; }
            set { pinOutputFormat = value; }
        }


        #endregion

        /// <summary>
        /// Default constructor.
        /// </summary>
        public JavelinPanel()
        { }

        /// <summary>
        /// Copy constructor.
        /// </summary>
        /// <param name="other"></param>
        public JavelinPanel(IJavelinPanel other)
        {
            // A null source leaves every field at its default. Copying goes through the property
            // setters, so Pacs and Group come out trimmed and null-safe. State and
            // EventLogBufferSize aside, every setting is copied. State is left null and rebuilt on
            // demand.
            if (other != null)
            {
                CacheGracePeriod = other.CacheGracePeriod;
                CacheTtl = other.CacheTtl;
                CardCacheSize = other.CardCacheSize;
                Debug = other.Debug;
                Description = other.Description;
                EventLogBufferSize = other.EventLogBufferSize;
                Group = other.Group;
                IP = other.IP;
                JavNetPort = other.JavNetPort;
                JavNetRemoteEnabled = other.JavNetRemoteEnabled;
                JavNetSslEnabled = other.JavNetSslEnabled;
                LastModified = other.LastModified;
                LicenseCheckTimeout = other.LicenseCheckTimeout;
                LicensedReaders = other.LicensedReaders;
                Pacs = other.Pacs;
                PamDegradedModeTimeout = other.PamDegradedModeTimeout;
                PamDegradedModeTimeoutTwic = other.PamDegradedModeTimeoutTwic;
                PamGateway = other.PamGateway;
                PamLockId = other.PamLockId;
                PamNetmask = other.PamNetmask;
                PamPacsServiceSilenceInterval = other.PamPacsServiceSilenceInterval;
                PamPacsServiceTimeout = other.PamPacsServiceTimeout;
                PamPanelTimeout = other.PamPanelTimeout;
                PamPortNumber = other.PamPortNumber;
                PamPowerFailEnabled = other.PamPowerFailEnabled;
                PamPowerFailNormallyOpen = other.PamPowerFailNormallyOpen;
                PamSendWiegandOutput = other.PamSendWiegandOutput;
                PamTamperEnabled = other.PamTamperEnabled;
                PamTamperNormallyOpen = other.PamTamperNormallyOpen;
                PamWiegandTimestamp = other.PamWiegandTimestamp;
                PingInterval = other.PingInterval;
                Type = other.Type;
                UsePacsCardID = other.UsePacsCardID;
                FascNOutputFormat = other.FascNOutputFormat;
                UuidGuidOutputFormat = other.UuidGuidOutputFormat;
                PINOutputFormat = other.PINOutputFormat;

                // Each reader is copied through JavelinReader's copy constructor, so the new panel
                // does not share reader objects with the source. An empty or null source list
                // leaves Readers null here, not empty.
                if (other.Readers != null && other.Readers.Count > 0)
                {
                    Readers = new List<IJavelinReader>();
                    foreach (IJavelinReader reader in other.Readers)
                    {
                        Readers.Add(new JavelinReader(reader));
                    }
                }
            }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="pacs"></param>
        /// <param name="ip"></param>
        /// <param name="description"></param>
        /// <param name="debug"></param>
        /// <param name="group"></param>
        /// <param name="usePacsCardId"></param>
        /// <param name="licensedReaders"></param>
        /// <param name="licenseCheckTimeout"></param>
        /// <param name="cardCacheSize"></param>
        /// <param name="cacheTtl"></param>
        /// <param name="cacheGracePeriod"></param>
        /// <param name="javNetRemoteEnabled"></param>
        /// <param name="javNetPort"></param>
        /// <param name="javNetSslEnabled"></param>
        /// <param name="readers"></param>
        /// <param name="lastModified"></param>
        /// <param name="type"></param>
        public JavelinPanel(string pacs, string ip, string description, bool debug, string group, bool usePacsCardId, int licensedReaders, int licenseCheckTimeout, int cardCacheSize, int cacheTtl, int cacheGracePeriod, bool javNetRemoteEnabled, int javNetPort, bool javNetSslEnabled, long pamDegradedModeTimeout, long pamDegradedModeTimeoutTwic, string pamGateway, uint pamLockId, string pamNetmask, long pamPacsServiceSilenceInterval, long pamPacsServiceTimeout, long pamPanelTimeout, ushort pamPortNumber, bool pamPowerFailEnabled, bool pamPowerFailNormallyOpen, bool pamSendWiegandOutput, bool pamTamperEnabled, bool pamTamperNormallyOpen, int pingInterval, List<IJavelinReader> readers, DateTime lastModified, PanelType type, int fascNOutputFormat, int uuidGuidOutputFormat, WiegandPINFormat pinOutputFormat, int eventLogBufferSize)
        {
            // Assigns the fields directly, skipping the setters, so pacs and group are stored
            // exactly as passed, including null or surrounding spaces. The readers list is stored
            // as the given reference, and state stays null.
            this.pacs = pacs;
            this.ip = ip;
            this.description = description;
            this.debug = debug;
            this.eventLogBufferSize = eventLogBufferSize;
            this.group = group;
            this.usePacsCardId = usePacsCardId;
            this.licensedReaders = licensedReaders;
            this.licenseCheckTimeout = licenseCheckTimeout;
            this.cardCacheSize = cardCacheSize;
            this.cacheTtl = cacheTtl;
            this.cacheGracePeriod = cacheGracePeriod;
            this.javNetRemoteEnabled = javNetRemoteEnabled;
            this.javNetPort = javNetPort;
            this.javNetSslEnabled = javNetSslEnabled;
            this.pamDegradedModeTimeout = pamDegradedModeTimeout;
            this.pamDegradedModeTimeoutTwic = pamDegradedModeTimeoutTwic;
            this.pamGateway = pamGateway;
            this.pamLockId = pamLockId;
            this.pamNetmask = pamNetmask;
            this.pamPacsServiceSilenceInterval = pamPacsServiceSilenceInterval;
            this.pamPacsServiceTimeout = pamPacsServiceTimeout;
            this.pamPanelTimeout = pamPanelTimeout;
            this.pamPortNumber = pamPortNumber;
            this.pamPowerFailEnabled = pamPowerFailEnabled;
            this.pamPowerFailNormallyOpen = pamPowerFailNormallyOpen;
            this.pamSendWiegandOutput = pamSendWiegandOutput;
            this.pamTamperEnabled = pamTamperEnabled;
            this.pamTamperNormallyOpen = pamTamperNormallyOpen;
            this.pingInterval = pingInterval;
            this.readers = readers;
            this.lastModified = lastModified;
            this.type = type;
            this.wiegandFormat = fascNOutputFormat;
            this.uuidGuidOutputFormat = uuidGuidOutputFormat;
            this.pinOutputFormat = pinOutputFormat;
        }

        #region Equals Methods

        /// <summary>
        /// A null argument gives false and the same instance gives true. Otherwise every
        /// configuration field must match. lastModified, pamWiegandTimestamp and state are not
        /// compared.
        /// </summary>
        public bool Equals(JavelinPanel other)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // Uses the static object.Equals. For strings this means two nulls match, and
            // value-type fields are boxed and compared by value.
            if (!Equals(other.pacs, pacs)) return false;
            if (!Equals(other.ip, ip)) return false;
            if (!Equals(other.eventLogBufferSize, eventLogBufferSize)) return false;
            if (!Equals(other.description, description)) return false;
            if (!Equals(other.UsePacsCardID, UsePacsCardID)) return false;
            if (!Equals(other.licensedReaders, licensedReaders)) return false;
            if (!Equals(other.licenseCheckTimeout, licenseCheckTimeout)) return false;
            if (!Equals(other.cardCacheSize, cardCacheSize)) return false;
            if (!Equals(other.cacheTtl, cacheTtl)) return false;
            if (!Equals(other.cacheGracePeriod, cacheGracePeriod)) return false;
            if (!Equals(other.group, group)) return false;
            if (!Equals(other.javNetRemoteEnabled, javNetRemoteEnabled)) return false;
            if (!Equals(other.javNetPort, javNetPort)) return false;
            if (!Equals(other.javNetSslEnabled, javNetSslEnabled)) return false;
            if (!Equals(other.pamDegradedModeTimeout, pamDegradedModeTimeout)) return false;
            if (!Equals(other.pamDegradedModeTimeoutTwic, pamDegradedModeTimeoutTwic)) return false;
            if (!Equals(other.pamGateway, pamGateway)) return false;
            if (!Equals(other.pamLockId, pamLockId)) return false;
            if (!Equals(other.pamNetmask, pamNetmask)) return false;
            if (!Equals(other.pamPacsServiceSilenceInterval, pamPacsServiceSilenceInterval)) return false;
            if (!Equals(other.pamPacsServiceTimeout, pamPacsServiceTimeout)) return false;
            if (!Equals(other.pamPanelTimeout, pamPanelTimeout)) return false;
            if (!Equals(other.pamPortNumber, pamPortNumber)) return false;
            if (!Equals(other.pamPowerFailEnabled, pamPowerFailEnabled)) return false;
            if (!Equals(other.pamPowerFailNormallyOpen, pamPowerFailNormallyOpen)) return false;
            if (!Equals(other.pamSendWiegandOutput, pamSendWiegandOutput)) return false;
            if (!Equals(other.pamTamperEnabled, pamTamperEnabled)) return false;
            if (!Equals(other.pamTamperNormallyOpen, pamTamperNormallyOpen)) return false;
            if (!Equals(other.pingInterval, pingInterval)) return false;
            if (!Equals(other.type, type)) return false;
            if (!Equals(other.wiegandFormat, wiegandFormat)) return false;
            if (!Equals(other.uuidGuidOutputFormat, uuidGuidOutputFormat)) return false;
            if (!Equals(other.pinOutputFormat, pinOutputFormat)) return false;

            // Debug only counts for non-PAMv4 panels. By this point type already matches on both
            // sides, so checking this panel's type is enough. GetHashCode leaves debug out, which
            // keeps it consistent with this rule.
            if (type != PanelType.PAMv4 && other.debug != debug) return false;

            // The readers match if both lists are the same instance or both are null. If only one
            // is null they differ. Otherwise they must have the same count and equal elements in
            // the same order, so the same readers in a different order do not match.
            if (!ReferenceEquals(other.readers, readers))
            {
                if (other.readers != null && readers == null)
                    return false;
                if (readers != null && other.readers == null)
                    return false;
                if (other.readers != null && readers != null)
                {
                    if (!Equals(other.readers.Count, readers.Count))
                        return false;
                    for (int i = 0; i < other.readers.Count; i++)
                    {
                        // Compares each pair with the static object.Equals, which calls the
                        // reader's own Equals override.
                        if (!Equals(other.Readers[i], readers[i]))
                        {
                            return false;
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Requires the exact runtime type JavelinPanel, so an instance of a derived class never
        /// equals a JavelinPanel through this method.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            return obj.GetType() == typeof(JavelinPanel) && Equals((JavelinPanel)obj);
        }

        public override int GetHashCode()
        {
            // Starts from 6271 and, for each field, multiplies by 4219 and XORs in the field's
            // hash. unchecked lets the multiplication wrap on overflow instead of throwing. Fields
            // that Equals ignores are left out, so panels that are equal always hash the same.
            unchecked
            {
                int hash = 6271;
                // Null strings add 0, which matches Equals treating two nulls as equal.
                hash = (hash * 4219) ^ (pacs != null ? pacs.GetHashCode() : 0);
                hash = (hash * 4219) ^ (ip != null ? ip.GetHashCode() : 0);
                hash = (hash * 4219) ^ (description != null ? description.GetHashCode() : 0);
                hash = (hash * 4219) ^ eventLogBufferSize;
                hash = (hash * 4219) ^ usePacsCardId.GetHashCode();
                hash = (hash * 4219) ^ licensedReaders;
                hash = (hash * 4219) ^ licenseCheckTimeout;
                hash = (hash * 4219) ^ cardCacheSize;
                hash = (hash * 4219) ^ cacheTtl;
                hash = (hash * 4219) ^ cacheGracePeriod;
                hash = (hash * 4219) ^ (group != null ? group.GetHashCode() : 0);
                hash = (hash * 4219) ^ javNetRemoteEnabled.GetHashCode();
                hash = (hash * 4219) ^ javNetPort;
                hash = (hash * 4219) ^ javNetSslEnabled.GetHashCode();
                hash = (hash * 4219) ^ pamDegradedModeTimeout.GetHashCode();
                hash = (hash * 4219) ^ pamDegradedModeTimeoutTwic.GetHashCode();
                hash = (hash * 4219) ^ (pamGateway != null ? pamGateway.GetHashCode() : 0);
                hash = (hash * 4219) ^ pamLockId.GetHashCode();
                hash = (hash * 4219) ^ (pamNetmask != null ? pamNetmask.GetHashCode() : 0);
                hash = (hash * 4219) ^ pamPacsServiceSilenceInterval.GetHashCode();
                hash = (hash * 4219) ^ pamPacsServiceTimeout.GetHashCode();
                hash = (hash * 4219) ^ pamPanelTimeout.GetHashCode();
                hash = (hash * 4219) ^ pamPortNumber.GetHashCode();
                hash = (hash * 4219) ^ pamPowerFailEnabled.GetHashCode();
                hash = (hash * 4219) ^ pamPowerFailNormallyOpen.GetHashCode();
                hash = (hash * 4219) ^ pamSendWiegandOutput.GetHashCode();
                hash = (hash * 4219) ^ pamTamperEnabled.GetHashCode();
                hash = (hash * 4219) ^ pamTamperNormallyOpen.GetHashCode();
                hash = (hash * 4219) ^ pingInterval;
                // Uses only the list's element count, not the hash codes of its elements.
                hash = (hash * 4219) ^ (readers != null ? readers.Count : 0);
                hash = (hash * 4219) ^ type.GetHashCode();
                hash = (hash * 4219) ^ wiegandFormat.GetHashCode();
                hash = (hash * 4219) ^ uuidGuidOutputFormat.GetHashCode();
                hash = (hash * 4219) ^ pinOutputFormat.GetHashCode();
                return hash;
            }
        }

        /// <summary>
        /// The static object.Equals returns true when both sides are null and false when exactly
        /// one is. Otherwise it calls the left panel's Equals(object) override.
        /// </summary>
        public static bool operator ==(JavelinPanel left, JavelinPanel right)
        {
            return Equals(left, right);
        }

        /// <summary>
        /// This is the exact negation of ==, so it has the same null handling.
        /// </summary>
        public static bool operator !=(JavelinPanel left, JavelinPanel right)
        {
            return !Equals(left, right);
        }

        #endregion
    }
}
