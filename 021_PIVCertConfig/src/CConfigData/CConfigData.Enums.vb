' Enumerations used by the configuration data. They cover the certificate-check service and
' protocol, the actions for valid and invalid check results, which user certificate types and
' credentials to include, and a bit-flag set of chain-verification relaxations.
Option Explicit On

Namespace CConfigData

    Public Enum enCertCheckAPI
        Corestreet = 0
        Evsator = 1
    End Enum

    Public Enum enValidCertCheckAction
        DoNothing = 0
        EnableCredential = 1
        ''' <summary>
        ''' Enable is an alias with the same value 1, so both names stand for the same stored
        ''' number.
        ''' </summary>
        Enable = EnableCredential
    End Enum

    Public Enum enInvalidCertCheckAction
        DoNothing = 0
        DisableCredential = 1
        Disable = DisableCredential
    End Enum


    Public Enum enCertCheckType
        OCSP = 0
        SCVP = 1
    End Enum

    Public Enum enUserCertType
        PIV = 0
        CardAuth = 1
        Both = 2
    End Enum

    Public Enum enIncludeCreds
        All = 0
        PIV_Credentials = 1
        PIV = PIV_Credentials
    End Enum


    ''' <summary>
    ''' Each member except NoFlag and AllFlags is a single bit, so members combine with Or. AllFlags
    ''' = &amp;HFFF is the Or of all twelve bits from &amp;H1 through &amp;H800.
    ''' </summary>
    Public Enum X509VerificationFlags
        NoFlag = &H0
        IgnoreNotTimeValid = &H1
        IgnoreCtlNotTimeValid = &H2
        IgnoreNotTimeNested = &H4
        IgnoreInvalidBasicConstraints = &H8
        AllowUnknownCertificateAuthority = &H10
        IgnoreWrongUsage = &H20
        IgnoreInvalidName = &H40
        IgnoreInvalidPolicy = &H80
        IgnoreEndRevocationUnknown = &H100
        IgnoreCtlSignerRevocationUnknown = &H200
        IgnoreCertificateAuthorityRevocationUnknown = &H400
        IgnoreRootRevocationUnknown = &H800
        AllFlags = &HFFF
    End Enum


End Namespace
