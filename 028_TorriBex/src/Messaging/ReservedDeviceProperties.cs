/*
 * Collects the string keys for named device properties as constants, so callers share one spelling
 * for each key. Because they are const, referencing assemblies copy the values at compile time,
 * and changing a value means rebuilding them. The class has no instance members. Six constants
 * have values that differ from their names: Rs485Baudrate differs in case, OTGMode differs in
 * case, and the four Manipulation names are shortened to "Manip".
 */
namespace TorriBex.Messaging
{
    public class ReservedDeviceProperties
    {
        /// <summary>
        /// The value is "RS485Baudrate", the same string as RS485Baudrate below. Either name reads
        /// and writes the same property.
        /// </summary>
        public const string Rs485Baudrate = "RS485Baudrate";

        public const string ServerAddress = "ServerAddress";
        public const string ServerTCPPort = "ServerTCPPort";
        public const string ServerTLSPort = "ServerTLSPort";
        public const string ServerNetID = "ServerNetID";

        public const string DeviceTCPPort = "DeviceTCPPort";
        public const string DeviceTLSPort = "DeviceTLSPort";
        public const string DeviceAddress = "DeviceAddress";
        public const string DeviceSubnet = "DeviceSubnet";
        public const string DeviceGateway = "DeviceGateway";

        public const string GateAppMutexName = "GateAppMutexName";
        public const string GateAppPath = "GateAppPath";

        public const string DeviceActiveProtocol = "DeviceActiveProtocol";

        public const string WiegandFormatIn = "WiegandFormatIn";
        public const string WiegandFormatOut = "WiegandFormatOut";
        public const string WiegandFormatDuress = "WiegandFormatDuress";
        public const string WiegandFormatFailure = "WiegandFormatFailure";

        /// <summary>
        /// The four manipulation keys end in "Manip" rather than the full word, so code that builds
        /// keys from the name text will not match them.
        /// </summary>
        public const string WiegandFormatInManipulation = "WiegandFormatInManip";
        public const string WiegandFormatOutManipulation = "WiegandFormatOutManip";
        public const string WiegandFormatDuressManipulation = "WiegandFormatDuressManip";
        public const string WiegandFormatFailureManipulation = "WiegandFormatFailureManip";
        public const string GateAppHealthCheckInterval = "GateAppHealthCheckInterval";
        public const string GateAppMessageResponseTimeout = "GateAppMessageResponseTimeout";

        public const string Culture = "Culture";
        public const string StartGateApp = "StartGateApp";
        public const string NurseDebugLevel = "NurseDebugLevel";
        public const string LogUploadInterval = "LogUploadInterval";
        public const string ServerResponseTimeout = "ServerResponseTimeout";
        public const string UserActionTimeout = "UserActionTimeout";
        public const string DisplayTimeout = "DisplayTimeout";

        public const string FacilityCode = "FacilityCode";
        public const string AgencyCode = "AgencyCode";
        /// <summary>
        /// Shares its value with Rs485Baudrate above.
        /// </summary>
        public const string RS485Baudrate = "RS485Baudrate";
        public const string IsStandalone = "IsStandalone";
        public const string CardSiteID = "CardSiteID";
        public const string CardSiteIDSecondary = "CardSiteIDSecondary";

        public const string LastOperatorLoginName = "LastOperatorLoginName";

        public const string CardFingerprintTemplateFormat = "CardFingerprintTemplateFormat";

        public const string RSSUrl = "RSSUrl";
        public const string RSSFile= "RSSFile";

        public const string VolumeLevel = "VolumeLevel";

        public const string MaxEventLogRecords = "MaxEventLogRecords";

        public const string HIDiClassKey = "HIDiClassKey";

        public const string AdminLockoutTime = "AdminLockoutTime";

        /// <summary>
        /// The value is "OtgMode", which differs in case from the constant's name.
        /// </summary>
        public const string OTGMode = "OtgMode";

        public const string FingerprintCaptureTimeout = "FingerprintCaptureTimeout";

        public const string FingerprintMatchingSecurityLevel = "FingerprintMatchingSecurityLevel";

        public const string ServerMatchTimeout = "ServerMatchTimeout";

        public const string UVLedDelay = "UVLedDelay";

        public const string UVLedDuration = "UVLedDuration";

        public const string LogsLastUploaded = "LogsLastUploaded";

        public const string GateAppKillWaitTimeout = "GateAppKillWaitTimeout";

        public const string PanelInMonitorInterval = "PanelInMonitorInterval";

        public const string FailedMatchRetryAttempts = "FailedMatchRetryAttempts";

        public const string PanelInCheckEnabled = "PanelInCheckEnabled";

        public const string PanelInCheckDuration = "PanelInCheckDuration";

        public const string PINRetryAttempts = "PINRetryAttempts";

        public const string CredentialLockoutTimeout = "CredentialLockoutTimeout";

        public const string CredentialLockoutEnabled = "CredentialLockoutEnabled";

        public const string LiveFingerDetectionEnabled = "LiveFingerDetectionEnabled";

        public const string Timezone = "Timezone";

        public const string WiegandOutEnabled = "WiegandOutEnabled";

        public const string RelayOutDuration = "RelayOutDuration";

        public const string LineTriggerOutDuration = "LineTriggerOutDuration";

        public const string NurseLastStarted = "NurseLastStarted";

        public const string TLSForCertValidationEnabled = "TLSForCertValidationEnabled";

        public const string DisableTamperDuration = "DisableTamperDuration";

        public const string WiegandPassthroughEnabled = "WiegandPassthroughEnabled";

        public const string VerboseLoggingEnabled = "VerboseLoggingEnabled";

        public const string CardAssignedToDeviceEnabled = "CardAssignedToDeviceEnabled";

        public const string ContrastLevel = "ContrastLevel";

        public const string AccessScheduleMode = "AccessScheduleMode";

        public const string TandAEnabled = "TandAEnabled";

        /// <summary>
        /// DisableTamper and DisableTamperDuration are two separate keys.
        /// </summary>
        public const string DisableTamper = "DisableTamper";

        public const string WirelessEnabled = "WirelessEnabled";

        public const string UseUVLedForFingerCapture = "UseUVLedForFingerCapture";

        public const string DeviceRecycleTime = "DeviceRecycleTime";

        public const string DeviceLastRecycled = "DeviceLastRecycled";

    }
}
