' Builds typed UI enrollment events and sends one to the Velocity server through VelocityAdapter.
' Each nested class fixes its event ID through the base constructor, which also fills Address, and
' then places its arguments in the P slots inherited from CVelocityEvent. LogEvent checks its
' inputs, creates and configures a VelocityServer, connects, sends the event and disconnects
' through DoDisconnect. Any failure comes back as False with text in strError.
Option Explicit On
Imports VelocityAdapter
Public Class CUIEnrollmentEvent
    Inherits CVelocityEvent
    '**************************************************************
    '*
    '*  Events for UI Enrollment
    '*
    '**************************************************************
    Public Sub New(ByVal intEventId As Integer, ByVal strAppName As String)
        ' An empty or Nothing application name gives the bare machine path, because Nothing
        ' compares equal to "" in Visual Basic. Otherwise the name is appended: machine WS01 and
        ' app Enroll give \\WS01\Enroll.
        EventID = intEventId
        'create address if required
        If strAppName = "" Then
            'construct generic unknown remote address
            Address = "\\" & Environment.MachineName
        Else
            'construct specific remote address from calling application
            Address = "\\" & Environment.MachineName & "\" & strAppName
        End If
    End Sub

    Public Const REGISTRATION_FAILED_EVENT As Integer = 52505
    Public Class CRegistrationFailedEvent
        Inherits CUIEnrollmentEvent

        ''' <summary>
        ''' Only P1 and P2 are filled, so P3 and the higher slots read back as empty strings.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal strError As String)
            MyBase.New(REGISTRATION_FAILED_EVENT, strAppName)
            P1 = strClientId 'p1-p3
            P2 = strError
        End Sub
    End Class

    Public Const UPDATE_CERTS_FAILED_EVENT As Integer = 52532
    Public Class CUpdateCertsFailedEvent
        Inherits CUIEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal strError As String)
            MyBase.New(UPDATE_CERTS_FAILED_EVENT, strAppName)
            P1 = strClientId 'p1-p3
            P2 = strError
        End Sub
    End Class

    Public Const REGISTRATION_SUCCEEDED_EVENT As Integer = 52506
    Public Class CRegistrationSucceededEvent
        Inherits CUIEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal lngHostUserId As Long, ByVal lngCredentialId As Long)
            MyBase.New(REGISTRATION_SUCCEEDED_EVENT, strAppName)
            P1 = strClientId 'p1-p4
            ' The Long IDs become their decimal text when assigned to the String slots, so 1234
            ' becomes "1234". A zero ID is stored as "0" and is not erased.
            P2 = lngHostUserId
            P3 = lngCredentialId
        End Sub
    End Class

    Public Const UPDATE_CERTS_SUCCEEDED_EVENT As Integer = 52533
    Public Class CUpdateCertsSucceededEvent
        Inherits CUIEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal lngHostUserId As Long)
            MyBase.New(UPDATE_CERTS_SUCCEEDED_EVENT, strAppName)
            P1 = strClientId 'p1-p4
            P2 = lngHostUserId
        End Sub
    End Class

    Public Const PROCESSED_ALREADY_REGISTERED_USER_EVENT As Integer = 52507
    Public Class CProcessedAlreadyRegisteredUserEvent
        Inherits CUIEnrollmentEvent

        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal lngHostUserId As Long)
            MyBase.New(PROCESSED_ALREADY_REGISTERED_USER_EVENT, strAppName)
            P1 = strClientId 'p1-p3
            P2 = lngHostUserId
        End Sub
    End Class


    '----------------------------------------------
    Public Shared Function LogEvent(ByVal objEvent As CUIEnrollmentEvent,
                                    ByVal strSqlServer As String,
                                    ByVal strDatabase As String,
                                    ByVal strAppRolePassword As String,
                                    ByRef strError As String) As Boolean
        ' Cleared first so that a True result always returns with an empty strError.
        strError = ""

        ' The four checks run in this order and stop at the first gap, so each call reports only
        ' one problem. No connection exists yet, so these returns need no disconnect.
        If objEvent Is Nothing Then
            strError = "CUIEnrollmentEvent data is required"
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

        ' Declared outside the Try blocks so that every later step and DoDisconnect work on the
        ' same instance.
        Dim objVel As VelocityAdapter.VelocityServer = Nothing
        Try
            objVel = New VelocityAdapter.VelocityServer(True)
        Catch ex As Exception
            strError = "Exception creating instance of VelocityServer: " & ex.Message
            Return False
        End Try

        Try
            objVel.AssemblyVersion = "z1z2t3o4p5"
        Catch ex As Exception
            strError = "Exception setting assembly version: " & ex.Message
            Return False
        End Try

        Try
            ' A failure here does not stop logging: the exception is dropped and strError stays
            ' empty.
            objVel.setIds(1, 1)
        Catch ex As Exception
            strError = ""
        End Try

        Try
            objVel.isInternalSDK = True 'this enables a feature of the SDK around owner_data parsing
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' If this throws, the method returns without calling DoDisconnect.
            objVel.ConnectNoCheck(strSqlServer, strDatabase, strAppRolePassword)
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' A send failure disconnects before returning False, so the connection opened above is
            ' closed on this path too.
            objVel.SendIntegratedEvent(objEvent)
        Catch ex As Exception
            strError = "SendIntegratedEvent exception: " & ex.Message
            DoDisconnect(objVel)
            Return False
        End Try

        ' Reached only after a successful send; the connection is closed before True is reported.
        DoDisconnect(objVel)
        objVel = Nothing

        Return True
    End Function

    Public Shared Sub DoDisconnect(ByVal objVel As VelocityAdapter.VelocityServer)
        If Not objVel Is Nothing Then
            ' Suppresses any error raised by Disconnect, so cleanup never throws to LogEvent; GoTo
            ' 0 then turns the handler off again.
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If
    End Sub

End Class
