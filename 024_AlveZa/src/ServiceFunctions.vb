' Runs the service lifecycle. RunService resets per-run state and calls DoInit, which creates the
' shared mutexes and merges the global config roots into one XmlDocument. It then starts the
' server, waits until the global worker thread count reaches zero, logs a shutdown event and
' releases the mutexes in DoTerminate. DoServerShutdown only sets the global shutdown flag. The
' state this code shares beyond the class is the globals g_mThreadCount, g_mFile,
' g_lngThreadCount, g_fShutdown and the g_nd*ConfigRoot nodes.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Threading
Imports System.Drawing.Printing
Imports System.ServiceModel
Imports CertSdk.CCert
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports VelocityCertCheck
Imports AlveZa.CConfig
Imports Pam.General
Imports Pam.CertNStuff
Imports CertSdk
Imports PamSdk
Imports VelocityCertCheck.CCertCheck

Partial Friend Class ServiceFunctions

#Region "ServiceFunctions Events"
    Public Event NornetroUserRegistered As NornetroUserRegisteredEventHandler
    Public Event NornetroUserAlreadyRegistered As NornetroUserAlreadyRegisteredEventHandler
    Public Event NornetroUserRegistrationFailed As NornetroUserRegistrationFailedEventHandler
    Public Event NornetroUserAlreadyRegisteredCertsUpdated As NornetroUserAlreadyRegisteredCertsUpdatedEventHandler
    Public Event NornetroUserAlreadyRegisteredCertUpdateFailed As NornetroUserAlreadyRegisteredCertUpdateFailedEventHandler

    Public Event DalrivexUserRegistered As DalrivexUserRegisteredEventHandler
    Public Event DalrivexUserAlreadyRegistered As DalrivexUserAlreadyRegisteredEventHandler
    Public Event DalrivexUserRegistrationFailed As DalrivexUserRegistrationFailedEventHandler
    Public Event DalrivexUserAlreadyRegisteredCertsUpdated As DalrivexUserAlreadyRegisteredCertsUpdatedEventHandler
    Public Event DalrivexUserAlreadyRegisteredCertUpdateFailed As DalrivexUserAlreadyRegisteredCertUpdateFailedEventHandler
