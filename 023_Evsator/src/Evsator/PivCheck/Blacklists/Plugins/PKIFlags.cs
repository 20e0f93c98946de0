using System;

namespace Evsator.PivCheck.Blacklists.Plugins
{
    /// <summary>
    /// Chain validation switches. Each value equals the X509VerificationFlags bit of the same name,
    /// since the CAPI engine casts one to the other.
    /// </summary>
    [Flags]
    public enum PKIFlags : uint
    {
        NoFlags = 0x00000000,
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
        IgnoreRootRevocationUnknown = 0x00000800,
        AllFlags = 0x00000FFF
    }
}
