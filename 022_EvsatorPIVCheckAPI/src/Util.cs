using System;

namespace Evsator.PIVCheckAPI
{
    /// <summary>
    ///   Callback for card events.
    /// </summary>
    /// <param name="readerName"> The name of the reader that was inserted/removed </param>
    public delegate void CardEvent(string readerName);

    /// <summary>
    ///   Types of CPV operations that can be performed.
    /// </summary>
    [Flags]
    public enum CPVFlags : uint
    {
        NoFlags = 0x00,
        /// <summary>
        /// AllFlags is the union of the twelve single bits 0x001 through 0x800.
        /// </summary>
        AllFlags = 0x00000FFF,
        IgnoreNotTimeValid = 0x00000001,
        IgnoreCtlNotTimeValid = 0x00000002,
        IgnoreNotTimeNested = 0x00000004,
        IgnoreInvalidBasicConstraints = 0x00000008,
        AllowUnknownCertificateAuthority = 0x00000010,
        IgnoreWrongUsage = 0x00000020,
        IgnoreInvalidName = 0x00000040,
        IgnoreInvalidPolicy = 0x00000080,
        IgnoreEndRevocationUnknown = 0x00000100,
        IgnoreCtlSignerRevocationUnknown = 0x00000200,
        IgnoreCertificateAuthorityRevocationUnknown = 0x00000400,
        IgnoreRootRevocationUnknown = 0x00000800
    }

    /// <summary>
    ///   Capture devices currently supported
    /// </summary>
    public enum CaptureDevice
    {
        Identix,
        MorphoTrak,
        SecuGen,
        UPEK,
        AuthenTec,
        Lumidigm
    }

    /// <summary>
    /// GSC has no entry in the SmartCard applet switches, so it is rejected there.
    /// </summary>
    public enum Applet
    {
        PIV,
        TWIC,
        CAC,
        GSC
    }

    public enum CredentialStatus
    {
        Active,
        Inactive
    }
}
