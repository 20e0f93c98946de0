Option Explicit On

Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The globals of the TouchSecure listener, set by CListener through InitGlobalVars and read by
''' ServiceFunctions.
''' </summary>
Public Module MyGlobals

    ''' <summary>
    ''' The event log source that WriteToEventLog uses.
    ''' </summary>
    Public Const APP_NAME As String = "Torvodor TouchSecureListener"

    Public g_eCCServerMode As VelConfig.CConfig.enCCServerMode = VelConfig.CConfig.enCCServerMode.cmNOTSET

    Public g_mInitInfo As Mutex
    Public g_ndConfigRoot As System.Xml.XmlNode = Nothing
    Public g_ndCertCheckConfigRoot As System.Xml.XmlNode = Nothing
    Public g_ndVelocityConfigRoot As System.Xml.XmlNode = Nothing
    Public g_objListenerInit As CInitInfo = Nothing
    Public g_fShutdown As Boolean = False
    Public g_mThreadCount As Mutex
    Public g_lngThreadCount As Long = 0

    Public g_intPort As Integer = -1
    Public g_strIP As String = ""
    Public g_sckServer As TcpListener
    Public g_mFile As Mutex
    Public g_mCertCheckFile As Mutex

    Public g_strEvsatorLicense As String = ""
    Public g_strEvsatorSystemId As String = ""
    Public g_strEvsatorScvpUrl As String = ""
    Public g_arrEvsatorOcspUrls() As String = Nothing
    Public g_intEvsatorTimeout As Integer = 30  ' 30 seconds.

    Public g_eCheckCertApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
    Public g_eCheckCertType As enCheckCertType = enCheckCertType.ctUNDEFINED
    Public Const CERT_VALIDATOR_DLL As String = "CertValidator.dll"
    Public g_strCertValidatorAssemblyPath As String = ""
    Public g_fAlwaysReturnValidCertStatus As Boolean = False
    Public g_eReaderCheckCertMode As enReaderCheckCertMode = enReaderCheckCertMode.CheckVelocity

    Public Enum enReaderCheckCertMode
        CheckVelocity
        CheckCA
    End Enum

    Public Enum enCheckCertApi
        cmUNDEFINED
        cmCorestreet
        cmEvsator
    End Enum

    Public Enum enCheckCertType
        ctUNDEFINED
        ctOcsp
        ctScvp
    End Enum

    Public Sub ClearMutex(ByRef obj As Mutex)
        If Not obj Is Nothing Then
            On Error Resume Next
            obj.Close()
            On Error GoTo 0
            obj = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Call before the service thread starts; g_mInitInfo is kept.
    ''' </summary>
    Public Sub InitGlobalVars(ByVal eMode As VelConfig.CConfig.enCCServerMode,
                              ByVal ndConfigRoot As System.Xml.XmlNode,
                              ByVal ndCertCheckConfigRoot As System.Xml.XmlNode,
                              ByVal ndVelocityConfigRoot As System.Xml.XmlNode)
        g_eCCServerMode = eMode
        g_ndConfigRoot = ndConfigRoot
        g_ndCertCheckConfigRoot = ndCertCheckConfigRoot
        g_ndVelocityConfigRoot = ndVelocityConfigRoot
        g_objListenerInit = Nothing

        g_fShutdown = False
        ClearMutex(g_mThreadCount)
        ClearMutex(g_mFile)
        ClearMutex(g_mCertCheckFile)
        g_lngThreadCount = 0
        g_intPort = -1
        g_strIP = ""
        g_sckServer = Nothing
        g_strEvsatorLicense = ""
        g_strEvsatorSystemId = ""
        g_strEvsatorScvpUrl = ""
        g_arrEvsatorOcspUrls = Nothing
        g_intEvsatorTimeout = 30
        g_eCheckCertApi = enCheckCertApi.cmUNDEFINED
        g_eCheckCertType = enCheckCertType.ctUNDEFINED
        g_strCertValidatorAssemblyPath = ""
        g_fAlwaysReturnValidCertStatus = False
        g_eReaderCheckCertMode = enReaderCheckCertMode.CheckVelocity
    End Sub

    ''' <summary>
    ''' The path keeps the system's separator: Assembly.LoadFile takes no backslashes under Mono.
    ''' </summary>
    Public Function GetCertValidatorFile() As String
        Return Replace(g_strCertValidatorAssemblyPath & CERT_VALIDATOR_DLL, "\", System.IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The version of PIVCheckAPI.NET.dll in the validator's folder.
    ''' </summary>
    Public Function GetEvsatorVersionInfo(ByRef strVersionInfo As String, ByRef strError As String) As Boolean
        strVersionInfo = ""
        strError = ""
        Dim strFile As String = g_strCertValidatorAssemblyPath & "PIVCheckAPI.NET.dll"
        Try
            With FileVersionInfo.GetVersionInfo(strFile)
                strVersionInfo = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart & "." & .FilePrivatePart
            End With
        Catch ex As Exception
            strError = "Error getting version info for file: '" & strFile & "'; " & ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The listener's start result. MakeCopy returns a separate object, so a reader can keep the
    ''' result while the shared one changes.
    ''' </summary>
    Public Class CInitInfo
        Public m_fInitSuccess As Boolean = False
        Public m_fInitError As Boolean = False
        Public m_strError As String = ""
        Public Sub New()
        End Sub
        Public Sub New(ByVal fSuccess As Boolean, Optional ByVal strError As String = "")
            If fSuccess Then
                m_fInitSuccess = True
            Else
                m_fInitError = True
                m_strError = strError
            End If
        End Sub
        Public Function MakeCopy() As CInitInfo
            Dim objCopy As New CInitInfo()
            objCopy.m_fInitSuccess = m_fInitSuccess
            objCopy.m_fInitError = m_fInitError
            objCopy.m_strError = m_strError
            Return objCopy
        End Function
    End Class

End Module
