' Defines events for failures while processing messages and for certificate status results, tied
' to a client ID and a strFascn value, and logs them through a VelocityServer connection. Each
' nested class inherits the outer class, fixes its event ID and fills P1 to P3 with its payload.
' The shared LogEvent checks its inputs in order, opens a connection, sends the event and
' disconnects. It reports failure through its Boolean result and ByRef message.
Imports VelocityAdapter

Public Class CTouchSecureEvent
    Inherits CVelocityEvent

    ''' <summary>
    ''' Event IDs, one per nested class; the constructors below store them in EventID through the
    ''' base constructor.
    ''' </summary>
    Public Const ERROR_PROCESSING_MSG As Integer = 52524
    Public Const VALID_VELOCITY_CERT_STATUS As Integer = 52525
    Public Const INVALID_VELOCITY_CERT_STATUS As Integer = 52526
    Public Const UNKNOWN_VELOCITY_CERT_STATUS As Integer = 52527
    Public Const UNKNOWN_TOUCHSECURE_CERT_STATUS As Integer = 52528

    ''' <summary>
    ''' The machine name always forms the address, and a non-empty app name is added after a
    ''' backslash. Host TS2 and app Bridge give \\TS2\Bridge, while an empty or Nothing name gives
    ''' \\TS2.
    ''' </summary>
    Public Sub New(ByVal intEventId As Integer, ByVal strAppName As String)

        MyBase.EventID = intEventId

        If strAppName = "" Then
            MyBase.Address = "\\" & System.Environment.MachineName
        Else
            MyBase.Address = "\\" & System.Environment.MachineName & "\" & strAppName
        End If

    End Sub

    ''' <summary>
    ''' Each call creates, connects and releases its own server object, so calls are independent. A
    ''' True result means the event was sent and strError is empty.
    ''' </summary>
    Public Shared Function LogEvent(ByVal objEvent As CTouchSecureEvent, ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByRef strError As String) As Boolean

        strError = ""

        ' Checks run top to bottom and the first true case returns, so one missing input is
        ' reported per call. Nothing strings are treated as empty here.
        Select Case True

            Case objEvent Is Nothing
                strError = "CTouchSecureEvent data is required"
                Return False

            Case strSqlServer = ""
                strError = "sql server data is required"
                Return False

            Case strDatabase = ""
                strError = "database name is required"
                Return False

            Case strAppRolePassword = ""
                strError = "app role password is required"
                Return False

        End Select

        ' Until the connect succeeds, every failure returns without disconnecting, since there is
        ' no connection yet.
        Dim objVel As VelocityServer = Nothing

        Try
            objVel = New VelocityServer(True)
        Catch ex As Exception
            strError = "Exception creating instance of VelocityServer: " & ex.Message
            Return False
        End Try

        Try
            objVel.AssemblyVersion = "ASSEMBLY_KEY_PLACEHOLDER"
        Catch ex As Exception
            strError = "Exception setting assembly version: " & ex.Message
            Return False
        End Try

        Try
            ' Failure here is not fatal: strError is cleared and the method moves on.
            objVel.setIds(1, 1)
        Catch ex As Exception
            strError = ""
        End Try

        Try
            objVel.isInternalSDK = True
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            objVel.ConnectNoCheck(strSqlServer, strDatabase, strAppRolePassword)
        Catch ex As Exception
            strError = "Connect exception: " & ex.Message
            Return False
        End Try

        Try
            ' Both the failed-send path and the normal path call DoDisconnect, so an opened
            ' connection is always closed before returning.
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
    ''' Disconnect errors are ignored under On Error Resume Next so they never replace the send
    ''' result; On Error GoTo 0 restores the default afterwards. Nothing is skipped.
    ''' </summary>
    Public Shared Sub DoDisconnect(ByVal objVel As VelocityServer)

        If Not objVel Is Nothing Then
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If

    End Sub

    Public Class CErrorProcessingMsgEvent

        Inherits CTouchSecureEvent

        ''' <summary>
        ''' P1 holds the client ID and P2 the error text.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal strError As String)

            MyBase.New(CTouchSecureEvent.ERROR_PROCESSING_MSG, strAppName)

            MyBase.P1 = strClientId
            MyBase.P2 = strError
        End Sub

    End Class

    Public Class CValidVelocityCertEvent

        Inherits CTouchSecureEvent

        ''' <summary>
        ''' P1 holds the client ID and P2 the strFascn value; the invalid-status event uses the same
        ''' layout.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal strFascn As String)

            MyBase.New(CTouchSecureEvent.VALID_VELOCITY_CERT_STATUS, strAppName)

            MyBase.P1 = strClientId
            MyBase.P2 = strFascn
        End Sub

    End Class

    Public Class CInvalidVelocityCertEvent

        Inherits CTouchSecureEvent

        ''' <summary>
        ''' Same layout as the valid event; only the event ID differs.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strClientId As String, ByVal strFascn As String)

            MyBase.New(CTouchSecureEvent.INVALID_VELOCITY_CERT_STATUS, strAppName)

            MyBase.P1 = strClientId
            MyBase.P2 = strFascn
        End Sub

    End Class

    Public Class CUnknownVelocityCertStatusEvent

        Inherits CTouchSecureEvent

        ''' <summary>
        ''' Here the unrecognised status takes P1, which shifts the client ID to P2 and strFascn to
        ''' P3. A reader of these events must check the event ID before interpreting P1.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strVelocityStatus As String, ByVal strClientId As String, ByVal strFascn As String)

            MyBase.New(CTouchSecureEvent.UNKNOWN_VELOCITY_CERT_STATUS, strAppName)

            MyBase.P1 = strVelocityStatus
            MyBase.P2 = strClientId
            MyBase.P3 = strFascn
        End Sub

    End Class

    Public Class CUnknownTouchSecureCertStatusEvent

        Inherits CTouchSecureEvent

        ''' <summary>
        ''' Same three-slot layout as the unknown Velocity status event, but P1 holds the
        ''' TouchSecure status text.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strTouchSecureStatus As String, ByVal strClientId As String, ByVal strFascn As String)

            MyBase.New(CTouchSecureEvent.UNKNOWN_TOUCHSECURE_CERT_STATUS, strAppName)

            MyBase.P1 = strTouchSecureStatus
            MyBase.P2 = strClientId
            MyBase.P3 = strFascn
        End Sub

    End Class

End Class
