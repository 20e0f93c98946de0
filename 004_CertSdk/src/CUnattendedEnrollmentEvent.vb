' Builds typed events for unattended enrollment and for service start and stop, and sends one to
' the Velocity server through VelocityAdapter. Each nested class passes its own event ID constant
' and the caller's application name to the base constructor, which sets EventID and Address. The
' class then fills the inherited P slots in a fixed order that the reader of the event depends on.
' LogEvent validates its inputs, then creates, configures and connects a VelocityServer, sends the
' event and always calls DoDisconnect after connecting successfully. It returns False with a
' message in strError on any failed step.
Option Explicit On
Imports VelocityAdapter

''' <summary>
''' Events from unattended enrollment and from the service itself. In NORNETRO events P1 holds the
''' device IP; DALRIVEX registration failures are the exception, with the scan result in P1 and the
''' IP in P2.
''' </summary>
Public Class CUnattendedEnrollmentEvent
    Inherits CVelocityEvent
    '**************************************************************
    '*
    '*  Events for Unattended Enrollment
    '*
    '**************************************************************
    Public Sub New(ByVal intEventId As Integer, ByVal strAppName As String)
        ' Address follows the same rule as in CUIEnrollmentEvent. An empty or Nothing name gives
        ' \\machine; a name gives \\machine\name.
        EventID = intEventId
        'create address if required
        If strAppName = "" Then
            'construct generic remote address
            Address = "\\" & Environment.MachineName
        Else
            'construct specific remote address from calling application
            Address = "\\" & Environment.MachineName & "\" & strAppName
        End If
    End Sub

    Public Const REGISTRATION_FAILED_EVENT As Integer = 52500
    Public Class CRegistrationFailedEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal lngNornetroTransactionNumber As Long, ByVal strNornetroIP As String, ByVal strError As String)
            MyBase.New(REGISTRATION_FAILED_EVENT, strAppName)
            ' This event puts the transaction number in P1, the NORNETRO IP in P2 and the error in
            ' P3. The Long is converted to decimal text on assignment.
            P1 = lngNornetroTransactionNumber    'p1-p3
            P2 = strNornetroIP
            P3 = strError
        End Sub
    End Class

    Public Const UPDATE_NORNETRO_CERTS_FAILED_EVENT As Integer = 52534
    Public Class CUpdateNornetroCertsFailedEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strNornetroIP As String, ByVal strError As String)
            MyBase.New(UPDATE_NORNETRO_CERTS_FAILED_EVENT, strAppName)
            ' Only P1 and P2 are used, so P3 reads back as an empty string.
            P1 = strNornetroIP    'p1-p3
            P2 = strError
        End Sub
    End Class

    Public Const UPDATE_DALRIVEX_CERTS_FAILED_EVENT As Integer = 52536
    Public Class CUpdateDalriVexCertsFailedEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strDalrivexIP As String, ByVal strError As String)
            MyBase.New(UPDATE_DALRIVEX_CERTS_FAILED_EVENT, strAppName)
            P1 = strDalrivexIP    'p1-p3
            P2 = strError
        End Sub
    End Class

    Public Const DALRIVEX_REGISTRATION_FAILED_EVENT As Integer = 52521
    Public Class CDalrivexRegistrationFailedEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' The Boolean is stored as readable text rather than True/False. With fAccessGranted =
        ''' False, P1 holds "ACCESS DENIED", P2 the IP and P3 the error.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal fAccessGranted As Boolean, ByVal strDalrivexIP As String, ByVal strError As String)
            MyBase.New(DALRIVEX_REGISTRATION_FAILED_EVENT, strAppName)
            Dim strScanResult As String
            If fAccessGranted Then
                strScanResult = "ACCESS GRANTED"
            Else
                strScanResult = "ACCESS DENIED"
            End If
            P1 = strScanResult
            P2 = strDalrivexIP    'p1-p3
            P3 = strError
        End Sub
    End Class

    Public Const REGISTRATION_SUCCEEDED_EVENT As Integer = 52501
    Public Class CRegistrationSucceededEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' All four slots are filled: IP, PIV name, host user ID as text and credential ID as text.
        ''' For example, IDs 77 and 9 are stored as "77" and "9".
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strNornetroIP As String, ByVal strPivName As String, ByVal lngHostUserId As Long, ByVal lngCredentialId As Long)
            MyBase.New(REGISTRATION_SUCCEEDED_EVENT, strAppName)
            P1 = strNornetroIP
            P2 = strPivName
            P3 = lngHostUserId
            P4 = lngCredentialId
        End Sub
    End Class

    Public Const UPDATE_NORNETRO_CERTS_SUCCEEDED_EVENT As Integer = 52535
    Public Class CUpdateNornetroCertsSucceededEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' The host user ID lands in P2 here, not in P3 as in the registration events, so readers
        ''' must key on the event ID.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strNornetroIP As String, ByVal lngHostUserId As Long)
            MyBase.New(UPDATE_NORNETRO_CERTS_SUCCEEDED_EVENT, strAppName)
            P1 = strNornetroIP
            P2 = lngHostUserId
        End Sub
    End Class

    Public Const UPDATE_DALRIVEX_CERTS_SUCCEEDED_EVENT As Integer = 52537
    Public Class CUpdateDalrivexCertsSucceededEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strDalrivexIP As String, ByVal lngHostUserId As Long)
            MyBase.New(UPDATE_DALRIVEX_CERTS_SUCCEEDED_EVENT, strAppName)
            P1 = strDalrivexIP
            P2 = lngHostUserId
        End Sub
    End Class

    Public Const DALRIVEX_REGISTRATION_SUCCEEDED_EVENT As Integer = 52522
    Public Class CDalrivexRegistrationSucceededEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' Same slot layout as CRegistrationSucceededEvent, with the DALRIVEX IP in P1 in place of
        ''' the NORNETRO IP.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strDalrivexIP As String, ByVal strPivName As String, ByVal lngHostUserId As Long, ByVal lngCredentialId As Long)
            MyBase.New(DALRIVEX_REGISTRATION_SUCCEEDED_EVENT, strAppName)
            P1 = strDalrivexIP
            P2 = strPivName
            P3 = lngHostUserId
            P4 = lngCredentialId
        End Sub
    End Class

    Public Const PROCESSED_ALREADY_REGISTERED_USER_EVENT As Integer = 52502
    Public Class CProcessedAlreadyRegisteredUserEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' Same layout as the registration-succeeded event but without a credential ID, so P4 stays
        ''' empty.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strNornetroIP As String, ByVal strPivName As String, ByVal lngHostUserId As Long)
            MyBase.New(PROCESSED_ALREADY_REGISTERED_USER_EVENT, strAppName)
            P1 = strNornetroIP
            P2 = strPivName
            P3 = lngHostUserId
        End Sub
    End Class

    Public Const PROCESSED_DALRIVEX_ALREADY_REGISTERED_USER_EVENT As Integer = 52523
    Public Class CProcessedDalrivexAlreadyRegisteredUserEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strDalrivexIP As String, ByVal strPivName As String, ByVal lngHostUserId As Long)
            MyBase.New(PROCESSED_DALRIVEX_ALREADY_REGISTERED_USER_EVENT, strAppName)
            P1 = strDalrivexIP
            P2 = strPivName
            P3 = lngHostUserId
        End Sub
    End Class

    Public Const SERVICE_STARTING_EVENT As Integer = 52503
    Public Class CServiceStartingEvent
        Inherits CUnattendedEnrollmentEvent

        ''' <summary>
        ''' No P slots are set, so every P1 to P10 getter returns "". Only EventID, Address and
        ''' TimeStamp carry information.
        ''' </summary>
        Public Sub New(ByVal strAppName As String)
            MyBase.New(SERVICE_STARTING_EVENT, strAppName)
        End Sub
    End Class

    Public Const SERVICE_SHUTTING_DOWN_EVENT As Integer = 52504
    Public Class CServiceShuttingDownEvent
        Inherits CUnattendedEnrollmentEvent

        Public Sub New(ByVal strAppName As String)
            MyBase.New(SERVICE_SHUTTING_DOWN_EVENT, strAppName)
        End Sub
    End Class

    '----------------------------------------------
    Public Shared Function LogEvent(ByVal objEvent As CUnattendedEnrollmentEvent,
                                    ByVal strSqlServer As String,
                                    ByVal strDatabase As String,
                                    ByVal strAppRolePassword As String,
                                    ByRef strError As String) As Boolean
        ' Cleared first, so a True result always comes with an empty strError. The setIds handler
        ' below also leaves it empty.
        strError = ""

        ' Checks run in a fixed order and stop at the first failure. An empty server, database or
        ' password is rejected before any VelocityServer is created.
        If objEvent Is Nothing Then
            strError = "CUnattendedEnrollmentEvent data is required"
            Return False
        End If

        If strSqlServer = "" Then
            strError = "sql server data is required"
            Return False
        End If

        If strDatabase = "" Then
            strError = "database name is required"
            Return False
        End If

        If strAppRolePassword = "" Then
            strError = "app role password is required"
            Return False
        End If

        ' Kept in one variable across all the Try blocks so that the send step and DoDisconnect
        ' act on the same connected instance.
        Dim objVel As VelocityAdapter.VelocityServer = Nothing
        Try
            objVel = New VelocityAdapter.VelocityServer(True)
        Catch ex As Exception
            strError = "Exception creating instance of VelocityServer: " & ex.Message
            Return False
        End Try

        Try
            ' Setting the assembly version is required: a failure here aborts the call, and
            ' nothing has connected yet.
            objVel.AssemblyVersion = "z1z2t3o4p5"
        Catch ex As Exception
            strError = "Exception setting assembly version: " & ex.Message
            Return False
        End Try

        Try
            ' A failure here is ignored: strError is reset to empty and logging continues.
            objVel.setIds(1, 1)
        Catch ex As Exception
            strError = ""
        End Try

        Try
            ' Set before ConnectNoCheck so the instance is fully configured when it connects.
            objVel.isInternalSDK = True 'this enables a feature of the SDK around owner_data parsing
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' A failed connect returns False without calling DoDisconnect.
            objVel.ConnectNoCheck(strSqlServer, strDatabase, strAppRolePassword)
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' If the send throws, the connection is closed before False is returned, so both
            ' outcomes after a successful connect end with a disconnect.
            objVel.SendIntegratedEvent(objEvent)
        Catch ex As Exception
            strError = "SendIntegratedEvent exception: " & ex.Message
            DoDisconnect(objVel)
            Return False
        End Try

        DoDisconnect(objVel)
        objVel = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Shared so LogEvent can call it on both the failure and success paths. A Nothing argument is
    ''' ignored.
    ''' </summary>
    Public Shared Sub DoDisconnect(ByVal objVel As VelocityAdapter.VelocityServer)
        If Not objVel Is Nothing Then
            ' Any error from Disconnect is swallowed so that cleanup cannot change LogEvent's
            ' result; GoTo 0 then turns the handler off.
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If
    End Sub

End Class
