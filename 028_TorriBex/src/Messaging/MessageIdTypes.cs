using System;

namespace TorriBex.Messaging
{
    /// <summary>
    /// RalleTix2 message ids. Only the certificate validation range (1600-1603) is known from its
    /// callers; the other ids are distinct values within their ranges. General replies stay below
    /// 1000, which the UDP server does not send back; requests and data replies are above 1000.
    /// </summary>
    public static class MessageIdTypes
    {
        // General replies
        public const UInt32 ReceivedOk = 1;
        public const UInt32 UnknownMessage = 2;
        public const UInt32 InvalidRequest = 3;
        public const UInt32 InvalidData = 4;
        public const UInt32 OperationFailed = 5;
        public const UInt32 ServerSiteKeyMissing = 6;
        public const UInt32 ServerSiteKeyInvalid = 7;

        // Device
        public const UInt32 Register = 1000;
        public const UInt32 UnRegister = 1001;
        public const UInt32 RequestDeviceSync = 1002;
        public const UInt32 GetStatus = 1003;
        public const UInt32 IndicateDevice = 1004;
        public const UInt32 Reboot = 1005;
        public const UInt32 FactoryReset = 1006;
        public const UInt32 StartGateApp = 1007;
        public const UInt32 KillGateApp = 1008;
        public const UInt32 CalibrateFingerprintSensor = 1009;
        public const UInt32 GetCapabilities = 1010;
        public const UInt32 SendCapabilities = 1011;
        public const UInt32 GetProperties = 1012;

        // Time and network
        public const UInt32 GetTime = 1100;
        public const UInt32 SendTime = 1101;
        public const UInt32 GetEthernetConfiguration = 1110;
        public const UInt32 SendEthernetConfiguration = 1111;

        // Users and operators
        public const UInt32 GetUser = 1200;
        public const UInt32 GetOperator = 1210;
        public const UInt32 SendOperator = 1211;
        public const UInt32 RemoveOperator = 1212;
        public const UInt32 GetUserMetadata = 1220;
        public const UInt32 SendUserMetadata = 1221;
        public const UInt32 GetSupportedUserMetadata = 1222;
        public const UInt32 SendSupportedUserMetadata = 1223;

        // Prints
        public const UInt32 GetEnrolledPrint = 1300;
        public const UInt32 SendEnrolledPrint = 1301;
        public const UInt32 BeginRemotePrintEnrollment = 1310;
        public const UInt32 EndRemotePrintEnrollment = 1311;
        public const UInt32 BeginRemotePrintVerification = 1320;
        public const UInt32 GetPrintVerificationResult = 1321;
        public const UInt32 EndRemotePrintVerification = 1322;
        public const UInt32 Request1_N_ServerMatch = 1330;
        public const UInt32 Reply_N_ServerMatch = 1331;

        // Cards and Wiegand
        public const UInt32 GetCardType = 1400;
        public const UInt32 SendCardType = 1401;
        public const UInt32 GetCardLayout = 1402;
        public const UInt32 SendCardLayout = 1403;
        public const UInt32 GetWiegand = 1410;
        public const UInt32 BeginReadCardInfo = 1420;
        public const UInt32 GetReadCardInfo = 1421;
        public const UInt32 SendReadCardInfo = 1422;
        public const UInt32 EndReadCardInfo = 1423;
        public const UInt32 BeginReadCardData = 1430;
        public const UInt32 GetReadCardData = 1431;
        public const UInt32 SendReadCardData = 1432;
        public const UInt32 EndReadCardData = 1433;
        public const UInt32 BeginWriteCardData = 1440;
        public const UInt32 GetWriteCardData = 1441;
        public const UInt32 SendWriteCardData = 1442;
        public const UInt32 EndWriteCardData = 1443;
        public const UInt32 BeginRecycleCard = 1450;
        public const UInt32 GetRecycleCard = 1451;
        public const UInt32 SendRecycleCard = 1452;
        public const UInt32 EndRecycleCard = 1453;

        // Logs and packages
        public const UInt32 GetLogs = 1500;
        public const UInt32 ClearLog = 1501;
        public const UInt32 GetPackages = 1510;
        public const UInt32 SendPackageBinary = 1511;

        // Certificate validation
        public const UInt32 BeginCertificateValidation = 1600;
        public const UInt32 GetCertificateValidationResult = 1601;
        public const UInt32 SendCertificateValidationResult = 1602;
        public const UInt32 EndCertificateValidation = 1603;
    }

    /// <summary>
    /// The certificate validation ids as an enum, for callers that switch on MessageId.
    /// </summary>
    public enum ReservedMessageIdEnum : uint
    {
        BeginCertificateValidation = MessageIdTypes.BeginCertificateValidation,
        GetCertificateValidationResult = MessageIdTypes.GetCertificateValidationResult,
        SendCertificateValidationResult = MessageIdTypes.SendCertificateValidationResult,
        EndCertificateValidation = MessageIdTypes.EndCertificateValidation,
    }
}
