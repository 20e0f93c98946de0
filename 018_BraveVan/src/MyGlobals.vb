Option Explicit On

Imports System.Net.Sockets

' ***********************************************************************************
' ALL PUBLIC ROUTINES (NON-CLASS FUNCTIONS AND SUBROUTINES) SHOULD GO IN THIS MODULE.
' NOT ONLY ARE THEY GOOD GLOBAL ROUTINES, BUT THIS MODULE'S NAME IS MyGlobals SO IT
' IS EASY TO FIND IF YOUR CODE NEEDS TO ACCESS IT.
' ***********************************************************************************

Imports System.Threading
Imports System.Net

Public Module MyGlobals

  ' Later versions of the VS editor normally use the assembly name as the app name and
  ' also enable you to change the app name.  This created the Log On As Service bug in
  ' the BraveVan installation because the setup is a separate project and normally
  ' 'automagically' adds the BraveVan.exe file, which is a bug.
  '    "BraveVan" has been added back in for legacy support which checks the electronic certificate, if enabled.
  ' 1) In the installer projects, in the file sections, change the name of the
  '    application (and related files) to reflect the [new] application name.
  ' 2) In the code, define a constant for the application name and
  '    reference the constant so that you can easily change the app name in the future.
  ' 3) In the VS editor, right click on the project name, select properties... &
  '    change the app name.  WARNING:  DO NOT CHANGE THE COMPANY NAME as this is
  '    used as the [common] registry directory name.
  Public Const APP_NAME As String = "Torvodor BraveVan"
  ''' <summary>
  ''' Kept separate from APP_NAME, which WriteToEventLog uses as its event log source.
  ''' </summary>
  Public Const CHECKCERT_APP_NAME As String = "BraveVan"


  ' ============================================================================================
  ' The following public variables of this module are EXPECTED to be used in code.
  ' Use of these values should in most cases include checking for a mutex lock when reading and
  ' writing thier values.
  ' ============================================================================================


  ' --------------------------------------------------------------------------------------------
  ' WARNING:
  ' IT IS ASSUMED THAT ThIS FLAG WILL BE SET/UNSET ONCE EARLY ON IN CODE AND AFTERWARDS IN
  ' READ ONLY MODE ONLY.
  ' IN OTHER WORDS, DO NOT CHANGE ITS VALUE IN A SEPARATE THREAD OF EXECUTION.
  Public g_eCCServerMode As VelConfig.CConfig.enCCServerMode = VelConfig.CConfig.enCCServerMode.smDEFAULT
  ' --------------------------------------------------------------------------------------------

  Public g_mInitInfo As Mutex
  Public g_ndConfigRoot As System.Xml.XmlNode = Nothing
  Public g_ndCertCheckConfigRoot As System.Xml.XmlNode = Nothing
  Public g_ndVelocityConfigRoot As System.Xml.XmlNode = Nothing
  Public g_objListenerInit As CInitInfo = Nothing
  Public g_fShutdown As Boolean = False
  Public g_mThreadCount As Mutex
  Public g_lngThreadCount As Long = 0

  ''' <summary>
  ''' -1 and "" mean "not set". InitGlobalVars restores these same values.
  ''' </summary>
  Public g_intPort As Integer = -1
  Public g_strIP As String = ""
  Public g_fListenAllIPs As Boolean = False
  Public g_arrOtherIPs() As IPAddress = Nothing
  Public g_arrOtherListeners() As COtherListenerData = Nothing
  Public g_sckServer As TcpListener
  Public g_mOtherIPs As Mutex
  Public g_mFile As Mutex

  Public g_mCertCheckFile As Mutex
  Public g_intCertCheckPort As Integer = -1
  ''' <summary>
  ''' Shared between threads and guarded by g_mCertStatus. InitGlobalVars replaces the table instead
  ''' of clearing it, so references taken earlier keep the old entries.
  ''' </summary>
  Public g_htCertStatus As New Hashtable
  Public g_mCertStatus As Mutex

  Public g_strEvsatorLicense As String = ""
  Public g_strEvsatorSystemId As String = ""
  Public g_strEvsatorScvpUrl As String = ""
  Public g_arrEvsatorOcspUrls() As String = Nothing
  Public g_intEvsatorTimeout As Integer = 30  ' 30 seconds.

  Public g_eCheckCertApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
  Public g_eCheckCertType As enCheckCertType = enCheckCertType.ctUNDEFINED
  Public Const CERT_VALIDATOR_DLL As String = "CertValidator.dll"
  Public g_strCertValidatorAssemblyPath As String = ""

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


  ''' <summary>
  ''' ByRef so the caller's variable becomes Nothing. Errors from Close are ignored so a reset can
  ''' carry on. A Nothing mutex is left alone.
  ''' </summary>
  Public Sub ClearMutex(ByRef obj As Mutex)
    If Not obj Is Nothing Then
      On Error Resume Next
      obj.Close()
      On Error GoTo 0
      obj = Nothing
    End If
  End Sub



  Public Sub InitGlobalVars(ByVal eMode As VelConfig.CConfig.enCCServerMode, _
                            ByVal ndConfigRoot As System.Xml.XmlNode, _
                            ByVal ndCertCheckConfigRoot As System.Xml.XmlNode,
                            ByVal ndVelocityConfigRoot As System.Xml.XmlNode,
                   Optional ByVal fIgnoreInitInfoMutex As Boolean = True)

    ' Call this before worker threads start. It writes the server mode, which the warning above
    ' treats as read only afterwards, and it closes the shared mutexes.
    g_eCCServerMode = eMode

    g_ndConfigRoot = ndConfigRoot
    g_ndCertCheckConfigRoot = ndCertCheckConfigRoot
    g_ndVelocityConfigRoot = ndVelocityConfigRoot
    g_objListenerInit = Nothing

    ' fIgnoreInitInfoMutex defaults to True, so g_mInitInfo survives a normal reset. Pass False to
    ' close it as well.
    If Not fIgnoreInitInfoMutex Then
      ClearMutex(g_mInitInfo)
    End If

    g_fShutdown = False
    ' Mutexes are closed and set to Nothing, not recreated. Each one must be created again before
    ' it is used.
    ClearMutex(g_mThreadCount)
    ClearMutex(g_mFile)
    g_lngThreadCount = 0
    g_intPort = -1
    g_strIP = ""
    g_sckServer = Nothing
    g_fListenAllIPs = False
    g_arrOtherIPs = Nothing
    g_arrOtherListeners = Nothing
    ClearMutex(g_mOtherIPs)
    ClearMutex(g_mCertCheckFile)
    g_intCertCheckPort = -1
    g_htCertStatus = New Hashtable
    ClearMutex(g_mCertStatus)
    g_strEvsatorLicense = ""
    g_strEvsatorSystemId = ""
    g_strEvsatorScvpUrl = ""
    g_arrEvsatorOcspUrls = Nothing
    g_intEvsatorTimeout = 30
    g_eCheckCertApi = enCheckCertApi.cmUNDEFINED
    g_eCheckCertType = enCheckCertType.ctUNDEFINED
    g_strCertValidatorAssemblyPath = ""
  End Sub


  Public Function GetCertValidatorFile() As String
    ' The path is joined directly to the file name, so it must end in a backslash. An empty path
    ' gives the bare "CertValidator.dll".
    Return g_strCertValidatorAssemblyPath & CERT_VALIDATOR_DLL
  End Function


  Public Function GetEvsatorVersionInfo(ByRef strVersionInfo As String,
                                          ByRef strError As String) As Boolean
    strVersionInfo = ""
    strError = ""
    ' The version is read from PIVCheckAPI.NET.dll in the validator's directory, not from
    ' CertValidator.dll.
    If Not GetAssemblyVersion(g_strCertValidatorAssemblyPath & "PIVCheckAPI.NET.dll",
                              strVersionInfo, strError) Then
      strVersionInfo = ""
      strError = "Error getting version info: " & strError
      Return False
    End If
    Return True
  End Function


  Private Function GetAssemblyVersion(ByVal strFile As String,
                                      ByRef strVersion As String,
                                      ByRef strError As String) As Boolean
    strError = ""
    strVersion = ""
    Dim objFileVersion As FileVersionInfo = Nothing
    On Error Resume Next
    objFileVersion = FileVersionInfo.GetVersionInfo(strFile)
    If Err.Number <> 0 Then
      Dim strErrorInfo As String = Err.Description
      ' When the error text is just the file path, it is replaced by "File not found" if Dir
      ' cannot see the file. Otherwise the detail is left empty.
      If LCase(Trim(strFile)) = LCase(Trim(strErrorInfo)) Then
        strErrorInfo = ""
        If Dir(strFile) = "" Then strErrorInfo = "File not found"
      End If
      strError = "Error getting version info for file: '" & strFile & "'; Error #" & Err.Number & ", " & _
                       strErrorInfo
      Return False
    End If
    On Error GoTo 0
    With objFileVersion
      ' These are the file version parts, joined with dots, for example "4.6.1586.0".
      strVersion = .FileMajorPart & "." & .FileMinorPart & "." & .FileBuildPart & "." & _
                   .FilePrivatePart
    End With
    objFileVersion = Nothing
    Return True
  End Function


  ''' <summary>
  ''' Holds one extra IP address: its socket listener, its certificate listener, whether it is
  ''' listening, and the last listen error.
  ''' </summary>
  Public Class COtherListenerData
    Public m_ip As System.Net.IPAddress
    Public m_sckListener As System.Net.Sockets.TcpListener
    Public m_objCertListener As TorriBex.Messaging.RalleTix2.RalleTix2TcpSingleServer
    Public m_fListening As Boolean
    Public m_strListenError As String
    Public Sub New(ByVal ip As System.Net.IPAddress,
                   ByVal sckListener As System.Net.Sockets.TcpListener,
                   ByVal objCertListener As TorriBex.Messaging.RalleTix2.RalleTix2TcpSingleServer,
                   ByVal fListening As Boolean,
                   ByVal strListenError As String)
      m_ip = ip
      m_sckListener = sckListener
      m_objCertListener = objCertListener
      m_fListening = fListening
      m_strListenError = strListenError
    End Sub
  End Class


  ''' <summary>
  ''' One certificate check request. The status, message, name and error fields are filled in once
  ''' m_fChecked is set.
  ''' </summary>
  Friend Class CCheckAuthCert
    Public m_bCert() As Byte = Nothing
    Public m_eApi As enCheckCertApi = enCheckCertApi.cmUNDEFINED
    Public m_eType As enCheckCertType = enCheckCertType.ctUNDEFINED
    Public m_eCertStatus As CCertFunctions.enCertMessageType = CCertFunctions.enCertMessageType.mtUNDEFINED
    Public m_strCertMsg As String = ""
    Public m_strCertName As String = ""
    Public m_fChecked As Boolean = False
    Public m_strCheckError As String = ""
    Public Sub New(ByVal bCert() As Byte,
                   ByVal eApi As enCheckCertApi,
                   ByVal eType As enCheckCertType)
      m_bCert = bCert
      m_eApi = eApi
      m_eType = eType
    End Sub
  End Class


  ''' <summary>
  ''' Success and error are separate flags. New() leaves both False, which means initialization has
  ''' not finished. MakeCopy returns a separate object, so a reader can keep the result while the
  ''' shared one changes.
  ''' </summary>
  Public Class CInitInfo
    Public m_fInitSuccess As Boolean = False
    Public m_fInitError As Boolean = False
    Public m_strError As String = ""
    Public Sub New()
    End Sub
    Public Sub New(ByVal fSuccess As Boolean,
          Optional ByVal strError As String = "")
      If fSuccess Then
        m_fInitSuccess = True
      Else
        m_fInitError = True
        m_strError = strError
      End If
    End Sub
    Public Function MakeCopy() As CInitInfo
      Dim objCopy As New CInitInfo()
      With objCopy
        .m_fInitSuccess = m_fInitSuccess
        .m_fInitError = m_fInitError
        .m_strError = m_strError
      End With
      Return objCopy
    End Function
  End Class

End Module