#End Region

    ''' <summary>
    ''' Holds the merged configuration that DoInit builds and LoadRequiredConfig reads; it is
    ''' rebuilt from scratch on every DoInit.
    ''' </summary>
    Private m_docConfig As XmlDocument
    Private m_htFascnUdfs As New Hashtable
    Private m_objUuidUdf As CConfig.CUuidUDF = Nothing
    ''' <summary>
    ''' A class-level Dim is Private, like the fields around it.
    ''' </summary>
    Dim m_arrMessageNumbers() As Long = Nothing

    Private m_strConn As String = ""
    Private m_strDb As String = ""
    Private m_strSqlServer As String = ""
    Private m_strAppRole As String = ""
    Private m_strAppRolePassword As String = ""
    ''' <summary>
    ''' Both template ids start at -1 and RunService sets them back to -1 on every run.
    ''' </summary>
    Private m_intCredentialTemplateId As Integer = -1
    Private m_intPivICredentialTemplateId As Integer = -1

    Private m_fCheckPivIAgencyCodeOnly As Boolean = False
    Private m_careAboutAgencyCode As Boolean = True
    Private m_careAboutCredentialCode As Boolean = True
    Private m_careAboutCredentialNumber As Boolean = True
    Private m_careAboutCredentialSeries As Boolean = True
    Private m_careAboutCategory As Boolean = True
    Private m_careAboutOrgID As Boolean = True
    Private m_careAboutPersonID As Boolean = True
    Private m_careAboutPersonOrgAssoc As Boolean = True
    Private m_careAboutSystemCode As Boolean = True
    Private m_personalIDUnique As Boolean = False
    Private m_filterByAgencyCode As Boolean = False
    Private m_printedInfoExpiryUDF As Integer = 1
    Private m_expiryUDF As Integer = 1
    Private m_subjectAlternativeUDF As Integer = 1
    Private m_agencycodeFilter As String = ""

    Private m_AffiliateUDF As Integer = 1

    Private Const EOM_CHAR As Char = ChrW(1)
    Public affiliateUDF As Integer

    Public Sub RunService()

        ' Unhandled exceptions in the AppDomain are only written to the event log, not to the file
        ' log.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CatchUnhandledDomainException

        ' Per-run state is cleared so a second RunService call starts clean, but the care-about
        ' flags and the UDF fields below are not reset and keep their values across runs.
        m_docConfig = Nothing
        m_htFascnUdfs = New Hashtable
        m_objUuidUdf = Nothing
        m_arrMessageNumbers = Nothing
        m_strConn = ""
        m_strDb = ""
        m_strSqlServer = ""
        m_strAppRole = ""
        m_strAppRolePassword = ""
        m_intCredentialTemplateId = -1
        m_intPivICredentialTemplateId = -1

        m_fCheckPivIAgencyCodeOnly = False

        Dim strError As String = ""

        ' On failure the error goes to both the event log and the file log, and DoTerminate closes
        ' the mutexes that DoInit creates first. SetInitInfo then reports the failure before the
        ' method returns without starting the server.
        If Not DoInit(strError) Then
            MyFunctions.WriteToEventLog("DoInit failed with error: " & strError & "", EventLogEntryType.Error)
            Call MyGlobals.WriteToLog("DoInit failed with error: " & strError & "", True)
            DoTerminate()
            Dim i As New MyGlobals.CInitInfo(False, "DoInit failed with error: " & strError & "")
            SetInitInfo(i)
            Exit Sub
        End If

        ' StartServer comes first, then WaitForThreads blocks. If the thread count is already zero
        ' when StartServer returns, the wait ends at once and shutdown follows immediately.
        StartServer()

        Call WaitForThreads()

        Dim db As EnrollmentDatabase = GetDbObject()
        Dim strEventError As String = ""
        ' A failure to log the shutdown event is only recorded; DoTerminate still runs afterwards.
        If Not LogEnrollmentEventToVelocity(db, New CertSdk.CUnattendedEnrollmentEvent.CServiceShuttingDownEvent("UnattenedEnrollment"), strEventError) Then
            strEventError = "LogEnrollmentEventToVelocity failed on shutdown: " & strEventError
            MyFunctions.WriteToEventLog(strEventError, EventLogEntryType.Error)
            Call MyGlobals.WriteToLog(strEventError & vbCrLf, True)
        End If

        DoTerminate()

    End Sub

    Private Sub CatchUnhandledDomainException(ByVal Sender As Object, ByVal e As UnhandledExceptionEventArgs)

        Call MyFunctions.WriteToEventLog("Unhandled Domain Exception:" & vbCrLf &
                   e.ExceptionObject.ToString(), EventLogEntryType.Error)
    End Sub

    Public Sub DoServerShutdown()
        ' Only sets the flag; it neither waits for threads nor closes anything.
        g_fShutdown = True
    End Sub

    Private Sub DoTerminate()

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' This code is run when the server exits
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        On Error Resume Next

        ' Because of On Error Resume Next, each statement runs even if an earlier one throws. For
        ' example, g_mFile is still closed when g_mThreadCount is already Nothing.
        g_mThreadCount.Close()
        g_mThreadCount = Nothing
        g_mFile.Close()
        g_mFile = Nothing

    End Sub

    Public Sub WaitForThreads()
        ' Polls every 100 ms with no timeout, so RunService blocks for as long as the count stays
        ' above zero. The count is read here without taking g_mThreadCount.
        While g_lngThreadCount > 0
            System.Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' ByRef replaces the caller's variable with a new Mutex that is not initially owned, so no
    ''' thread holds it until it calls WaitOne.
    ''' </summary>
    Public Shared Sub CreateMutex(ByRef mNew As System.Threading.Mutex)
        mNew = New System.Threading.Mutex(False)
    End Sub

    Private Function DoInit(ByRef strError As String) As Boolean
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' This code is run when the server initializes
        '''''''''''''''''''''''''''''''''''''''''''
        Dim ndConfig As XmlNode
        Dim ndConfig2 As XmlNode
        Dim ndUuidConfig As XmlNode
        Dim ndVelocityConfig As XmlNode
        Dim ndCertCheckConfig As XmlNode
        Dim ndPamConfig As XmlNode

        Dim enumnd As IEnumerator
        Dim enumnd2 As IEnumerator
        Dim enumnd3 As IEnumerator
        Dim enumnd4 As IEnumerator
        Dim enumnd5 As IEnumerator

        strError = ""

        '   Setup mutexes to be used by the server
        '
        Call CreateMutex(g_mThreadCount)
        ' Both mutexes must exist before anything else runs, because DoTerminate closes them even
        ' when initialization fails later in this method.
        CreateMutex(g_mFile)
        '
        '   Show that we have been started

        WriteToLog(vbCrLf & New String("*", 150) & vbCrLf, True)
        WriteToLog("Torvodor AlveZa Process is starting at: " & Now().ToString(), True)

        m_docConfig = New XmlDocument

        Dim ndNewConfig As XmlElement
        ' Every section is placed under one "config" root. ImportNode with deep=True copies each
        ' child of a global root into this document, so the original nodes are left unchanged.
        ndNewConfig = m_docConfig.CreateElement("config")
        m_docConfig.AppendChild(ndNewConfig)

        ' Sections are appended in a fixed order: app, Fascn, uuid, Velocity, CertCheck, then Pam.
        ' The first five are required, and a missing one returns False. Any sections appended
        ' before that point stay in m_docConfig.
        If (g_ndConfigRoot Is Nothing) Then
            strError = "app config root data not set"
            Return False
        Else
            enumnd = g_ndConfigRoot.ChildNodes.GetEnumerator
            While enumnd.MoveNext
                ndConfig = CType(enumnd.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndConfig, True))
            End While
        End If

        If (g_ndFascnConfigRoot Is Nothing) Then
            strError = "Fascn config root data not set"
            Return False
        Else
            enumnd2 = g_ndFascnConfigRoot.ChildNodes.GetEnumerator
            While enumnd2.MoveNext
                ndConfig2 = CType(enumnd2.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndConfig2, True))
            End While
        End If

        If (g_ndUuidConfigRoot Is Nothing) Then
            strError = "uuid config root data not set"
            Return False
        Else
            enumnd3 = g_ndUuidConfigRoot.ChildNodes.GetEnumerator
            While enumnd3.MoveNext
                ndUuidConfig = CType(enumnd3.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndUuidConfig, True))
            End While
        End If

        If (g_ndVelocityConfigRoot Is Nothing) Then
            strError = "Velocity config root data not set"
            Return False
        Else
            enumnd4 = g_ndVelocityConfigRoot.ChildNodes.GetEnumerator
            While enumnd4.MoveNext
                ndVelocityConfig = CType(enumnd4.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndVelocityConfig, True))
            End While
        End If

        If (g_ndCertCheckConfigRoot Is Nothing) Then
            strError = "CertCheck config root data not set"
            Return False
        Else
            enumnd5 = g_ndCertCheckConfigRoot.ChildNodes.GetEnumerator
            While enumnd5.MoveNext
                ndCertCheckConfig = CType(enumnd5.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndCertCheckConfig, True))
            End While
        End If
        ' The Pam section is optional, so a missing root is skipped without an error. The enumnd4
        ' variable is reused here because the Velocity loop has already finished with it.
        If Not g_ndPamConfigRoot Is Nothing Then
            enumnd4 = g_ndPamConfigRoot.ChildNodes.GetEnumerator
            While enumnd4.MoveNext
                ndPamConfig = CType(enumnd4.Current, XmlNode)
                ndNewConfig.AppendChild(m_docConfig.ImportNode(ndPamConfig, True))
            End While
        End If
        ' Called only after all sections are merged, since it reads them all from m_docConfig. Its
        ' message is prefixed, so an inner error "x" comes back to RunService as
        ' "LoadRequiredConfig failed: x".
        If Not LoadRequiredConfig(m_docConfig, strError) Then
            strError = "LoadRequiredConfig failed: " & strError
            Return False
        End If

        Return True

    End Function
End Class
