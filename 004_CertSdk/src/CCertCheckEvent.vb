' Defines certificate-check events that carry a certificate type and a name, and logs them through
' a VelocityServer connection. The nested classes inherit the outer class and set the event ID, so
' an instance can go straight into the shared LogEvent. LogEvent validates its arguments in a
' fixed order, then creates a server object, configures it, connects, sends the event and
' disconnects. A failure at any step ends the call with False and a message in the ByRef error
' string.
Imports VelocityAdapter

Public Class CCertCheckEvent
    Inherits CVelocityEvent

    ''' <summary>
    ''' One event ID per nested class; the constructors below pass these to the base constructor,
    ''' which stores them in EventID.
    ''' </summary>
    Public Const VALID_CERT_EVENT As Integer = 52508
    Public Const INVALID_CERT_EVENT As Integer = 52509
    Public Const CERT_CHECK_ERROR_EVENT As Integer = 52510

    ''' <summary>
    ''' The address always starts with \\ and the machine name. A non-empty app name is appended
    ''' after a backslash: machine SRV and app CertCheck give \\SRV\CertCheck.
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
    ''' Validation happens before any server object is created, so bad input never opens a
    ''' connection. Success leaves strError empty, because only failure paths write text into it.
    ''' </summary>
    Public Shared Function LogEvent(ByVal objEvent As CCertCheckEvent, ByVal strSqlServer As String, ByVal strDatabase As String, ByVal strAppRolePassword As String, ByRef strError As String) As Boolean

        strError = ""

        ' Cases are tested top to bottom and the first true one returns. A missing event is
        ' therefore reported ahead of a missing server, database or password, and a Nothing string
        ' counts as empty.
        Select Case True

            Case objEvent Is Nothing
                strError = "CCertCheckEvent data is required"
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

        ' Up to the connect step, each failure returns at once without a disconnect, because
        ' nothing is connected yet.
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
            ' An exception here is deliberately absorbed: strError is reset to empty and the
            ' method continues.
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
            ' After a successful connect, both the failure path and the success path go through
            ' DoDisconnect, so the connection is closed whichever way the send ends.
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
    ''' Any Disconnect error is ignored through On Error Resume Next, so closing never overrides the
    ''' send result; On Error GoTo 0 turns normal error handling back on. Nothing is tolerated and
    ''' skipped.
    ''' </summary>
    Public Shared Sub DoDisconnect(ByVal objVel As VelocityServer)

        If Not objVel Is Nothing Then
            On Error Resume Next
            objVel.Disconnect()
            On Error GoTo 0
        End If

    End Sub

    Public Class CValidCertEvent

        Inherits CCertCheckEvent

        ''' <summary>
        ''' The certificate type is upper-cased before it is stored, so "abc" lands in P1 as "ABC".
        ''' The name goes to P2 unchanged.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strCertType As String, ByVal strCertName As String)

            MyBase.New(CCertCheckEvent.VALID_CERT_EVENT, strAppName)

            strCertType = UCase(strCertType)
            MyBase.P1 = strCertType
            MyBase.P2 = strCertName
        End Sub

    End Class

    Public Class CInvalidCertEvent

        Inherits CCertCheckEvent

        ''' <summary>
        ''' Same layout as the valid event: upper-cased type in P1, name in P2.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strCertType As String, ByVal strCertName As String)

            MyBase.New(CCertCheckEvent.INVALID_CERT_EVENT, strAppName)

            strCertType = UCase(strCertType)
            MyBase.P1 = strCertType
            MyBase.P2 = strCertName
        End Sub

    End Class

    Public Class CCertCheckErrorEvent

        Inherits CCertCheckEvent

        ''' <summary>
        ''' Carries only the error text in P1 and leaves P2 unset.
        ''' </summary>
        Public Sub New(ByVal strAppName As String, ByVal strError As String)

            MyBase.New(CCertCheckEvent.CERT_CHECK_ERROR_EVENT, strAppName)

            MyBase.P1 = strError
        End Sub

    End Class

End Class
